' Placeholder until issue 7 writes ServicioPreparar.
Friend Module ServicioPreparar
    Public Sub Preparar(e As Equipo)
        Throw New NotImplementedException("ServicioPreparar (issue 7)")
    End Sub
End Module
