''' <summary>
''' El adb que viene con scrcpy, en la carpeta de scrcpy: lo usan el programa y scrcpy, así no
''' pelean dos servidores de versiones distintas.
''' </summary>
Friend Module ServicioAdb

    Private ReadOnly _cerrojo As New Object
    Private _iniciado As Boolean

    Public ReadOnly Property Ruta As String
        Get
            Return IO.Path.Combine(Ajustes.CarpetaScrcpy, "adb.exe")
        End Get
    End Property

    ' Arranca el servidor de adb una sola vez; las búsquedas lo llaman en cada vuelta.
    Public Sub Iniciar()
        SyncLock _cerrojo
            If _iniciado Then Return
            Ejecutar("start-server")
            _iniciado = True
        End SyncLock
    End Sub

    ' Corta y vuelve a levantar la conexión con los equipos.
    Public Sub Reiniciar()
        SyncLock _cerrojo
            _iniciado = False
            Ejecutar("kill-server")
            Iniciar()
        End SyncLock
    End Sub

    ' La salida de adb y después sus errores. Un código de salida distinto de 0 no lanza.
    Public Function Ejecutar(argumentos As String) As String
        Using proc = Process.Start(Info(argumentos))
            Dim salida = proc.StandardOutput.ReadToEndAsync()
            Dim error_ = proc.StandardError.ReadToEndAsync()
            Esperar(proc)
            Return salida.Result & Environment.NewLine & error_.Result
        End Using
    End Function

    ' Copia tal cual los bytes que adb escribe en un archivo (una captura es un PNG). Si adb
    ' falla, borra el archivo y lanza IOException con el texto de adb.
    Public Sub GuardarSalida(argumentos As String, archivo As String)
        Using proc = Process.Start(Info(argumentos))
            Dim error_ = proc.StandardError.ReadToEndAsync()
            Using destino = IO.File.Create(archivo)
                Dim copia = proc.StandardOutput.BaseStream.CopyToAsync(destino)
                Esperar(proc)
                copia.Wait()
            End Using
            If proc.ExitCode <> 0 Then
                IO.File.Delete(archivo)
                Throw New IO.IOException(error_.Result.Trim())
            End If
        End Using
    End Sub

    Friend Function Info(argumentos As String) As ProcessStartInfo
        Return New ProcessStartInfo(Ruta, argumentos) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = Text.Encoding.UTF8, .StandardErrorEncoding = Text.Encoding.UTF8}
    End Function

    Private Sub Esperar(proc As Process)
        If Not proc.WaitForExit(Ajustes.MilisegundosAdb) Then
            proc.Kill()
            Throw New TimeoutException("El equipo no respondió a tiempo.")
        End If
    End Sub

End Module
