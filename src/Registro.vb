''' <summary>
''' Registro de fallas del programa: registro.log en la carpeta de datos, una línea fechada por
''' entrada. No lee las preferencias, porque Preferencias escribe aquí mientras se carga.
''' </summary>
Friend Module Registro

    Private ReadOnly _cerrojo As New Object

    ' Agrega una línea con la fecha y la hora. Nunca lanza: es lo último de muchos Catch.
    Public Sub Escribir(texto As String)
        Try
            SyncLock _cerrojo
                IO.File.AppendAllText(IO.Path.Combine(Ajustes.CarpetaDatos, "registro.log"),
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & texto & Environment.NewLine,
                    Text.Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

End Module
