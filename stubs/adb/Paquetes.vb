' Los paquetes del equipo en el stand-in de adb: install y uninstall leyendo el APK de verdad (aapt y
' openssl de Debian), dumpsys package, pm, appops, dumpsys deviceidle y monkey, sobre paquetes.txt.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

' Una aplicación: una línea de paquetes.txt, o lo leído de un APK.
Friend Class Paquete
    Public Nombre As String = "", Version As String = "", Fecha As String = ""
    Public Codigo As Long, MinSdk As Integer, DePrueba As Boolean, Dividido As Boolean
    Public Firmas As New List(Of String), Pide As New List(Of String), Concedidos As New List(Of String)

    ' paquete|versionCode|versionName|actualizado|firmas|permisos pedidos|concedidos (listas con comas).
    Public Shared Function Leer(linea As String) As Paquete
        Dim c = (linea & "||||||").Split("|"c)
        Dim lista = Function(t As String) t.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).ToList()
        Return New Paquete With {.Nombre = c(0).Trim(), .Codigo = CLng(Val(c(1))), .Version = c(2).Trim(), .Fecha = c(3).Trim(),
                                 .Firmas = lista(c(4)), .Pide = lista(c(5)), .Concedidos = lista(c(6))}
    End Function

    Public Overrides Function ToString() As String
        Return String.Join("|", Nombre, Codigo, Version, Fecha, String.Join(",", Firmas), String.Join(",", Pide), String.Join(",", Concedidos))
    End Function
End Class

