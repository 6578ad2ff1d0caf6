' Placeholder until issue 4 writes ServicioPantalla.
Friend Module ServicioPantalla
    Public ReadOnly Property ExtensionVideo As String
        Get
            Throw New NotImplementedException("ServicioPantalla (issue 4)")
        End Get
    End Property
    Public Function NombreArchivo(prefijo As String, e As Equipo, extension As String) As String
        Throw New NotImplementedException("ServicioPantalla (issue 4)")
    End Function
    Public Function Capturar(e As Equipo) As String
        Throw New NotImplementedException("ServicioPantalla (issue 4)")
    End Function
    Public Function Abrir(e As Equipo, titulo As String, video As String) As SesionPantalla
        Throw New NotImplementedException("ServicioPantalla (issue 4)")
    End Function
End Module
