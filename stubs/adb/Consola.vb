' El shell del equipo en el stand-in de adb: comillas, |, &&, ||, ; y redirecciones como sh, y los
' comandos de toybox y de Android que manda BriveRex, sobre los archivos del equipo.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Splits one shell line into words and operators, runs the command groups between ;, &amp;&amp;
''' and || with pipes chained through string buffers, and answers a fixed set of toybox and Android
''' commands from the device's files and properties, touching real files only for redirections and
''' file commands.
''' </summary>
Friend Module Consola

    Private Const Op As Char = ChrW(1)

    ' Corre una línea de shell en el equipo; devuelve el código de salida del último comando.
    Public Function Ordenar(d As Dispositivo, linea As String, crudo As Boolean) As Integer
        If linea.Trim() = "" Then Return Fallar("adb: the stand-in has no interactive shell")
        Dim o As New StringBuilder, er As New StringBuilder
        Dim codigo As Integer
        Try
            codigo = Correr(d, linea, "", o, er)
        Catch ex As FormatException
            er.Append("/system/bin/sh: syntax error: " & ex.Message & vbLf) : codigo = 1
        End Try
        Salida.Write(o.ToString()) : Errores.Write(er.ToString())
        Return codigo
    End Function

    ' Palabras y operadores (marcados con Op) de una línea, con las comillas de sh.
    Private Function Trocear(s As String) As List(Of String)
        ' Unlike sh, this tokenizer does no $ expansion, no globbing of * and no < input
        ' redirection, so those characters reach the commands literally.
        Dim r As New List(Of String), w As New StringBuilder
        Dim hay = False, i = 0
        While i < s.Length
            Dim c = s(i)
            If c = "'"c Then
                Dim j = s.IndexOf("'"c, i + 1)
                If j < 0 Then Throw New FormatException("unterminated quoted string")
                w.Append(s, i + 1, j - i - 1) : hay = True : i = j
            ElseIf c = """"c Then
                hay = True : i += 1
                While i < s.Length AndAlso s(i) <> """"c
                    If s(i) = "\"c AndAlso i + 1 < s.Length AndAlso "\""$`".IndexOf(s(i + 1)) >= 0 Then i += 1
                    w.Append(s(i)) : i += 1
                End While
                If i >= s.Length Then Throw New FormatException("unterminated quoted string")
            ElseIf c = "\"c AndAlso i + 1 < s.Length Then
                i += 1 : w.Append(s(i)) : hay = True
            ElseIf Not hay AndAlso String.CompareOrdinal(s, i, "2>", 0, 2) = 0 Then
                Dim t = If(String.CompareOrdinal(s, i, "2>&1", 0, 4) = 0, "2>&1", "2>")
                r.Add(Op & t) : i += t.Length - 1
            ElseIf Char.IsWhiteSpace(c) OrElse "|&;>".IndexOf(c) >= 0 Then
                If hay Then r.Add(w.ToString()) : w.Clear() : hay = False
                If Not Char.IsWhiteSpace(c) Then
                    Dim t = c.ToString()
                    If i + 1 < s.Length AndAlso s(i + 1) = c AndAlso c <> ";"c Then t &= c
                    r.Add(Op & t) : i += t.Length - 1
                End If
            Else
                w.Append(c) : hay = True
            End If
            i += 1
        End While
        If hay Then r.Add(w.ToString())
        Return r
    End Function

    Private Function Correr(d As Dispositivo, texto As String, entrada As String, o As StringBuilder, er As StringBuilder) As Integer
        Dim codigo = 0, saltar = False
        Dim tubo As New List(Of List(Of String)), actual As New List(Of String)
        Dim fichas = Trocear(texto)
        fichas.Add(Op & ";")
        For Each f In fichas
            Dim sep = If(f(0) = Op, f.Substring(1), "")
            If sep = "" OrElse sep.Contains(">") Then actual.Add(f) : Continue For
            tubo.Add(actual) : actual = New List(Of String)
            If sep = "|" Then Continue For
            If Not saltar AndAlso tubo.Any(Function(x) x.Count > 0) Then codigo = Tuberia(d, tubo, entrada, o, er)
            tubo = New List(Of List(Of String))
            ' A single & acts like ; here: the command before it runs to completion in order,
            ' whereas sh would start it in the background.
            saltar = If(sep = "&&", codigo <> 0, If(sep = "||", codigo = 0, False))
        Next
        Return codigo
    End Function

    ' Comandos unidos por |: la salida de cada uno es la entrada del siguiente.
    Private Function Tuberia(d As Dispositivo, tubo As List(Of List(Of String)), entrada As String, o As StringBuilder, er As StringBuilder) As Integer
        Dim codigo = 0
        For i = 0 To tubo.Count - 1
            Dim limpio As New List(Of String)
            Dim unir = False, agregar = False
            Dim aSalida As String = Nothing, aError As String = Nothing
            Dim j = 0
            While j < tubo(i).Count
                Dim t = tubo(i)(j)
                If t = Op & "2>&1" Then
                    unir = True
                ElseIf t(0) = Op Then
                    j += 1
                    If j >= tubo(i).Count Then Throw New FormatException("unexpected newline")
                    If t = Op & "2>" Then aError = tubo(i)(j) Else aSalida = tubo(i)(j) : agregar = t = Op & ">>"
                Else
                    limpio.Add(t)
                End If
                j += 1
            End While
            Dim so As New StringBuilder, se As New StringBuilder
            ' Piped commands run one after another, each given the whole output of the previous
            ' one, whereas sh runs them concurrently.
            codigo = If(limpio.Count = 0, 0, Comando(d, limpio, entrada, so, If(unir, so, se)))
            For Each x In {New With {.Ruta = aSalida, .Texto = so}, New With {.Ruta = aError, .Texto = se}}
                If x.Ruta Is Nothing Then Continue For
                If x.Ruta <> "/dev/null" Then
                    If Not d.Escribible(x.Ruta) Then
                        er.Append("/system/bin/sh: can't create " & x.Ruta & ": Permission denied" & vbLf) : codigo = 1
                    ElseIf agregar AndAlso x.Texto Is so Then
                        File.AppendAllText(d.Ruta(x.Ruta), x.Texto.ToString())
                    Else
                        File.WriteAllText(d.Ruta(x.Ruta), x.Texto.ToString())
                    End If
                End If
                x.Texto.Clear()
            Next
            entrada = so.ToString()
            er.Append(se)
        Next
        o.Append(entrada)
        Return codigo
    End Function

    Private Function Comando(d As Dispositivo, a As List(Of String), entrada As String, o As StringBuilder, er As StringBuilder) As Integer
        Select Case a(0)
            Case "true" : Return 0
            Case "false" : Return 1
            ' Here echo takes no options: echo -n x prints "-n x" and a newline, whereas toybox
            ' echo leaves out the newline for -n.
            Case "echo" : o.Append(String.Join(" ", a.Skip(1)) & vbLf) : Return 0
            ' This test and [ know only -e, -f, -d and a single non-empty string, with an optional
            ' leading !. A comparison such as [ a = b ] raises no error and gives 1, unlike sh's
            ' test.
            Case "[", "test" : Return Probar(d, a, er)
            Case "getprop"
                If a.Count = 1 Then
                    For Each kv In d.Propiedades : o.Append("[" & kv.Key & "]: [" & kv.Value & "]" & vbLf) : Next
                Else
                    o.Append(If(a(1).Contains("."), d.P(a(1), If(a.Count > 2, a(2), "")), "") & vbLf)
                End If
                Return 0
            Case "dumpsys" : Return Dumpsys(d, a, o, er)
            ' This df ignores its arguments and prints one /data line, whereas a real df lists the
            ' mounted filesystems.
            Case "df" : Return Espacio(d, o)
            Case "ip" : Return Direcciones(d, a, o, er)
            Case "cmd"
                If a.Count > 2 AndAlso a(1) = "wifi" Then Return EstadoWifi(d, a(2), o, er)
                If a.Count > 1 AndAlso a(1) = "package" Then Return Paquetes.Pm(d, a.Skip(1).ToList(), o, er)
                er.Append("cmd: Can't find service: " & If(a.Count > 1, a(1), "") & vbLf) : Return 20
            Case "pm" : Return Paquetes.Pm(d, a, o, er)
            Case "appops" : Return Paquetes.AppOps(d, a, o, er)
            Case "monkey" : Return Paquetes.Abrir(d, a, o, er)
            Case "input"
                If a.Count < 3 Then er.Append("Usage: input [<source>] <command> [<arg>...]" & vbLf) : Return 1
                ' This input only records its arguments in acciones.txt and injects no event,
                ' unlike Android's input command.
                d.Anotar("acciones.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " input " & String.Join(" ", a.Skip(1)))
                Return 0
            Case "grep"
                ' This grep reads only piped input and ignores file arguments. Of the flags it
                ' honours only -i and -v, each as a separate word, and it matches with .NET
                ' regular expressions rather than POSIX ones.
                Dim patron = a.Skip(1).FirstOrDefault(Function(x) Not x.StartsWith("-"))
                If patron Is Nothing Then er.Append("grep: No 'regular expression'" & vbLf) : Return 2
                Dim opciones = If(a.Contains("-i"), RegexOptions.IgnoreCase, RegexOptions.None)
                Dim hallados = entrada.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Regex.IsMatch(l, patron, opciones) <> a.Contains("-v")).ToList()
                For Each l In hallados : o.Append(l & vbLf) : Next
                Return If(hallados.Count > 0, 0, 1)
            Case "ls" : Return Listar(d, a, o, er)
            Case "mv" : Return Mover(d, a, er, False)
            Case "cp" : Return Mover(d, a, er, True)
            Case "rm", "rmdir", "mkdir" : Return Cambiar(d, a, er)
            Case "logcat" : Return Logcat(d, a, o, er)
            Case "screencap"
                ' The image is always PNG, whereas real screencap writes raw pixels unless -p is
                ' given or the file name ends in .png.
                Dim png = Captura(d)
                Dim destino = a.Skip(1).FirstOrDefault(Function(x) Not x.StartsWith("-"))
                If destino Is Nothing Then
                    Salida.Flush() : Salida.BaseStream.Write(png, 0, png.Length) : Salida.BaseStream.Flush()
                ElseIf Not d.Escribible(destino) Then
                    er.Append("Error opening file: " & destino & " (Permission denied)" & vbLf) : Return 1
                Else
                    File.WriteAllBytes(d.Ruta(destino), png)
                End If
                Return 0
            Case Else
                er.Append("/system/bin/sh: " & a(0) & ": inaccessible or not found" & vbLf) : Return 127
        End Select
    End Function

    Private Function Probar(d As Dispositivo, a As List(Of String), er As StringBuilder) As Integer
        Dim t = a.Skip(1).ToList()
        If a(0) = "[" Then
            If t.Count = 0 OrElse t(t.Count - 1) <> "]" Then er.Append("[: missing ]" & vbLf) : Return 2
            t.RemoveAt(t.Count - 1)
        End If
        Dim no = t.Count > 0 AndAlso t(0) = "!"
        If no Then t.RemoveAt(0)
        Dim si = t.Count = 1 AndAlso t(0) <> ""
        If t.Count = 2 AndAlso "-e -f -d".Contains(t(0)) Then
            Dim r = d.Ruta(t(1))
            si = If(t(0) = "-f", File.Exists(r), If(t(0) = "-d", Directory.Exists(r), File.Exists(r) OrElse Directory.Exists(r)))
        End If
        Return If(si <> no, 0, 1)
    End Function

    ' ---- Estado del equipo ----

    Private Function Dumpsys(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim servicio = If(a.Count > 1, a(1), "")
        Select Case servicio
            Case "battery"
                Dim carga = d.P("carga", "3")
                Dim enchufado = carga = "2" OrElse carga = "5"
                ' Apart from the status, USB power and level lines, every battery field is a fixed
                ' value.
                o.Append("Current Battery Service state:" & vbLf & "  AC powered: false" & vbLf &
                         "  USB powered: " & enchufado.ToString().ToLower() & vbLf & "  Wireless powered: false" & vbLf &
                         "  status: " & carga & vbLf & "  health: 2" & vbLf & "  present: true" & vbLf &
                         "  level: " & d.P("bateria", "50") & vbLf & "  scale: 100" & vbLf & "  voltage: 4012" & vbLf &
                         "  temperature: 285" & vbLf & "  technology: Li-ion" & vbLf)
            Case "wifi"
                Dim red = d.P("red")
                o.Append("Wi-Fi is " & If(red = "", "disabled", "enabled") & vbLf & "Verbose logging is off" & vbLf &
                         "mWifiInfo SSID: " & If(red = "", "<unknown ssid>", """" & red & """") & ", BSSID: " &
                         If(red = "", "<none>", "02:00:00:00:00:00") & ", MAC: 02:00:00:00:00:00, Supplicant state: " &
                         If(red = "", "DISCONNECTED", "COMPLETED") & ", RSSI: -52, Link speed: 433Mbps, Frequency: 5180MHz, Net ID: 0, Metered hint: false, score: 60" & vbLf)
            Case "package"
                If a.Count > 2 Then Paquetes.Describir(d, a(2), o)
            Case "deviceidle" : Return Paquetes.SinOptimizar(d, a, o)
            Case Else
                o.Append("Can't find service: " & servicio & vbLf)
        End Select
        Return 0
    End Function

    ' Bytes guardados en el almacenamiento del equipo.
    Private Function Bytes(carpeta As String) As Long
        If Not Directory.Exists(carpeta) Then Return 0
        Return Directory.GetFiles(carpeta, "*", SearchOption.AllDirectories).Sum(Function(f) New FileInfo(f).Length)
    End Function

    ' Libres en /data, en KB.
    Public Function LibresKb(d As Dispositivo) As Long
        Return Math.Max(0L, CLng(Val(d.P("total_kb"))) - CLng(Val(d.P("usado_kb"))) - (Bytes(d.Raiz) + 1023) \ 1024)
    End Function

    Private Function Espacio(d As Dispositivo, o As StringBuilder) As Integer
        Dim total = CLng(Val(d.P("total_kb"))), libres = LibresKb(d)
        Dim usado = total - libres
        Dim uso = If(total = 0, 0, CInt(Math.Ceiling(usado * 100.0 / total)))
        o.Append("Filesystem      1K-blocks     Used Available Use% Mounted on" & vbLf &
                 "/dev/block/dm-5 " & total.ToString().PadLeft(9) & " " & usado.ToString().PadLeft(8) & " " &
                 libres.ToString().PadLeft(9) & " " & (uso & "%").PadLeft(4) & " /data" & vbLf)
        Return 0
    End Function

    Private Function Direcciones(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim i = a.FindIndex(Function(x) x = "show" OrElse x = "dev")
        Dim solo = If(i > 0 AndAlso i + 1 < a.Count, a(i + 1), "")
        If solo <> "" AndAlso solo <> "lo" AndAlso solo <> "wlan0" Then er.Append("Device """ & solo & """ does not exist." & vbLf) : Return 1
        If solo <> "wlan0" Then o.Append("1: lo: <LOOPBACK,UP,LOWER_UP> mtu 65536 qdisc noqueue state UNKNOWN group default qlen 1000" & vbLf &
                                         "    inet 127.0.0.1/8 scope host lo" & vbLf & "       valid_lft forever preferred_lft forever" & vbLf)
        Dim ip = d.P("ip")
        If solo <> "lo" AndAlso ip <> "" Then o.Append("30: wlan0: <BROADCAST,MULTICAST,UP,LOWER_UP> mtu 1500 qdisc mq state UP group default qlen 3000" & vbLf &
                                                       "    inet " & ip & "/24 scope global wlan0" & vbLf & "       valid_lft forever preferred_lft forever" & vbLf)
        Return 0
    End Function

    ' "cmd wifi status" llegó con Android 11 (SDK 30).
    Private Function EstadoWifi(d As Dispositivo, orden As String, o As StringBuilder, er As StringBuilder) As Integer
        If orden <> "status" OrElse d.Sdk < 30 Then er.Append("Unknown command: " & orden & vbLf) : Return 255
        Dim red = d.P("red")
        If red = "" Then o.Append("Wifi is disabled" & vbLf) : Return 0
        o.Append("Wifi is enabled" & vbLf & "Wifi scanning is always available" & vbLf & "==== Primary ClientModeManager instance ====" & vbLf &
                 "Wifi is connected to """ & red & """" & vbLf & "WifiInfo: SSID: """ & red & """, BSSID: 02:00:00:00:00:00, IP: /" &
                 d.P("ip") & ", Supplicant state: COMPLETED, RSSI: -52, Link speed: 433Mbps, Frequency: 5180MHz, Net ID: 0" & vbLf)
        Return 0
    End Function

    ' Lo que muestra la pantalla: un PNG con el modelo, la hora y la batería.
    Private Function Captura(d As Dispositivo) As Byte()
        Using bmp As New Bitmap(540, 1170), g = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using fondo As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 540, 1170), Color.FromArgb(24, 52, 110), Color.FromArgb(8, 10, 30), 90.0F),
                  chica As New Font(FontFamily.GenericSansSerif, 14), grande As New Font(FontFamily.GenericSansSerif, 80, FontStyle.Bold),
                  media As New Font(FontFamily.GenericSansSerif, 24), centro As New StringFormat With {.Alignment = StringAlignment.Center}
                g.FillRectangle(fondo, 0, 0, 540, 1170)
                Dim ahora = DateTime.Now
                g.DrawString(ahora.ToString("HH:mm") & "   " & d.P("red"), chica, Brushes.White, 16, 10)
                g.DrawString(d.P("bateria", "50") & " %", chica, Brushes.White, 450, 10)
                g.DrawString(ahora.ToString("HH:mm"), grande, Brushes.White, New RectangleF(0, 300, 540, 140), centro)
                g.DrawString(ahora.ToString("dd/MM/yyyy"), media, Brushes.LightGray, New RectangleF(0, 450, 540, 50), centro)
                g.DrawString(d.P("ro.product.model"), media, Brushes.White, New RectangleF(0, 820, 540, 50), centro)
                g.DrawString("Android " & d.P("ro.build.version.release"), chica, Brushes.LightGray, New RectangleF(0, 870, 540, 40), centro)
            End Using
            Using ms As New MemoryStream
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' ---- Registro (logcat) ----

    Private Function Logcat(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        ' Real logcat keeps streaming new entries unless -d or -t is given. This one prints the
        ' stored log once and returns, and it ignores tag:priority filters. Lines go to crash only
        ' when fatal or an AndroidRuntime error, and all others go to main, so the system buffer
        ' stays empty.
        Dim buffers As New List(Of String), formato = "threadtime", ultimas = -1
        For i = 1 To a.Count - 1
            Dim valor = If(i + 1 < a.Count, a(i + 1), "")
            Select Case a(i)
                Case "-b" : buffers.AddRange(valor.Split(","c))
                Case "-v" : formato = valor
                Case "-t" : If Not Integer.TryParse(valor, ultimas) Then er.Append("logcat: -t """ & valor & """ isn't an integer" & vbLf) : Return 1
                Case "-c" : File.WriteAllText(d.Archivo("registro.txt"), "") : Return 0
            End Select
        Next
        If buffers.Count = 0 Then buffers.AddRange({"main", "system", "crash"})
        Dim patron As New Regex("^(\d\d-\d\d \d\d:\d\d:\d\d\.\d+)\s+(\d+)\s+(\d+) ([VDIWEF]) (.*?)\s*: (.*)$")
        Dim lineas = If(File.Exists(d.Archivo("registro.txt")), File.ReadAllLines(d.Archivo("registro.txt")), {}) _
            .Select(Function(l) New With {.Texto = l, .M = patron.Match(l)}) _
            .Select(Function(x) New With {x.Texto, x.M, .Buffer = If(x.M.Success AndAlso (x.M.Groups(4).Value = "F" OrElse
                (x.M.Groups(4).Value = "E" AndAlso x.M.Groups(5).Value = "AndroidRuntime")), "crash", "main")}) _
            .Where(Function(x) x.Texto <> "" AndAlso (buffers.Contains(x.Buffer) OrElse buffers.Contains("all"))).ToList()
        If ultimas >= 0 Then lineas = lineas.Skip(Math.Max(0, lineas.Count - ultimas)).ToList()
        Dim vistos As New HashSet(Of String)
        For Each x In lineas
            If vistos.Add(x.Buffer) Then o.Append("--------- beginning of " & x.Buffer & vbLf)
            Dim g = x.M.Groups
            If Not x.M.Success Then
                o.Append(x.Texto)
            ElseIf formato = "time" OrElse formato = "brief" Then
                o.Append(If(formato = "time", g(1).Value & " ", "") & g(4).Value & "/" & g(5).Value & "(" & g(2).Value.PadLeft(5) & "): " & g(6).Value)
            Else
                o.Append(g(1).Value & " " & g(2).Value.PadLeft(5) & " " & g(3).Value.PadLeft(5) & " " & g(4).Value & " " & g(5).Value & ": " & g(6).Value)
            End If
            o.Append(vbLf)
        Next
        Return 0
    End Function

    ' ---- Archivos (toybox) ----

    Private Function Listar(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim opciones = String.Concat(a.Skip(1).Where(Function(x) x.StartsWith("-")))
        Dim largo = opciones.Contains("l"), todos = opciones.Contains("a")
        Dim rutas = a.Skip(1).Where(Function(x) Not x.StartsWith("-")).DefaultIfEmpty(".").ToList()
        Dim codigo = 0
        For Each r In rutas
            Dim normal = d.Normal(r, Not largo OrElse r.EndsWith("/"))
            Dim enlace = d.Enlaces().ContainsKey(normal)
            Dim propia = d.Ruta(normal)
            If Not enlace AndAlso Not File.Exists(propia) AndAlso Not Directory.Exists(propia) Then
                er.Append("ls: " & r & ": No such file or directory" & vbLf) : codigo = 1 : Continue For
            End If
            If rutas.Count > 1 Then o.Append(r & ":" & vbLf)
            Dim filas As New List(Of String())
            If enlace OrElse File.Exists(propia) Then
                filas.Add(Fila(d, normal, r))
            Else
                If todos Then filas.Add(Fila(d, normal, ".")) : filas.Add(Fila(d, d.Normal(normal & "/.."), ".."))
                Dim base = normal.TrimEnd("/"c) & "/"
                Dim nombres = Directory.GetFileSystemEntries(propia).Select(Function(x) Path.GetFileName(x)) _
                    .Concat(d.Enlaces().Keys.Where(Function(k) k.StartsWith(base) AndAlso k.IndexOf("/"c, base.Length) < 0).Select(Function(k) k.Substring(base.Length))) _
                    .Where(Function(n) todos OrElse Not n.StartsWith(".")).Distinct().OrderBy(Function(n) n, StringComparer.Ordinal)
                For Each n In nombres : filas.Add(Fila(d, base & n, n)) : Next
            End If
            If Not largo Then
                For Each f In filas : o.Append(f(6).Split({" -> "}, StringSplitOptions.None)(0) & vbLf) : Next
                Continue For
            End If
            If Directory.Exists(propia) AndAlso Not enlace Then o.Append("total " & filas.Sum(Function(f) ((CLng(f(4)) + 4095) \ 4096) * 4) & vbLf)
            Dim ancho = Function(c As Integer) filas.Max(Function(f) f(c).Length)
            For Each f In filas
                o.Append(f(0) & " " & f(1).PadLeft(ancho(1)) & " " & f(2).PadRight(ancho(2)) & " " & f(3).PadRight(ancho(3)) & " " &
                         f(4).PadLeft(ancho(4)) & " " & f(5) & " " & f(6) & vbLf)
            Next
        Next
        Return codigo
    End Function

    ' Una fila de ls -l: permisos, enlaces, dueño, grupo, tamaño, fecha y nombre.
    Private Function Fila(d As Dispositivo, ruta As String, nombre As String) As String()
        Dim destino As String = Nothing
        If d.Enlaces().TryGetValue(ruta, destino) Then
            Return {"lrwxrwxrwx", "1", "root", "root", destino.Length.ToString(), Fecha(File.GetLastWriteTime(d.Archivo("enlaces.txt"))), nombre & " -> " & destino}
        End If
        Dim propia = d.Ruta(ruta)
        Dim compartido = (ruta & "/").StartsWith("/sdcard/") OrElse (ruta & "/").StartsWith("/storage/")
        Dim grupo = If(compartido, "sdcard_rw", "root")
        If Directory.Exists(propia) Then
            Return {If(compartido, "drwxrwx--x", "drwxr-xr-x"), (2 + Directory.GetDirectories(propia).Length).ToString(), "root", grupo, "4096",
                    Fecha(Directory.GetLastWriteTime(propia)), nombre}
        End If
        Return {If(compartido, "-rw-rw----", "-rw-r--r--"), "1", "root", grupo, New FileInfo(propia).Length.ToString(), Fecha(File.GetLastWriteTime(propia)), nombre}
    End Function

    Private Function Fecha(f As DateTime) As String
        Return f.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' mv y cp: sobre un archivo existente lo reemplazan; dentro de una carpeta existente dejan el mismo nombre.
    Private Function Mover(d As Dispositivo, a As List(Of String), er As StringBuilder, copiar As Boolean) As Integer
        Dim orden = a(0)
        Dim r = a.Skip(1).Where(Function(x) Not x.StartsWith("-")).ToList()
        If r.Count <> 2 Then er.Append(orden & ": Need 2 arguments" & vbLf) : Return 1
        Dim desde = d.Ruta(r(0)), destino = r(1)
        Dim esCarpeta = Directory.Exists(desde)
        If Not esCarpeta AndAlso Not File.Exists(desde) Then er.Append(orden & ": bad '" & r(0) & "': No such file or directory" & vbLf) : Return 1
        If Directory.Exists(d.Ruta(destino)) Then destino = destino.TrimEnd("/"c) & "/" & Path.GetFileName(desde)
        Dim hasta = d.Ruta(destino)
        Dim motivo = ""
        If (Not copiar AndAlso Not d.Escribible(r(0))) OrElse Not d.Escribible(destino) Then
            motivo = "Permission denied"
        ElseIf Not Directory.Exists(Path.GetDirectoryName(hasta)) Then
            motivo = "No such file or directory"
        ElseIf esCarpeta AndAlso copiar Then
            ' This cp refuses every directory, even with -r, whereas toybox cp -r copies the tree.
            er.Append(orden & ": Skipped dir '" & r(0) & "'" & vbLf) : Return 1
        ElseIf hasta = desde OrElse (esCarpeta AndAlso hasta.StartsWith(desde & Path.DirectorySeparatorChar)) Then
            motivo = "Invalid argument"
        ElseIf Directory.Exists(hasta) Then
            motivo = If(Not esCarpeta, "Is a directory", If(Directory.EnumerateFileSystemEntries(hasta).Any(), "Directory not empty", ""))
            If motivo = "" Then Directory.Delete(hasta)
        ElseIf esCarpeta AndAlso File.Exists(hasta) Then
            motivo = "Not a directory"
        End If
        If motivo <> "" Then er.Append(orden & ": '" & destino & "': " & motivo & vbLf) : Return 1
        If File.Exists(hasta) Then File.Delete(hasta)
        If esCarpeta Then
            Directory.Move(desde, hasta)
        ElseIf copiar Then
            File.Copy(desde, hasta)
        Else
            File.Move(desde, hasta)
        End If
        Return 0
    End Function

    ' rm, rmdir y mkdir.
    Private Function Cambiar(d As Dispositivo, a As List(Of String), er As StringBuilder) As Integer
        Dim orden = a(0)
        Dim opciones = String.Concat(a.Skip(1).Where(Function(x) x.StartsWith("-")))
        Dim rutas = a.Skip(1).Where(Function(x) Not x.StartsWith("-")).ToList()
        If rutas.Count = 0 Then er.Append(orden & ": Needs 1 argument" & vbLf) : Return 1
        Dim codigo = 0
        For Each r In rutas
            Dim propia = d.Ruta(r)
            Dim esCarpeta = Directory.Exists(propia), existe = esCarpeta OrElse File.Exists(propia)
            Dim motivo = ""
            If orden = "mkdir" Then
                If existe Then
                    motivo = If(opciones.Contains("p") AndAlso esCarpeta, "", "File exists")
                ElseIf Not opciones.Contains("p") AndAlso Not Directory.Exists(Path.GetDirectoryName(propia)) Then
                    motivo = "No such file or directory"
                ElseIf Not d.Escribible(r) Then
                    motivo = "Permission denied"
                Else
                    Directory.CreateDirectory(propia)
                End If
            ElseIf Not existe Then
                motivo = If(orden = "rm" AndAlso opciones.Contains("f"), "", "No such file or directory")
            ElseIf Not d.Escribible(r) Then
                motivo = "Permission denied"
            ElseIf orden = "rmdir" Then
                motivo = If(Not esCarpeta, "Not a directory", If(Directory.EnumerateFileSystemEntries(propia).Any(), "Directory not empty", ""))
                If motivo = "" Then Directory.Delete(propia)
            ElseIf esCarpeta Then
                motivo = If(opciones.Contains("r") OrElse opciones.Contains("R"), "", "Is a directory")
                If motivo = "" Then Directory.Delete(propia, True)
            Else
                File.Delete(propia)
            End If
            If motivo <> "" Then er.Append(orden & ": '" & r & "': " & motivo & vbLf) : codigo = 1
        Next
        Return codigo
    End Function

End Module
