''' <summary>
''' Archivos del equipo por adb (modo local): el gemelo de ServicioArchivosRemoto.
''' </summary>
Friend Module ServicioArchivos

    ''' <summary>
    ''' Corre adb y devuelve lo que escribió. latido corre cada cuarto de segundo mientras adb
    ''' trabaja (si lanza, adb se corta); sinLimite quita el límite de Ajustes.MilisegundosAdb.
    ''' Si adb termina con error, IOException con su propio texto.
    ''' </summary>
    Public Function Correr(argumentos As String, latido As Action, sinLimite As Boolean) As String
        Using proc = Process.Start(ServicioAdb.Info(argumentos))
            Dim salida = proc.StandardOutput.ReadToEndAsync()
            Dim error_ = proc.StandardError.ReadToEndAsync()
            Dim reloj = Stopwatch.StartNew()
            Try
                Do Until proc.WaitForExit(250)
                    If Not sinLimite AndAlso reloj.ElapsedMilliseconds > Ajustes.MilisegundosAdb Then _
                        Throw New TimeoutException("El equipo no respondió a tiempo.")
                    latido?.Invoke()
                Loop
            Catch
                proc.Kill()
                Throw
            End Try
            Dim texto = salida.Result & error_.Result
            If proc.ExitCode <> 0 Then Throw New IO.IOException(texto.Trim())
            Return texto
        End Using
    End Function

    ''' <summary>
    ''' La carpeta del equipo (terminada en /): carpetas primero, después por nombre; Nothing si no
    ''' se puede leer. Entiende el ls -la de toybox y el del toolbox de los equipos viejos.
    ''' </summary>
    Public Function Listar(e As Equipo, carpeta As String) As List(Of ArchivoEquipo)
        Dim salida As String
        Try
            salida = Correr("-s " & e.Serie & " shell ""ls -la " & ServicioOperaciones.Comillas(carpeta) & """", Nothing, False)
        Catch ex As IO.IOException
            Return Nothing
        End Try
        ' Tipo y permisos, enlaces (solo toybox), dueño, grupo, tamaño (no en carpetas del
        ' toolbox), fecha y nombre; los enlaces traen además " -> destino".
        Dim formato As New Text.RegularExpressions.Regex("^([-dl])\S+\s+(?:\d+\s+)?\S+\s+\S+\s+(?:(\d+)\s+)?(\d{4}-\d\d-\d\d \d\d:\d\d) (.+?)(?: -> .*)?$")
        Dim cultura = Globalization.CultureInfo.InvariantCulture
        Dim todas As New List(Of ArchivoEquipo)
        For Each m As Text.RegularExpressions.Match In salida.Split({vbLf}, StringSplitOptions.None).Select(Function(l) formato.Match(l.TrimEnd(ChrW(13))))
            If Not m.Success OrElse m.Groups(4).Value = "." OrElse m.Groups(4).Value = ".." Then Continue For
            todas.Add(New ArchivoEquipo With {.Nombre = m.Groups(4).Value, .EsCarpeta = (m.Groups(1).Value = "d"),
                .Bytes = If(m.Groups(2).Success, Long.Parse(m.Groups(2).Value, cultura), 0),
                .Modificado = Date.ParseExact(m.Groups(3).Value, "yyyy-MM-dd HH:mm", cultura).ToString("dd/MM/yyyy HH:mm", cultura)})
        Next
        ' Los equipos viejos terminan bien aunque la carpeta no se pueda leer: lo dice el texto.
        If todas.Count = 0 AndAlso {"No such file", "Permission denied", "Not a directory"}.Any(Function(t) salida.Contains(t)) Then Return Nothing
        Return todas.OrderByDescending(Function(a) a.EsCarpeta).ThenBy(Function(a) a.Nombre,
                                                                       StringComparer.CurrentCultureIgnoreCase).ToList
    End Function

    ''' <summary>Manda el archivo de la PC a la carpeta del equipo (terminada en /).</summary>
    Public Sub Enviar(e As Equipo, origen As String, carpeta As String, avance As Action(Of Long))
        Correr("-s " & e.Serie & " push """ & origen & """ """ & carpeta & IO.Path.GetFileName(origen) & """", Nothing, True)
        avance?.Invoke(New IO.FileInfo(origen).Length)
    End Sub

    ''' <summary>
    ''' Trae un archivo del equipo a la PC; el avance sale del tamaño que ya tiene en la PC. Si
    ''' falla, no queda un archivo a medias.
    ''' </summary>
    Public Sub Traer(e As Equipo, ruta As String, destino As String, avance As Action(Of Long))
        Dim medir = Sub() If IO.File.Exists(destino) Then avance?.Invoke(New IO.FileInfo(destino).Length)
        Try
            Correr("-s " & e.Serie & " pull """ & ruta & """ """ & destino & """", medir, True)
        Catch
            If IO.File.Exists(destino) Then IO.File.Delete(destino)
            Throw
        End Try
        medir()
    End Sub

End Module
