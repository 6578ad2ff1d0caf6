Imports System.Text.RegularExpressions

Friend Module ServicioEquipos
    ' Equipos conectados, según adb.
    Public Function Buscar() As List(Of Equipo)
        ServicioAdb.Iniciar()
        Dim lista As New List(Of Equipo)

        ' Each line is the serial, the state, then key:value tokens. Trim also removes a trailing
        ' carriage return.
        For Each linea As String In ServicioAdb.Ejecutar("devices -l").Split(ControlChars.Lf)
            Dim c = linea.Trim().Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            ' This skips the "List of devices attached" header, lines starting with * and blank
            ' lines.
            If c.Length < 2 OrElse c(0) = "List" OrElse c(0).StartsWith("*") Then Continue For

            ' The model starts as the serial, so there is something to show when no model: token
            ' comes.
            Dim e As New Equipo With {.Serie = c(0), .Estado = c(1), .Modelo = c(0)}

            ' adb anuncia el modelo con "_" en vez de espacios ("Pixel_7_Pro") para que cada
            ' dato sea un token; aquí se vuelven espacios otra vez. Solo el modelo: cambiar
            ' el número de serie haría que adb ya no encontrara el equipo.
            For Each dato In c
                If dato.StartsWith("model:") Then
                    e.Modelo = dato.Substring(6).Replace("_"c, " "c)
                End If
            Next

            ' Details are read only when Listo is true; other devices keep only their serial and
            ' state.
            If e.Listo Then LeerDatos(e)

            lista.Add(e)
        Next

        ' Merging runs after all details are read, because it depends on SerieFisica.
        UnirCableYWifi(lista)
        Return lista
    End Function

    ' Android por cable y por wi-fi son dos seriales del mismo aparato. Si los manejamos por
    ' separado, las cuentas dan doble y las instalaciones se hacen dos veces. Los dos dan la
    ' misma serie física (ro.serialno), y con eso se unen. Si no hay serie física, no se mezcla
    ' nada.
    Private Sub UnirCableYWifi(lista As List(Of Equipo))
        ' ToList takes a copy, so removing entries from lista inside the loop is allowed.
        For Each wifi In lista.Where(Function(x) x.EsWifi AndAlso x.SerieFisica <> "").ToList()
            Dim cable = lista.FirstOrDefault(Function(x) Not x.EsWifi AndAlso x.SerieFisica = wifi.SerieFisica)
            If cable IsNot Nothing Then
                ' The cable entry stays and remembers the wifi serial, and the wifi entry leaves
                ' the list.
                cable.TambienWifi = wifi.Serie
                lista.Remove(wifi)
            End If
        Next
    End Sub

    ' Serie, versión y marca del equipo. El modelo ya viene con la conexión.
    Private Sub LeerDatos(e As Equipo)
        ' Each property is a separate adb call, trimmed of its trailing newline.
        e.SerieFisica = ServicioAdb.Ejecutar(Shell(e, "getprop ro.serialno")).Trim()
        e.Android = ServicioAdb.Ejecutar(Shell(e, "getprop ro.build.version.release")).Trim()
        e.Compilacion = ServicioAdb.Ejecutar(Shell(e, "getprop ro.build.display.id")).Trim()
        LeerMarca(e)
        LeerBateria(e)
        LeerEspacio(e)
        LeerRed(e)
    End Sub

    ' La marca del fabricante. Si viene vacía o "unknown", se prueba con la marca
    ' comercial (ro.product.brand). Se queda con la primera palabra.
    Private Sub LeerMarca(e As Equipo)
        Dim marca = ServicioAdb.Ejecutar(Shell(e, "getprop ro.product.manufacturer")).Trim()
        If marca = "" OrElse marca.ToLowerInvariant() = "unknown" Then _
            marca = ServicioAdb.Ejecutar(Shell(e, "getprop ro.product.brand")).Trim()
        If marca <> "" AndAlso marca.ToLowerInvariant() <> "unknown" Then
            ' Only the first word is kept, so a two-word maker name becomes its first word.
            e.Marca = marca.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)(0)
        End If
    End Sub

    Private Sub LeerBateria(e As Equipo)
        Dim salida = ServicioAdb.Ejecutar(Shell(e, "dumpsys battery"))
        ' The output has a line such as "level: 87".
        Dim nivel = Regex.Match(salida, "level: (\d+)")
        ' El número va por separado; el indicador lo pinta de colores desde ahí.
        If nivel.Success Then e.NivelBateria = Integer.Parse(nivel.Groups(1).Value)
        ' On a match Bateria becomes "87 %". Otherwise it is "-" and NivelBateria keeps its
        ' earlier value.
        e.Bateria = If(nivel.Success, nivel.Groups(1).Value & " %", "-")
        ' status: 2 cargando · 5 lleno = enchufado.
        e.Cargando = Regex.IsMatch(salida, "status: [25]\b")
    End Sub

    ' Espacio del almacén del celular (/data), donde se instalan las aplicaciones.
    ' En un equipo remoto lo dice el agente.
    Public Sub LeerEspacio(e As Equipo)
        If e.EsRemoto Then ServicioArchivosRemoto.LeerEspacio(e) : Exit Sub
        ' This matches a df row of total, used and available blocks followed by the use
        ' percentage, and takes groups 1 and 3.
        Dim df = Regex.Match(ServicioAdb.Ejecutar(Shell(e, "df /data")), "\s(\d+)\s+(\d+)\s+(\d+)\s+\d+%")
        If df.Success Then
            ' Values are read as 1 KB blocks: 55000000 available becomes 56320000000 bytes. With
            ' no match, the earlier values remain.
            e.BytesTotales = Long.Parse(df.Groups(1).Value) * 1024L
            e.BytesLibres = Long.Parse(df.Groups(3).Value) * 1024L
        End If
    End Sub

    ' La red wi-fi del equipo: su IP y el nombre de la red. El nombre se busca primero
    ' en "cmd wifi status" y, si no aparece, en "dumpsys wifi".
    Private Sub LeerRed(e As Equipo)
        ' Only wlan0 is read. With no IPv4 there, neither Ip nor Red changes.
        Dim ip = Regex.Match(ServicioAdb.Ejecutar(Shell(e, "ip -f inet addr show wlan0")), "inet (\d+\.\d+\.\d+\.\d+)")
        If ip.Success Then
            e.Ip = ip.Groups(1).Value
            Dim ssid = Regex.Match(ServicioAdb.Ejecutar(Shell(e, "cmd wifi status")), "connected to ""([^""]+)""")
            If Not ssid.Success Then _
                ssid = Regex.Match(ServicioAdb.Ejecutar(Shell(e, "dumpsys wifi | grep mWifiInfo")), "[ ,]SSID: ""?([^"",]+)""?,")
            ' Names containing "unknown" are not stored, so Red keeps its earlier value.
            If ssid.Success AndAlso Not ssid.Groups(1).Value.Contains("unknown") _
                Then e.Red = ssid.Groups(1).Value
        End If
    End Sub


    ' El catálogo de aplicaciones: líneas "Nombre|paquete" en el archivo de datos, o en
    ' el que viene con el programa si aún no se editó.
    Public Function Catalogo() As List(Of Aplicacion)
        Dim archivo = ArchivoCatalogo
        ' This falls back to the file next to the executable. Once GuardarCatalogo writes the data
        ' file, that file is used instead.
        If Not IO.File.Exists(archivo) Then archivo = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "aplicaciones.txt")

        Dim lista As New List(Of Aplicacion)

        ' With neither file present, the catalogue is empty.
        If Not IO.File.Exists(archivo) Then Return lista

        For Each linea In IO.File.ReadAllLines(archivo)
            Dim partes = linea.Split("|"c)
            ' Comment lines and lines that don't split into exactly two parts, such as a name
            ' containing |, are skipped.
            If linea.StartsWith("#") OrElse partes.Length <> 2 Then Continue For

            Dim paquete = partes(1).Trim()
            ' An entry like "Notas|com.ejemplo.notas" is kept; one whose package fails the check
            ' is dropped without notice.
            If PaqueteValido(paquete) Then lista.Add(New Aplicacion With {
                .Nombre = partes(0).Trim(), .Paquete = paquete})
        Next

        Return lista
    End Function


    ' Guarda el catálogo editado en el archivo de datos.
    Public Sub GuardarCatalogo(aplicaciones As IEnumerable(Of Aplicacion))
        ' The whole data file is overwritten, one Nombre|Paquete line per app, in the order given.
        IO.File.WriteAllLines(ArchivoCatalogo, aplicaciones.Select(Function(a) a.Nombre & "|" & a.Paquete).ToArray)
    End Sub

    ' ¿Paquete válido? Tokens de letras, números o _ separados por puntos.
    Public Function PaqueteValido(paquete As String) As Boolean
        ' At least two dot-separated tokens are needed: "notas" is rejected and "com.ejemplo" is
        ' accepted.
        Return Regex.IsMatch(paquete, "^[A-Za-z0-9_]+(\.[A-Za-z0-9_]+)+$")
    End Function

    Private ReadOnly Property ArchivoCatalogo As String
        Get
            Return IO.Path.Combine(Ajustes.CarpetaDatos, "aplicaciones.txt")
        End Get
    End Property

    ' Del catálogo, las que están instaladas en el equipo, con su versión.
    ' En un equipo remoto no se consultan.
    Public Function Aplicaciones(e As Equipo) As List(Of Aplicacion)
        Dim lista As New List(Of Aplicacion)
        ' Remote devices get an empty list without any query.
        If e.EsRemoto Then Return lista
        ' There is one dumpsys call per catalogue entry. Catalogo builds new objects on each call,
        ' so setting Version here touches nothing shared.
        For Each candidata In Catalogo()
            Dim m = Regex.Match(ServicioAdb.Ejecutar(Shell(e, "dumpsys package " & candidata.Paquete)), "versionName=(\S+)")
            ' A versionName in the output means the app is installed. The result keeps catalogue
            ' order.
            If m.Success Then
                candidata.Version = m.Groups(1).Value
                lista.Add(candidata)
            End If
        Next
        Return lista
    End Function

    ' Argumentos de adb para un comando de shell en el equipo.
    Public Function Shell(e As Equipo, comando As String) As String
        ' The serial goes unquoted after -s, and the command is passed to shell as it stands.
        Return "-s " & e.Serie & " shell " & comando
    End Function

End Module
