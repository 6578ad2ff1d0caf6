' Preparación común de las pruebas: una copia propia de los equipos del adb de prueba
' (stubs/adb), que las pruebas pueden cambiar sin tocar los de muestra.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Banco

    Private _equipos As String

    ' La carpeta de equipos que usa el adb de prueba en esta corrida.
    Public Function Equipos() As String
        If _equipos Is Nothing Then
            _equipos = IO.Path.Combine(IO.Path.GetTempPath(), "equipos-" & Guid.NewGuid().ToString("N"))
            FileIO.FileSystem.CopyDirectory(IO.Path.Combine(Ajustes.CarpetaScrcpy, "equipos"), _equipos)
            Environment.SetEnvironmentVariable("ADB_EQUIPOS", _equipos)
        End If
        Return _equipos
    End Function

    ' Cambia una línea clave=valor del propiedades.txt de un equipo de la copia.
    Public Sub Cambiar(serie As String, clave As String, valor As String)
        Dim archivo = IO.Path.Combine(Equipos(), serie, "propiedades.txt")
        IO.File.WriteAllLines(archivo, IO.File.ReadAllLines(archivo).
            Select(Function(l) If(l.StartsWith(clave & "="), clave & "=" & valor, l)).ToArray())
    End Sub

End Module
