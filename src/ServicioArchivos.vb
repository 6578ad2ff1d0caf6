' Placeholder until issue 5 writes ServicioArchivos.
Friend Module ServicioArchivos
    Public Function Correr(argumentos As String, latido As Action, sinLimite As Boolean) As String
        Throw New NotImplementedException("ServicioArchivos (issue 5)")
    End Function
End Module
