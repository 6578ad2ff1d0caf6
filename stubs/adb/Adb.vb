' Stand-in de adb (Android Debug Bridge) y de los equipos Android detrás de él, para correr
' BriveRex en esta máquina, donde no hay teléfonos. Responde los comandos que manda el programa
' calculando cada respuesta de los archivos de sus equipos.
'
' Equipos: la carpeta de la variable ADB_EQUIPOS o, sin ella, "equipos" junto a adb.exe. Cada
' subcarpeta es un equipo y su nombre es el número de serie:
'   propiedades.txt  clave=valor: las de getprop (ro.*) y estado= (device, unauthorized u offline;
'                    "unauthorized" es un equipo que aún no aceptó la depuración USB), cable= (no:
'                    solo se ve por Wi-Fi), bateria=, carga= (status de dumpsys battery), red= e ip=
'                    (Wi-Fi; solo 127.0.0.1), total_kb= y usado_kb= (/data sin contar almacenamiento/).
'   paquetes.txt     paquete|versionCode|versionName|actualizado|firmas|permisos pedidos|concedidos
'   registro.txt     el registro del equipo (líneas de logcat -v threadtime).
'   acciones.txt     lo que se hizo en el equipo (teclas, aplicaciones abiertas...).
'   enlaces.txt      enlaces simbólicos: "/ruta -> /destino".
'   almacenamiento/  la raíz de archivos del equipo (/sdcard está en almacenamiento/sdcard).
' Las conexiones (servidor, equipos en modo tcpip y direcciones conectadas) van en conexiones.txt,
' en la carpeta de equipos. "tcpip" deja escuchando en ip:puerto otro proceso de este mismo programa,
' que termina con kill-server o usb.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Friend Module Adb

    Friend ReadOnly Salida As New StreamWriter(Console.OpenStandardOutput(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
    Friend ReadOnly Errores As New StreamWriter(Console.OpenStandardError(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
    Private ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Friend ReadOnly Property Carpeta As String
        Get
            Dim c = Environment.GetEnvironmentVariable("ADB_EQUIPOS")
            Return If(String.IsNullOrEmpty(c), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "equipos"), c)
        End Get
    End Property

    Function Main(args As String()) As Integer
        Try
            Return Correr(args.ToList())
        Catch ex As Exception
            Errores.WriteLine("adb: error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Correr(a As List(Of String)) As Integer
        If a.Count = 4 AndAlso a(0) = "__escuchar" Then Return Escuchar(a(1), a(2), Integer.Parse(a(3)))
        Dim serie As String = Nothing
        While a.Count >= 2 AndAlso a(0) = "-s"
            serie = a(1) : a.RemoveRange(0, 2)
        End While
        If a.Count = 0 Then Return Fallar("adb: usage: adb [-s SERIAL] COMMAND ...")
        Dim orden = a(0)
        Select Case orden
            Case "start-server" : Iniciar() : Return 0
            Case "kill-server" : Estado(Sub(l) l.Clear()) : Return 0
            Case "devices" : Iniciar() : ListarEquipos(a.Contains("-l")) : Return 0
            Case "connect" : Iniciar() : Return Conectar(If(a.Count > 1, a(1), ""))
            Case "disconnect" : Iniciar() : Return Desconectar(If(a.Count > 1, a(1), ""))
            Case "shell", "exec-out", "install", "uninstall", "logcat", "push", "pull", "tcpip", "usb"
            Case Else : Return Fallar("adb: unknown command " & orden)
        End Select

        Iniciar()
        Dim d As Dispositivo = Nothing
        Dim codigo = Elegir(serie, d)
        If codigo <> 0 Then Return codigo
        Select Case orden
            Case "shell", "exec-out" : Return Consola.Ordenar(d, UnirArgumentos(a.Skip(1).ToList()), orden = "exec-out")
            Case "logcat" : Return Consola.Ordenar(d, "logcat " & UnirArgumentos(a.Skip(1).ToList()), False)
            Case "install" : Return Paquetes.Instalar(d, a.Skip(1).ToList())
            Case "uninstall" : Return Paquetes.Desinstalar(d, If(a.Count > 1, a(a.Count - 1), ""))
            Case "push" : Return Copiar(d, a.Skip(1).ToList(), True)
            Case "pull" : Return Copiar(d, a.Skip(1).ToList(), False)
            Case "tcpip" : Return ModoTcp(d, If(a.Count > 1, a(1), ""))
            Case Else
                Estado(Sub(l) l.RemoveAll(Function(x) x.StartsWith("escucha " & d.Serie & " ") OrElse x.EndsWith(" " & d.Serie)))
                Salida.WriteLine("restarting in USB mode")
                Return 0
        End Select
    End Function

    Friend Function Fallar(texto As String, Optional codigo As Integer = 1) As Integer
        Errores.WriteLine(texto)
        Return codigo
    End Function

    ' adb une con espacios lo que sigue a "shell". Mono quita las comillas sencillas que Windows deja
    ' (ls -la '/a b' llega como "/a b"), así que con varias partes se vuelven a poner donde hay espacios.
    Private Function UnirArgumentos(partes As List(Of String)) As String
        If partes.Count = 1 Then Return partes(0)
        Return String.Join(" ", partes.Select(Function(p) If(p.IndexOfAny({" "c, vbTab(0), "'"c, """"c}) < 0, p, "'" & p.Replace("'", "'\''") & "'")))
    End Function

    ' ---- Servidor y conexiones (conexiones.txt) ----

    ' Lee y reescribe conexiones.txt con el archivo tomado, para que varios adb a la vez no se pisen.
    Friend Sub Estado(cambio As Action(Of List(Of String)))
        Directory.CreateDirectory(Carpeta)
        Reintentar(Sub()
                       Using fs As New FileStream(Path.Combine(Carpeta, "conexiones.txt"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                           Dim lineas = New StreamReader(fs).ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
                           Dim antes = String.Join(vbLf, lineas)
                           cambio(lineas)
                           If String.Join(vbLf, lineas) = antes Then Exit Sub
                           fs.SetLength(0)
                           Dim b = Encoding.UTF8.GetBytes(String.Concat(lineas.Select(Function(x) x & vbLf)))
                           fs.Write(b, 0, b.Length)
                       End Using
                   End Sub)
    End Sub

    ' Repite un acceso a un archivo que otro adb tiene abierto en ese momento.
    Friend Sub Reintentar(accion As Action)
        For intento = 1 To 100
            Try
                accion() : Exit Sub
            Catch ex As IOException When intento < 100
                Threading.Thread.Sleep(50)
            End Try
        Next
    End Sub

    ' Como adb: cualquier comando arranca el servidor si no está corriendo.
    Private Sub Iniciar()
        Dim nuevo = False
        Estado(Sub(l)
                   nuevo = Not l.Contains("servidor")
                   If nuevo Then l.Insert(0, "servidor")
               End Sub)
        If nuevo Then Errores.WriteLine("* daemon not running; starting now at tcp:5037" & vbLf & "* daemon started successfully")
    End Sub

    ' Lo que adb ve: cada equipo por cable y cada dirección conectada, con su serie y estado.
    Private Function Vistos() As List(Of KeyValuePair(Of String, Dispositivo))
        Dim r As New List(Of KeyValuePair(Of String, Dispositivo))
        If Not Directory.Exists(Carpeta) Then Return r
        Dim equipos = Directory.GetDirectories(Carpeta).OrderBy(Function(x) x, StringComparer.Ordinal) _
            .Where(Function(x) File.Exists(Path.Combine(x, "propiedades.txt"))).Select(Function(x) New Dispositivo(x)).ToList()
        For Each d In equipos.Where(Function(x) x.P("cable", "si") <> "no")
            r.Add(New KeyValuePair(Of String, Dispositivo)(d.Serie, d))
        Next
        Dim lineas As List(Of String) = Nothing
        Estado(Sub(l) lineas = l.ToList())
        For Each c In lineas.Where(Function(x) x.StartsWith("conectado "))
            Dim p = c.Split(" "c)
            Dim d = equipos.FirstOrDefault(Function(x) x.Serie = p(2))
            If d IsNot Nothing Then r.Add(New KeyValuePair(Of String, Dispositivo)(p(1), d))
        Next
        Return r
    End Function

    Private Sub ListarEquipos(largo As Boolean)
        Salida.WriteLine("List of devices attached")
        Dim n = 0
        For Each v In Vistos()
            n += 1
            Dim d = v.Value
            If Not largo Then Salida.WriteLine(v.Key & vbTab & d.Estado) : Continue For
            Dim datos = If(v.Key = d.Serie, " usb:1-" & n, "")
            If d.Estado = "device" Then datos &= " product:" & d.P("ro.product.name") & " model:" & d.P("ro.product.model").Replace(" "c, "_"c) & " device:" & d.P("ro.product.device")
            Salida.WriteLine(v.Key.PadRight(22) & " " & d.Estado & datos & " transport_id:" & n)
        Next
        Salida.WriteLine()
    End Sub

    ' El equipo de -s, o el único que hay.
    Private Function Elegir(serie As String, ByRef d As Dispositivo) As Integer
        Dim lista = Vistos()
        If serie IsNot Nothing Then
            lista = lista.Where(Function(v) v.Key = serie).ToList()
            If lista.Count = 0 Then Return Fallar("error: device '" & serie & "' not found")
        End If
        If lista.Count = 0 Then Return Fallar("error: no devices/emulators found")
        If lista.Count > 1 Then Return Fallar("error: more than one device/emulator")
        d = lista(0).Value
        If d.Estado = "unauthorized" Then Return Fallar("error: device unauthorized." & vbLf &
            "This adb server's $ADB_VENDOR_KEYS is not set" & vbLf & "Try 'adb kill-server' if that seems wrong." & vbLf &
            "Otherwise check for a confirmation dialog on your device.")
        If d.Estado <> "device" Then Return Fallar("error: device " & d.Estado)
        Return 0
    End Function

    ' ---- Wi-Fi ----

    Private Function ModoTcp(d As Dispositivo, puerto As String) As Integer
        Dim p As Integer
        If Not Integer.TryParse(puerto, p) OrElse p < 1 OrElse p > 65535 Then Return Fallar("adb: usage: adb tcpip PORT")
        Dim ip = d.P("ip")
        Dim local As IPAddress = Nothing
        Dim escucha = "escucha " & d.Serie & " " & ip & " " & p & " "
        ' adbd reinicia: se cortan las conexiones por red que tenía.
        Estado(Sub(l)
                   l.RemoveAll(Function(x) x.StartsWith("escucha " & d.Serie & " ") OrElse x.EndsWith(" " & d.Serie))
                   If IPAddress.TryParse(ip, local) AndAlso IPAddress.IsLoopback(local) Then l.Add(escucha & "0")
               End Sub)
        If local IsNot Nothing AndAlso IPAddress.IsLoopback(local) Then
            Dim yo = Reflection.Assembly.GetEntryAssembly().Location
            Dim proc = Process.Start(New ProcessStartInfo(yo, "__escuchar " & d.Serie & " " & ip & " " & p) With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Estado(Sub(l)
                       Dim i = l.IndexOf(escucha & "0")
                       If i >= 0 Then l(i) = escucha & proc.Id
                   End Sub)
        End If
        Salida.WriteLine("restarting in TCP mode port: " & p)
        Return 0
    End Function

    ' El adbd del equipo en modo tcpip: acepta y cierra conexiones hasta que su línea desaparece.
    Private Function Escuchar(serie As String, ip As String, puerto As Integer) As Integer
        Dim yo = Process.GetCurrentProcess().Id
        Dim linea = "escucha " & serie & " " & ip & " " & puerto & " "
        Dim sigue = Function()
                        Dim ok = False
                        If Not File.Exists(Path.Combine(Carpeta, "conexiones.txt")) Then Return False
                        Estado(Sub(l) ok = l.Contains(linea & "0") OrElse l.Contains(linea & yo))
                        Return ok
                    End Function
        Dim oyente As New TcpListener(IPAddress.Parse(ip), puerto)
        For intento = 1 To 40
            Try
                oyente.Start() : Exit For
            Catch ex As SocketException
                If intento = 40 OrElse Not sigue() Then
                    Estado(Sub(l) l.RemoveAll(Function(x) x.StartsWith(linea)))
                    Return 1
                End If
                Threading.Thread.Sleep(100)
            End Try
        Next
        Dim reloj = Stopwatch.StartNew()
        Do
            While oyente.Pending()
                oyente.AcceptTcpClient().Close()
            End While
            Threading.Thread.Sleep(50)
            If reloj.ElapsedMilliseconds > 250 Then
                If Not sigue() Then Exit Do
                reloj.Restart()
            End If
        Loop
        oyente.Stop()
        Return 0
    End Function

    Private Function Direccion(texto As String) As String
        Return If(texto.Contains(":"), texto, texto & ":5555")
    End Function

    Private Function Conectar(texto As String) As Integer
        If texto = "" Then Return Fallar("adb: usage: adb connect HOST[:PORT]")
        Dim dir = Direccion(texto).Replace("localhost:", "127.0.0.1:")
        Dim p = dir.Split(":"c)
        Dim puerto As Integer
        Dim ip As IPAddress = Nothing
        If p.Length <> 2 OrElse Not Integer.TryParse(p(1), puerto) OrElse Not IPAddress.TryParse(p(0), ip) Then _
            Return Fallar("failed to connect to '" & dir & "': Name or service not known")
        ' Solo se habla con 127.0.0.1: cualquier otra dirección no tiene un equipo de muestra detrás.
        If Not IPAddress.IsLoopback(ip) Then Return Fallar("failed to connect to '" & dir & "': No route to host")
        Try
            Using c As New TcpClient()
                If Not c.ConnectAsync(ip, puerto).Wait(2000) Then Return Fallar("failed to connect to '" & dir & "': Connection timed out")
            End Using
        Catch ex As Exception
            Return Fallar("failed to connect to '" & dir & "': Connection refused")
        End Try
        Dim resultado = ""
        Estado(Sub(l)
                   Dim e = l.FirstOrDefault(Function(x) x.StartsWith("escucha ") AndAlso x.Split(" "c)(2) = p(0) AndAlso x.Split(" "c)(3) = p(1))
                   If e Is Nothing Then
                       resultado = "failed to connect to '" & dir & "': Connection reset by peer"
                   ElseIf l.Any(Function(x) x.StartsWith("conectado " & dir & " ")) Then
                       resultado = "already connected to " & dir
                   Else
                       l.Add("conectado " & dir & " " & e.Split(" "c)(1))
                       resultado = "connected to " & dir
                   End If
               End Sub)
        If resultado.StartsWith("failed") Then Return Fallar(resultado)
        Salida.WriteLine(resultado)
        Return 0
    End Function

    Private Function Desconectar(texto As String) As Integer
        Dim dir = If(texto = "", "", Direccion(texto))
        Dim hubo = False
        Estado(Sub(l) hubo = l.RemoveAll(Function(x) x.StartsWith("conectado " & If(dir = "", "", dir & " "))) > 0)
        If dir = "" Then Salida.WriteLine("disconnected everything") : Return 0
        If Not hubo Then Return Fallar("error: no such device '" & dir & "'")
        Salida.WriteLine("disconnected " & dir)
        Return 0
    End Function

    ' ---- push y pull ----

    Private Function Copiar(d As Dispositivo, a As List(Of String), enviar As Boolean) As Integer
        a.RemoveAll(Function(x) x.StartsWith("-"))
        If a.Count <> 2 Then Return Fallar("adb: usage: adb " & If(enviar, "push LOCAL... REMOTE", "pull REMOTE... LOCAL"))
        Dim origen = a(0), destino = a(1)
        Dim reloj = Stopwatch.StartNew()
        Dim archivos = 0, bytes = 0L
        Dim desde As String, hasta As String
        If enviar Then
            desde = Path.GetFullPath(origen)
            If Not File.Exists(desde) AndAlso Not Directory.Exists(desde) Then Return Fallar("adb: error: cannot stat '" & origen & "': No such file or directory")
            Dim remoto = If(destino.EndsWith("/") OrElse Directory.Exists(d.Ruta(destino)), destino.TrimEnd("/"c) & "/" & Path.GetFileName(desde.TrimEnd(Path.DirectorySeparatorChar)), destino)
            If Not d.Escribible(remoto) Then Return Fallar("adb: error: failed to copy '" & origen & "' to '" & remoto & "': remote couldn't create file: Permission denied")
            hasta = d.Ruta(remoto)
            Dim padre = Path.GetDirectoryName(hasta)
            While padre.Length > d.Raiz.Length AndAlso Not Directory.Exists(padre)
                If File.Exists(padre) Then Return Fallar("adb: error: failed to copy '" & origen & "' to '" & remoto & "': remote couldn't create file: Not a directory")
                padre = Path.GetDirectoryName(padre)
            End While
            If File.Exists(desde) AndAlso Directory.Exists(hasta) Then Return Fallar("adb: error: failed to copy '" & origen & "' to '" & remoto & "': remote couldn't create file: Is a directory")
        Else
            desde = d.Ruta(origen)
            If Not File.Exists(desde) AndAlso Not Directory.Exists(desde) Then Return Fallar("adb: error: failed to stat remote object '" & origen & "': No such file or directory")
            hasta = Path.GetFullPath(destino)
            If Directory.Exists(hasta) Then hasta = Path.Combine(hasta, Path.GetFileName(desde.TrimEnd(Path.DirectorySeparatorChar)))
            If Not Directory.Exists(Path.GetDirectoryName(hasta)) Then Return Fallar("adb: error: cannot create file/directory '" & destino & "': No such file or directory")
        End If
        Dim lista = If(File.Exists(desde), {desde}, Directory.GetFiles(desde, "*", SearchOption.AllDirectories))
        For Each f In lista
            Dim copia = If(f = desde, hasta, Path.Combine(hasta, f.Substring(desde.Length).TrimStart(Path.DirectorySeparatorChar)))
            Directory.CreateDirectory(Path.GetDirectoryName(copia))
            Dim listo = False
            Try
                Using de = File.OpenRead(f), hacia = File.Create(copia)
                    de.CopyTo(hacia)
                    bytes += de.Length
                End Using
                listo = True
            Finally
                If Not listo AndAlso File.Exists(copia) Then File.Delete(copia)
            End Try
            archivos += 1
        Next
        Dim s = Math.Max(reloj.Elapsed.TotalSeconds, 0.001)
        Salida.WriteLine(origen & If(File.Exists(desde), "", "/") & ": " & archivos & If(archivos = 1, " file ", " files ") &
                         If(enviar, "pushed", "pulled") & ", 0 skipped. " & (bytes / s / 1048576).ToString("0.0", Inv) &
                         " MB/s (" & bytes & " bytes in " & s.ToString("0.000", Inv) & "s)")
        Return 0
    End Function

End Module

' Un equipo: su carpeta y sus propiedades.
Friend Class Dispositivo
    Public ReadOnly Serie As String, Carpeta As String, Raiz As String
    Private ReadOnly _props As New Dictionary(Of String, String)
    Private _enlaces As Dictionary(Of String, String)

    Public Sub New(carpeta As String)
        Me.Carpeta = carpeta
        Serie = Path.GetFileName(carpeta)
        Raiz = Path.Combine(carpeta, "almacenamiento")
        For Each l In File.ReadAllLines(Path.Combine(carpeta, "propiedades.txt"))
            Dim i = l.IndexOf("="c)
            If i > 0 AndAlso Not l.StartsWith("#") Then _props(l.Substring(0, i).Trim()) = l.Substring(i + 1).Trim()
        Next
        If Not _props.ContainsKey("ro.serialno") Then _props("ro.serialno") = Serie
    End Sub

    Public Function P(clave As String, Optional defecto As String = "") As String
        Dim v As String = Nothing
        Return If(_props.TryGetValue(clave, v), v, defecto)
    End Function

    ' Las de getprop: las claves con punto.
    Public Function Propiedades() As IEnumerable(Of KeyValuePair(Of String, String))
        Return _props.Where(Function(x) x.Key.Contains("."c)).OrderBy(Function(x) x.Key, StringComparer.Ordinal)
    End Function

    Public Function Estado() As String
        Return P("estado", "device")
    End Function

    Public Function Sdk() As Integer
        Return CInt(Val(P("ro.build.version.sdk", "30")))
    End Function

    Public Function Archivo(nombre As String) As String
        Return Path.Combine(Carpeta, nombre)
    End Function

    Public Sub Anotar(nombre As String, linea As String)
        Reintentar(Sub() File.AppendAllText(Archivo(nombre), linea & vbLf))
    End Sub

    ' Una línea del registro del equipo, en el formato de logcat -v threadtime.
    Public Sub Registrar(nivel As String, etiqueta As String, pid As Integer, texto As String)
        Anotar("registro.txt", DateTime.Now.ToString("MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) &
               " " & pid.ToString().PadLeft(5) & " " & pid.ToString().PadLeft(5) & " " & nivel & " " & etiqueta & ": " & texto)
    End Sub

    ' Enlaces del equipo: ruta -> destino.
    Public Function Enlaces() As Dictionary(Of String, String)
        If _enlaces IsNot Nothing Then Return _enlaces
        Dim r As New Dictionary(Of String, String)
        _enlaces = r
        If File.Exists(Archivo("enlaces.txt")) Then
            For Each l In File.ReadAllLines(Archivo("enlaces.txt"))
                Dim i = l.IndexOf(" -> ")
                If i > 0 AndAlso Not l.StartsWith("#") Then r(l.Substring(0, i).Trim()) = l.Substring(i + 4).Trim()
            Next
        End If
        Return r
    End Function

    ' La ruta del equipo normalizada (la carpeta de trabajo de adb shell es /), siguiendo los enlaces;
    ' el último tramo solo si seguirUltimo.
    Public Function Normal(ruta As String, Optional seguirUltimo As Boolean = True) As String
        Dim mapa = Enlaces()
        Dim pila As New List(Of String)
        Dim pendientes As New Queue(Of String)(ruta.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries))
        Dim saltos = 0
        While pendientes.Count > 0
            Dim t = pendientes.Dequeue()
            If t = "." Then Continue While
            If t = ".." Then
                If pila.Count > 0 Then pila.RemoveAt(pila.Count - 1)
                Continue While
            End If
            pila.Add(t)
            Dim actual = "/" & String.Join("/", pila)
            Dim destino As String = Nothing
            If (pendientes.Count > 0 OrElse seguirUltimo) AndAlso saltos < 20 AndAlso mapa.TryGetValue(actual, destino) Then
                saltos += 1
                pila.RemoveAt(pila.Count - 1)
                If destino.StartsWith("/") Then pila.Clear()
                Dim resto = pendientes.ToList()
                pendientes = New Queue(Of String)(destino.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Concat(resto))
            End If
        End While
        Return "/" & String.Join("/", pila)
    End Function

    ' La ruta en esta máquina de una ruta del equipo.
    Public Function Ruta(rutaEquipo As String, Optional seguirUltimo As Boolean = True) As String
        Dim n = Normal(rutaEquipo, seguirUltimo)
        Return If(n = "/", Raiz, Path.Combine(Raiz, n.Substring(1).Replace("/"c, Path.DirectorySeparatorChar)))
    End Function

    ' El shell de adb solo escribe en el almacenamiento compartido y en /data/local/tmp.
    Public Function Escribible(rutaEquipo As String) As Boolean
        Dim n = Normal(rutaEquipo) & "/"
        Return (n.StartsWith("/sdcard/") AndAlso n <> "/sdcard/") OrElse (n.StartsWith("/data/local/tmp/") AndAlso n <> "/data/local/tmp/")
    End Function
End Class