Friend Module Paquetes

    ' Permisos que el equipo conoce: r de tiempo de ejecución y d de desarrollo (se conceden con
    ' pm grant), n los demás; ":N" es el SDK desde el que existen.
    Private ReadOnly Conocidos As Dictionary(Of String, String) = (
        "r:ACCESS_FINE_LOCATION r:ACCESS_COARSE_LOCATION r:ACCESS_BACKGROUND_LOCATION:29 r:READ_EXTERNAL_STORAGE " &
        "r:WRITE_EXTERNAL_STORAGE r:CAMERA r:RECORD_AUDIO r:READ_PHONE_STATE r:CALL_PHONE r:READ_CONTACTS " &
        "r:POST_NOTIFICATIONS:33 r:READ_MEDIA_IMAGES:33 r:READ_MEDIA_VIDEO:33 d:READ_LOGS d:WRITE_SECURE_SETTINGS d:DUMP " &
        "d:PACKAGE_USAGE_STATS d:SET_ANIMATION_SCALE n:INTERNET n:SYSTEM_ALERT_WINDOW n:MANAGE_EXTERNAL_STORAGE:30 " &
        "n:FOREGROUND_SERVICE:28 n:FOREGROUND_SERVICE_MEDIA_PROJECTION:34 n:REQUEST_IGNORE_BATTERY_OPTIMIZATIONS " &
        "n:RECEIVE_BOOT_COMPLETED n:ACCESS_NETWORK_STATE n:ACCESS_WIFI_STATE n:WAKE_LOCK n:REQUEST_INSTALL_PACKAGES n:VIBRATE"
        ).Split(" "c).ToDictionary(Function(x) "android.permission." & x.Split(":"c)(1), Function(x) x)

    ' Operaciones de appops, con el mismo ":N".
    Private ReadOnly Operaciones As String() = {"SYSTEM_ALERT_WINDOW", "MANAGE_EXTERNAL_STORAGE:30", "PROJECT_MEDIA",
        "RUN_IN_BACKGROUND", "RUN_ANY_IN_BACKGROUND:28", "REQUEST_INSTALL_PACKAGES", "GET_USAGE_STATS", "WRITE_SETTINGS"}

    Private Function Existe(d As Dispositivo, entrada As String) As Boolean
        Dim c = entrada.Split(":"c)
        Return c.Length < 3 OrElse d.Sdk >= CInt(c(2))
    End Function

    Public Function Lista(d As Dispositivo) As List(Of Paquete)
        If Not File.Exists(d.Archivo("paquetes.txt")) Then Return New List(Of Paquete)
        Return File.ReadAllLines(d.Archivo("paquetes.txt")).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")) _
            .Select(Function(l) Paquete.Leer(l)).ToList()
    End Function

    Private Sub Guardar(d As Dispositivo, lista As List(Of Paquete))
        Dim texto = "# paquete|versionCode|versionName|actualizado|firmas|permisos pedidos|concedidos" & vbLf &
                    String.Concat(lista.Select(Function(p) p.ToString() & vbLf))
        Reintentar(Sub() File.WriteAllText(d.Archivo("paquetes.txt"), texto))
    End Sub

    ' dumpsys package PKG: nada si no está instalado.
    Public Sub Describir(d As Dispositivo, nombre As String, o As StringBuilder)
        Dim todos = Lista(d)
        Dim p = todos.FirstOrDefault(Function(x) x.Nombre = nombre)
        If p Is Nothing Then Exit Sub
        Dim id = Hash(Encoding.UTF8.GetBytes(nombre), 0, nombre.Length)
        ' The bracketed id here is a hash of the package name, so it is the same on every call,
        ' whereas real dumpsys prints an identity hash of a package object. userId is 10100 plus
        ' the line's position in paquetes.txt, so removing an earlier package shifts it, unlike
        ' Android, where an installed app keeps its uid.
        o.Append("Packages:" & vbLf & "  Package [" & nombre & "] (" & id & "):" & vbLf & "    userId=" & (10100 + todos.IndexOf(p)) & vbLf &
                 "    pkg=Package{" & id & " " & nombre & "}" & vbLf & "    codePath=/data/app/" & nombre & "-1" & vbLf &
                 "    versionCode=" & p.Codigo & vbLf & "    versionName=" & If(p.Version = "", "null", p.Version) & vbLf &
                 "    lastUpdateTime=" & p.Fecha & vbLf & "    signatures=PackageSignatures{" & Hash(Encoding.UTF8.GetBytes(id), 0, id.Length) &
                 " version:2, signatures:[" & String.Join(", ", p.Firmas) & "], past signatures:[]}" & vbLf & "    requested permissions:" & vbLf)
        For Each x In p.Pide : o.Append("      " & x & vbLf) : Next
        o.Append("    install permissions:" & vbLf)
        Dim clase As String = Nothing
        For Each x In p.Pide.Where(Function(y) Conocidos.TryGetValue(y, clase) AndAlso clase(0) = "n"c)
            o.Append("      " & x & ": granted=true" & vbLf)
        Next
        o.Append("    User 0: installed=true hidden=false suspended=false stopped=false notLaunched=false enabled=0" & vbLf & "      runtime permissions:" & vbLf)
        For Each x In p.Pide.Where(Function(y) Conocidos.TryGetValue(y, clase) AndAlso clase(0) <> "n"c)
            o.Append("        " & x & ": granted=" & p.Concedidos.Contains(x).ToString().ToLower() & vbLf)
        Next
    End Sub

    ' ---- install / uninstall ----

    Public Function Instalar(d As Dispositivo, a As List(Of String)) As Integer
        ' Only the t and d letters among the options change the outcome; -g is ignored, so a fresh
        ' install here starts with no runtime permissions granted, whereas real adb install -g
        ' grants every runtime permission the manifest requests.
        Dim opciones = String.Concat(a.Where(Function(x) x.StartsWith("-") AndAlso Not x.StartsWith("--")))
        Dim archivo = a.LastOrDefault(Function(x) Not x.StartsWith("-"))
        If archivo Is Nothing Then Return Fallar("adb: usage: adb install [-lrtsdg] PACKAGE")
        If Not File.Exists(archivo) Then Return Fallar("adb: failed to stat " & archivo & ": No such file or directory")
        Salida.WriteLine("Performing Streamed Install")
        Dim apk = LeerApk(archivo, d.Sdk)
        Dim todos = Lista(d)
        Dim hay = If(apk Is Nothing, Nothing, todos.FirstOrDefault(Function(x) x.Nombre = apk.Nombre))
        Dim temporal = "/data/app/vmdl" & (Environment.TickCount And &HFFFFFF) & ".tmp/base.apk"
        Dim falla = ""
        If apk Is Nothing Then
            falla = "INSTALL_PARSE_FAILED_NOT_APK: Failed to parse " & temporal & ": Failed to load asset path " & temporal
        ElseIf apk.Firmas.Count = 0 Then
            falla = "INSTALL_PARSE_FAILED_NO_CERTIFICATES: Failed collecting certificates for " & temporal
        ElseIf apk.Dividido Then
            falla = "INSTALL_FAILED_MISSING_SPLIT: Missing split for " & apk.Nombre
        ElseIf apk.DePrueba AndAlso Not opciones.Contains("t") Then
            falla = "INSTALL_FAILED_TEST_ONLY: installPackageLI"
        ElseIf apk.MinSdk > d.Sdk Then
            falla = "INSTALL_FAILED_OLDER_SDK: Failed parse during installPackageLI: " & temporal & ": Requires newer sdk version #" &
                    apk.MinSdk & " (current version is #" & d.Sdk & ")"
        ElseIf hay IsNot Nothing AndAlso Not hay.Firmas.OrderBy(Function(x) x).SequenceEqual(apk.Firmas.OrderBy(Function(x) x)) Then
            falla = "INSTALL_FAILED_UPDATE_INCOMPATIBLE: Package " & apk.Nombre & " signatures do not match previously installed version; ignoring!"
        ElseIf hay IsNot Nothing AndAlso apk.Codigo < hay.Codigo AndAlso Not opciones.Contains("d") Then
            falla = "INSTALL_FAILED_VERSION_DOWNGRADE: Downgrade detected: Update version code " & apk.Codigo & " is older than current " & hay.Codigo
        ElseIf New FileInfo(archivo).Length \ 1024 > Consola.LibresKb(d) Then
            falla = "INSTALL_FAILED_INSUFFICIENT_STORAGE: Failed to override installation location"
        End If
        If falla <> "" Then Return Fallar("adb: failed to install " & archivo & ": Failure [" & falla & "]")
        ' Una actualización conserva los permisos concedidos.
        If hay IsNot Nothing Then apk.Concedidos = hay.Concedidos : todos.Remove(hay)
        apk.Fecha = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        todos.Add(apk)
        Guardar(d, todos)
        d.Registrar("I", "PackageManager", 1000, If(hay Is Nothing, "Installed ", "Updated ") & apk.Nombre & " version " & apk.Codigo)
        Salida.WriteLine("Success")
        Return 0
    End Function

    Public Function Desinstalar(d As Dispositivo, nombre As String, Optional o As StringBuilder = Nothing) As Integer
        Dim todos = Lista(d)
        Dim quitado = todos.RemoveAll(Function(x) x.Nombre = nombre) > 0
        If quitado Then Guardar(d, todos) : d.Registrar("I", "PackageManager", 1000, "Removed " & nombre)
        Dim texto = If(quitado, "Success", "Failure [DELETE_FAILED_INTERNAL_ERROR]")
        If o Is Nothing Then Salida.WriteLine(texto) Else o.Append(texto & vbLf)
        Return If(quitado, 0, 1)
    End Function

    ' Paquete, versiones, si es de prueba o dividido, permisos pedidos y firmas del APK; Nothing si no es un APK.
    Private Function LeerApk(ruta As String, sdk As Integer) As Paquete
        Dim t = Programa("aapt", "dump badging """ & ruta & """")
        Dim m = Regex.Match(t, "^package: name='([^']*)' versionCode='(\d*)' versionName='([^']*)'(.*)$", RegexOptions.Multiline)
        If Not m.Success Then Return Nothing
        Return New Paquete With {.Nombre = m.Groups(1).Value, .Codigo = CLng(Val(m.Groups(2).Value)), .Version = m.Groups(3).Value,
            .DePrueba = t.Contains("testOnly='-1'"), .MinSdk = CInt(Val(Regex.Match(t, "sdkVersion:'(\d+)'").Groups(1).Value)),
            .Pide = Regex.Matches(t, "uses-permission: name='([^']+)'").Cast(Of Match).Select(Function(x) x.Groups(1).Value).Distinct().ToList(),
            .Dividido = m.Groups(4).Value.Contains("split='") OrElse Regex.IsMatch(Programa("aapt", "dump xmltree """ & ruta & """ AndroidManifest.xml"),
                        "isSplitRequired\(0x[0-9a-f]+\)=\(type 0x12\)0xffffffff"),
            .Firmas = Firmas(ruta, sdk)}
    End Function

    Private Function Programa(nombre As String, argumentos As String, Optional entrada As Byte() = Nothing) As String
        Dim info As New ProcessStartInfo(nombre, argumentos) With {.UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        Try
            Using proc = Process.Start(info)
                Dim texto = proc.StandardOutput.ReadToEndAsync()
                proc.StandardError.ReadToEndAsync()
                If entrada IsNot Nothing Then proc.StandardInput.BaseStream.Write(entrada, 0, entrada.Length)
                proc.StandardInput.Close()
                proc.WaitForExit()
                Return texto.Result
            End Using
        Catch ex As ComponentModel.Win32Exception
            Throw New Exception("the stand-in reads APKs with '" & nombre & "' (apt-get install -y aapt openssl)")
        End Try
    End Function

    ' Los certificados firmantes como los muestra dumpsys: Signature.hashCode() en hexadecimal. Desde
    ' Android 7 (SDK 24) valen los bloques v2/v3 si el APK los trae; si no, el bloque v1 (META-INF).
    Private Function Firmas(ruta As String, sdk As Integer) As List(Of String)
        Dim r As New List(Of String)
        Dim b = File.ReadAllBytes(ruta)
        If sdk >= 24 Then r = FirmasV2(b, sdk)
        If r.Count > 0 Then Return r
        Try
            Using zip = ZipFile.OpenRead(ruta)
                For Each e In zip.Entries.Where(Function(x) Regex.IsMatch(x.FullName, "^META-INF/[^/]+\.(RSA|DSA|EC)$", RegexOptions.IgnoreCase))
                    Using s = e.Open(), ms As New MemoryStream
                        s.CopyTo(ms)
                        Dim pem = Programa("openssl", "pkcs7 -inform DER -print_certs", ms.ToArray())
                        Dim c = Regex.Match(pem, "-----BEGIN CERTIFICATE-----(.*?)-----END CERTIFICATE-----", RegexOptions.Singleline)
                        If c.Success Then
                            Dim der = Convert.FromBase64String(Regex.Replace(c.Groups(1).Value, "\s", ""))
                            r.Add(Hash(der, 0, der.Length))
                        End If
                    End Using
                Next
            End Using
        Catch ex As InvalidDataException
        End Try
        Return r.Distinct().ToList()
    End Function

    ' El APK Signing Block va justo antes del directorio central; sus pares v3 (0xf05368c0, desde SDK 28)
    ' o v2 (0x7109871a) traen por firmante: datos firmados = resúmenes, certificados (DER), ...
    Private Function FirmasV2(b As Byte(), sdk As Integer) As List(Of String)
        Dim r As New List(Of String)
        Dim fin = -1
        For i = b.Length - 22 To Math.Max(0, b.Length - 65557) Step -1
            If BitConverter.ToInt32(b, i) = &H6054B50 Then fin = i : Exit For
        Next
        If fin < 0 Then Return r
        Dim cd = CLng(BitConverter.ToUInt32(b, fin + 16))
        If cd < 32 OrElse cd > b.Length OrElse Encoding.ASCII.GetString(b, CInt(cd - 16), 16) <> "APK Sig Block 42" Then Return r
        Dim pares As New Dictionary(Of UInteger, Integer)
        Dim pos = CInt(cd - BitConverter.ToInt64(b, CInt(cd - 24)))
        While pos < cd - 24
            pares(BitConverter.ToUInt32(b, pos + 8)) = pos + 12
            pos += CInt(BitConverter.ToInt64(b, pos)) + 8
        End While
        For Each id In If(sdk >= 28, {&HF05368C0UI, &H7109871AUI}, {&H7109871AUI})
            If Not pares.ContainsKey(id) Then Continue For
            Dim p = pares(id) + 4, hasta = pares(id) + 4 + BitConverter.ToInt32(b, pares(id))
            While p < hasta
                Dim datos = p + 8
                Dim certificados = datos + 4 + BitConverter.ToInt32(b, datos)
                r.Add(Hash(b, certificados + 8, BitConverter.ToInt32(b, certificados + 4)))
                p += 4 + BitConverter.ToInt32(b, p)
            End While
            Return r.Distinct().ToList()
        Next
        Return r
    End Function

    ' Arrays.hashCode de Java (31 * h + byte con signo, en 32 bits) como Integer.toHexString.
    Private Function Hash(b As Byte(), desde As Integer, largo As Integer) As String
        Dim h As Long = 1
        For i = desde To desde + largo - 1
            h = (h * 31 + If(b(i) > 127, CInt(b(i)) - 256, CInt(b(i)))) And &HFFFFFFFFL
        Next
        Return h.ToString("x")
    End Function

    ' ---- pm, appops, deviceidle, monkey ----

    Public Function Pm(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim orden = If(a.Count > 1, a(1), "")
        Dim nombre = a.Skip(2).FirstOrDefault(Function(x) Not x.StartsWith("-"))
        Select Case orden
            Case "list"
                ' The word after list is never checked, and flags such as -3 or -f are skipped. So
                ' "pm list permissions" or "pm list packages -f" also print plain package:NAME
                ' lines here, while real pm picks the listing by that word and adds the APK path
                ' with -f.
                Dim filtro = a.Skip(3).FirstOrDefault(Function(x) Not x.StartsWith("-"))
                For Each p In Lista(d).Where(Function(x) filtro Is Nothing OrElse x.Nombre.Contains(filtro))
                    o.Append("package:" & p.Nombre & vbLf)
                Next
                Return 0
            Case "uninstall" : Return Desinstalar(d, nombre, o)
            Case "grant", "revoke"
                Dim todos = Lista(d)
                Dim p = todos.FirstOrDefault(Function(x) x.Nombre = nombre)
                Dim permiso = If(a.Count > 3, a(3), "")
                Dim clase As String = Nothing
                Dim falla = ""
                If p Is Nothing Then
                    falla = "java.lang.IllegalArgumentException: Unknown package: " & nombre
                ElseIf Not Conocidos.TryGetValue(permiso, clase) OrElse Not Existe(d, clase) Then
                    falla = "java.lang.IllegalArgumentException: Unknown permission: " & permiso
                ElseIf Not p.Pide.Contains(permiso) Then
                    falla = "java.lang.SecurityException: Package " & nombre & " has not requested permission " & permiso
                ElseIf clase(0) = "n"c Then
                    falla = "java.lang.SecurityException: Permission " & permiso & " requested by " & nombre & " is not a changeable permission type"
                End If
                If falla <> "" Then er.Append("Exception occurred while executing '" & orden & "':" & vbLf & falla & vbLf) : Return 255
                p.Concedidos.Remove(permiso)
                If orden = "grant" Then p.Concedidos.Add(permiso)
                Guardar(d, todos)
                Return 0
            Case Else
                er.Append("Unknown command: " & orden & vbLf) : Return 255
        End Select
    End Function

    ' appops set PKG OP MODE.
    Public Function AppOps(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim todos = Lista(d)
        Dim p = If(a.Count > 2, todos.FirstOrDefault(Function(x) x.Nombre = a(2)), Nothing)
        If a.Count < 3 OrElse a(1) <> "set" Then er.Append("Error: usage: appops set PACKAGE OP MODE" & vbLf) : Return 255
        If p Is Nothing Then er.Append("Error: No UID for " & a(2) & " in user 0" & vbLf) : Return 255
        Dim op = If(a.Count > 3, a(3), ""), modo = If(a.Count > 4, a(4), "")
        If Not Operaciones.Any(Function(x) x.Split(":"c)(0) = op AndAlso Existe(d, "o:" & x)) Then er.Append("Error: Unknown operation string: " & op & vbLf) : Return 255
        If Not {"allow", "ignore", "deny", "default", "foreground"}.Contains(modo) Then er.Append("Error: Mode " & modo & " is not valid" & vbLf) : Return 255
        p.Concedidos.RemoveAll(Function(x) x.StartsWith("appop:" & op & "="))
        If modo <> "default" Then p.Concedidos.Add("appop:" & op & "=" & modo)
        Guardar(d, todos)
        Return 0
    End Function

    ' dumpsys deviceidle whitelist [+PKG|-PKG]: aplicaciones fuera de la optimización de batería.
    Public Function SinOptimizar(d As Dispositivo, a As List(Of String), o As StringBuilder) As Integer
        ' Without the whitelist word, this returns 0 with empty output, while real dumpsys
        ' deviceidle prints the idle controller's state. The listing below holds only packages
        ' added through this command, without the system exemptions the real whitelist also shows.
        If a.Count < 3 OrElse a(2) <> "whitelist" Then Return 0
        Dim todos = Lista(d)
        If a.Count = 3 Then
            For Each p In todos.Where(Function(x) x.Concedidos.Contains("deviceidle"))
                o.Append("user," & p.Nombre & "," & (10100 + todos.IndexOf(p)) & vbLf)
            Next
        End If
        For Each x In a.Skip(3)
            Dim p = todos.FirstOrDefault(Function(y) y.Nombre = x.Substring(1))
            If p Is Nothing Then o.Append("Unknown package: " & x.Substring(1) & vbLf) : Continue For
            p.Concedidos.Remove("deviceidle")
            If x(0) = "+"c Then p.Concedidos.Add("deviceidle")
            o.Append(If(x(0) = "+"c, "Added: ", "Removed: ") & p.Nombre & vbLf)
        Next
        Guardar(d, todos)
        Return 0
    End Function

    ' monkey -p PKG -c android.intent.category.LAUNCHER 1: abre la aplicación.
    Public Function Abrir(d As Dispositivo, a As List(Of String), o As StringBuilder, er As StringBuilder) As Integer
        Dim i = a.IndexOf("-p")
        Dim nombre = If(i > 0 AndAlso i + 1 < a.Count, a(i + 1), "")
        If Not Lista(d).Any(Function(x) x.Nombre = nombre) Then er.Append("** No activities found to run, monkey aborted." & vbLf) : Return 1
        d.Anotar("acciones.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " abre " & nombre)
        d.Registrar("I", "ActivityTaskManager", 1000, "START u0 {act=android.intent.action.MAIN cat=[android.intent.category.LAUNCHER] flg=0x10200000 pkg=" & nombre & "} from uid 2000")
        ' The event count, the two echoed arguments and the 12ms timing are fixed text whatever
        ' count or options are passed, while real monkey reports the events it actually injected
        ' and measured times.
        o.Append("  bash arg: -p" & vbLf & "  bash arg: " & nombre & vbLf & "Events injected: 1" & vbLf &
                 "## Network stats: elapsed time=12ms (0ms mobile, 0ms wifi, 12ms not connected)" & vbLf)
        Return 0
    End Function

End Module
