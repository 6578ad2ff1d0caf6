' Stand-in de scrcpy, para correr BriveRex en esta PC (no hay pantallas de equipos que mostrar).
' Anota cada línea de comandos en scrcpy.log, a su lado. Revisa las opciones que manda
' ServicioPantalla como lo hace scrcpy, pregunta al adb (el de la variable ADB o el adb.exe de
' al lado) si el equipo está, y corre hasta que lo terminen; con --record va escribiendo el
' archivo mientras corre. No abre ninguna ventana.
Imports System.IO
Imports System.Text.RegularExpressions

Friend Module Scrcpy

    ' Las opciones que entiende y el valor que acepta cada una (Nothing: no lleva valor).
    Private ReadOnly Opciones As New Dictionary(Of String, String) From {
        {"version", Nothing}, {"window-borderless", Nothing}, {"no-audio", Nothing}, {"no-audio-playback", Nothing},
        {"no-control", Nothing}, {"stay-awake", Nothing}, {"show-touches", Nothing}, {"turn-screen-off", Nothing},
        {"power-off-on-close", Nothing}, {"serial", ".+"}, {"window-title", ".*"}, {"record", ".+"},
        {"max-size", "\d+"}, {"max-fps", "\d+"}, {"video-bit-rate", "\d+[KM]?"}, {"audio-bit-rate", "\d+[KM]?"},
        {"video-codec", "h264|h265|av1"}, {"audio-codec", "opus|aac|flac|raw"}, {"audio-source", "output|mic"}}

    ' Las opciones que necesitan controlar el equipo: con --no-control, scrcpy no arranca.
    Private ReadOnly DeControl As New Dictionary(Of String, String) From {
        {"stay-awake", "stay awake"}, {"show-touches", "show touches"},
        {"turn-screen-off", "turn screen off"}, {"power-off-on-close", "power off on close"}}

    Private ReadOnly _o As New Dictionary(Of String, String)

    Function Main(args As String()) As Integer
        Dim carpeta = AppDomain.CurrentDomain.BaseDirectory
        File.AppendAllText(Path.Combine(carpeta, "scrcpy.log"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " scrcpy " &
            String.Join(" ", args.Select(Function(x) If(x.Contains(" "), """" & x & """", x))) & Environment.NewLine)
        Dim version = "scrcpy " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2) & " <stand-in>"
        For Each arg In args
            Dim m = Regex.Match(arg, "^--([a-z-]+)(?:=(.*))?$", RegexOptions.Singleline)
            If Not m.Success OrElse Not Opciones.ContainsKey(m.Groups(1).Value) Then Return Fallar("Unknown option: " & arg)
            Dim patron = Opciones(m.Groups(1).Value)
            If If(patron Is Nothing, m.Groups(2).Success, Not Regex.IsMatch(m.Groups(2).Value, "^(" & patron & ")$")) Then
                Return Fallar("Invalid value for --" & m.Groups(1).Value & ": " & arg)
            End If
            _o(m.Groups(1).Value) = m.Groups(2).Value
        Next
        If _o.ContainsKey("version") Then
            Console.WriteLine(version)
            Return 0
        End If
        If _o.ContainsKey("no-control") Then
            For Each c In DeControl
                If _o.ContainsKey(c.Key) Then Return Fallar("Cannot request to " & c.Value & " if control is disabled")
            Next
        End If
        Dim video = Valor("record", "")
        Dim formato = Path.GetExtension(video).TrimStart("."c).ToLowerInvariant()
        If video <> "" AndAlso formato <> "mp4" AndAlso formato <> "mkv" Then
            Return Fallar("No format specified for """ & video & """ (try with --record-format=mkv)")
        End If
        If formato = "mp4" AndAlso Not _o.ContainsKey("no-audio") AndAlso Valor("audio-codec", "opus") = "raw" Then
            Return Fallar("Recording to MP4 container does not support RAW audio")
        End If

        ' El equipo tiene que estar en "adb devices" con estado device.
        Dim adb = Environment.GetEnvironmentVariable("ADB")
        If String.IsNullOrEmpty(adb) Then adb = Path.Combine(carpeta, "adb.exe")
        Dim serie = Valor("serial", "")
        Dim linea = Correr(adb, "devices").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.Split(ControlChars.Tab)).
            FirstOrDefault(Function(c) c.Length = 2 AndAlso c(1) = "device" AndAlso (serie = "" OrElse c(0) = serie))
        If linea Is Nothing Then Return Fallar("Could not find ADB device " & serie)
        serie = linea(0)
        Console.WriteLine("INFO: " & version)
        Console.WriteLine("INFO: Device: " & Correr(adb, "-s " & serie & " shell getprop ro.product.model").Trim() & " (" & serie & ")")
        If video <> "" Then
            File.WriteAllText(video, "scrcpy stand-in " & formato & " recording of " & serie & Environment.NewLine)
            Console.WriteLine("INFO: Recording started to " & formato & " file: " & video)
        End If
        Console.WriteLine("INFO: Video: " & Valor("video-codec", "h264") & " " & Valor("video-bit-rate", "8M") & "bps, " &
                          Valor("max-fps", "60") & " fps, max size " & Valor("max-size", "0") & If(_o.ContainsKey("no-control"), ", no control", ""))

        ' Corre hasta que lo terminen; el video crece un cuadro por segundo.
        Dim cuadro = 0
        Do
            Threading.Thread.Sleep(1000)
            cuadro += 1
            If video <> "" Then File.AppendAllText(video, "frame " & cuadro & " " & Date.Now.ToString("HH:mm:ss") & Environment.NewLine)
        Loop
    End Function

    Private Function Valor(nombre As String, predeterminado As String) As String
        Return If(_o.ContainsKey(nombre), _o(nombre), predeterminado)
    End Function

    Private Function Fallar(texto As String) As Integer
        Console.Error.WriteLine("ERROR: " & texto)
        Return 1
    End Function

    ' La salida de adb; si adb no corre, queda vacía (y el equipo no se encuentra).
    Private Function Correr(adb As String, argumentos As String) As String
        Try
            Using p = Process.Start(New ProcessStartInfo(adb, argumentos) With {
                    .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True})
                Dim salida = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return salida
            End Using
        Catch ex As ComponentModel.Win32Exception
            Console.Error.WriteLine("ERROR: Could not execute """ & adb & " " & argumentos & """")
            Return ""
        End Try
    End Function

End Module
