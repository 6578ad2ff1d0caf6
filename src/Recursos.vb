''' <summary>
''' Imágenes que viajan dentro del programa (Recursos\soporte.png y Recursos\icono.ico).
''' </summary>
Friend Module Recursos

    Private _icono As Icon

    ' El ícono del programa; se lee una vez y se comparte.
    Public Function Icono() As Icon
        If _icono Is Nothing Then
            Using flujo = GetType(Recursos).Assembly.GetManifestResourceStream("icono.ico")
                _icono = New Icon(flujo)
            End Using
        End If
        Return _icono
    End Function

    ' Una imagen nueva en cada llamada: quien la pide la libera.
    Public Function Imagen(nombre As String) As Image
        Using flujo = GetType(Recursos).Assembly.GetManifestResourceStream(nombre),
              leida = Image.FromStream(flujo)
            Return New Bitmap(leida)
        End Using
    End Function

End Module
