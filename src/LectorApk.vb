' Placeholder until issue 6 writes LectorApk.
Friend Module LectorApk
    Public Function Leer(ruta As String) As DatosApk
        Throw New NotImplementedException("LectorApk (issue 6)")
    End Function
End Module
