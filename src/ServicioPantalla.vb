''' <summary>
''' La pantalla de un equipo por cable o Wi-Fi: scrcpy la muestra y la graba, adb la captura.
''' NombreArchivo nombra todo lo que se guarda de un equipo.
''' </summary>
Friend Module ServicioPantalla

    ' La extensión de los videos según el formato elegido en Configurar (mp4 o mkv).
    Public ReadOnly Property ExtensionVideo As String
        Get
            Return "." & Preferencias.Actual.FormatoVideo
        End Get
    End Property

    ' Una ruta nueva en la carpeta del equipo, p. ej. Captura_SM-A5_20250101_101010.png.
    ' Si ya hay un archivo con ese nombre, el equipo lleva -2, -3… (la fecha queda al final,
    ' como la pide ServicioLimpieza).
    Public Function NombreArchivo(prefijo As String, e As Equipo, extension As String) As String
        Dim carpeta = Ajustes.CarpetaDe(e)
        Dim equipo = String.Join("-", If(e.Modelo <> "", e.Modelo, e.Serie).Split(IO.Path.GetInvalidFileNameChars().Concat({" "c}).ToArray(), StringSplitOptions.RemoveEmptyEntries))
        Dim fecha = Date.Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture)
        Dim nombre = prefijo & "_" & equipo & "_" & fecha
        Dim n = 1
        ' Sin extensión (video remoto), cualquier extensión cuenta como ocupado.
        While IO.Directory.GetFiles(carpeta, nombre & If(extension = "", ".*", extension)).Length > 0
            n += 1
            nombre = prefijo & "_" & equipo & "-" & n & "_" & fecha
        End While
        Return IO.Path.Combine(carpeta, nombre & extension)
    End Function

    ' La pantalla del equipo como PNG, guardada en su carpeta; devuelve la ruta.
    Public Function Capturar(e As Equipo) As String
        Dim archivo = NombreArchivo("Captura", e, ".png")
        ServicioAdb.GuardarSalida("-s " & e.Serie & " exec-out screencap -p", archivo)
        Return archivo
    End Function

    ' Arranca scrcpy con las opciones de Configurar; con video, además graba en ese archivo.
    Public Function Abrir(e As Equipo, titulo As String, video As String) As SesionPantalla
        Dim p = Preferencias.Actual
        Dim argumentos As New List(Of String) From {"--serial=" & e.Serie, "--window-title=""" & titulo & """", "--window-borderless",
            "--video-bit-rate=" & p.VideoMbps & "M", "--max-fps=" & p.Cuadros, "--video-codec=" & p.VideoCodec}
        If p.Resolucion > 0 Then argumentos.Add("--max-size=" & p.Resolucion)
        ' scrcpy no puede oír sin grabar lo que oye: al grabar, manda "Incluir audio en el video".
        If If(video Is Nothing, p.EscucharAudio, p.GrabarAudio) Then
            argumentos.Add("--audio-source=" & p.AudioOrigen)
            argumentos.Add("--audio-codec=" & p.AudioCodec)
            argumentos.Add("--audio-bit-rate=" & p.AudioKbps & "K")
            If Not p.EscucharAudio Then argumentos.Add("--no-audio-playback")
        Else
            argumentos.Add("--no-audio")
        End If
        ' Con --no-control scrcpy no arranca si se le pide algo que necesita controlar el equipo.
        If p.SoloVer Then
            argumentos.Add("--no-control")
        Else
            If p.MantenerDespierto Then argumentos.Add("--stay-awake")
            If p.MostrarToques Then argumentos.Add("--show-touches")
            If p.ApagarPantalla Then argumentos.Add("--turn-screen-off")
            If p.ApagarAlCerrar Then argumentos.Add("--power-off-on-close")
        End If
        If video IsNot Nothing Then argumentos.Add("--record=""" & video & """")
        Dim info As New ProcessStartInfo(IO.Path.Combine(Ajustes.CarpetaScrcpy, "scrcpy.exe"), String.Join(" ", argumentos)) With {
            .UseShellExecute = False, .CreateNoWindow = True}
        info.EnvironmentVariables("ADB") = ServicioAdb.Ruta
        Return New SesionPantalla(info)
    End Function

End Module
