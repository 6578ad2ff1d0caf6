' Preparación común de las pruebas: una copia propia de los equipos del adb de prueba
' (stubs/adb), que las pruebas pueden cambiar sin tocar los de muestra.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Banco

    Private _equipos As String

    ' La carpeta de equipos que usa el adb de prueba en esta corrida.
    Public Function Equipos() As String
        If _equipos Is Nothing Then
            _equipos = IO.Path.Combine(IO.Path.GetTempPath(), "equipos-" & Guid.NewGuid().ToString("N"))
            Copiar(IO.Path.Combine(Ajustes.CarpetaScrcpy, "equipos"), _equipos)
            Environment.SetEnvironmentVariable("ADB_EQUIPOS", _equipos)
        End If
        Return _equipos
    End Function

    Private Sub Copiar(origen As String, destino As String)
        IO.Directory.CreateDirectory(destino)
        For Each archivo In IO.Directory.GetFiles(origen)
            IO.File.Copy(archivo, IO.Path.Combine(destino, IO.Path.GetFileName(archivo)))
        Next
        For Each carpeta In IO.Directory.GetDirectories(origen)
            Copiar(carpeta, IO.Path.Combine(destino, IO.Path.GetFileName(carpeta)))
        Next
    End Sub

End Module
