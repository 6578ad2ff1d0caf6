Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Moves Android devices from USB to Wi‑Fi debugging through adb and keeps a list of known Wi‑Fi
''' devices in wifi.txt. Activar switches a USB device to TCP mode and retries Conectar, which
''' probes the port with a plain socket before running adb connect. Each success is saved through
''' Recordar. Recordados, Recordar, Olvidar and Guardar always read or rewrite the whole file, most
''' recent device first.
''' </summary>
Module ServicioWifi

    Private Const Puerto As String = "5555"
    Private Const FormatoFecha As String = "yyyy-MM-dd HH:mm"

    '''Pasa el USB de un equipo a Wifi.
    Public Function Activar(e As Equipo) As Boolean
        ServicioAdb.Ejecutar("-s " & e.Serie & " tcpip " & Puerto)

        '--- Igual que el celular, el equipo reinicia y tarda en volver a responder ---
        For Intento As Integer = 1 To 5
            Threading.Thread.Sleep(1500)
            If Conectar(e.Ip & ":" & Puerto) Then
                Recordar(e.Modelo, e.Ip & ":" & Puerto)
                Return True
            End If
        Next

        ServicioAdb.Ejecutar("-s " & e.Serie & " usb")
        Return False
    End Function

    '''Trata de hablar con el equipo en esa direccion.
    Public Function Conectar(direccion As String) As Boolean
        '--- Antes de intentar, se confirma con el servicio del equipo que el puerto
        '    realmente contesta. Si no, adb se queda colgado esperando la respuesta ---
        If Not Responde(direccion) Then Return False

        Dim salida = ServicioAdb.Ejecutar("connect " & direccion)
        ' Multiline lets the pattern match at the start of any output line, so "connected to" and
        ' "already connected to" count, while other output such as a failure message gives False.
        Return Regex.IsMatch(salida, "^(already )?connected to", RegexOptions.Multiline)
    End Function

    Private Function Responde(direccion As String) As Boolean
        Dim p = direccion.Split(":"c)
        Try
            Using cliente As New TcpClient()
                ' Wait returns False if the socket hasn't connected within 2 s; an address with no
                ' port makes p(1) throw, which also ends in False.
                Return cliente.ConnectAsync(p(0), Integer.Parse(p(1))).Wait(2000) AndAlso cliente.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Desconectar(direccion As String)
        ServicioAdb.Ejecutar("disconnect " & direccion)
    End Sub

    '''Revisa si el texto es una direccion valida. Devuelve la direccion con el puerto.
    Public Function Direccion(texto As String) As String
        Dim valor = texto.Trim()
        If Not Regex.IsMatch(valor, "^(\d{1,3}\.){3}\d{1,3}(:\d{1,5})?$") Then Return ""
        Return If(valor.Contains(":"), valor, valor & ":" & Puerto)
    End Function

    '''Quita el puerto 5555 para mostrar la direccion mas corta.
    Public Function DireccionVisible(direccion As String) As String
        If Not direccion.EndsWith(":" & Puerto) Then Return direccion
        Return direccion.Substring(0, direccion.Length - Puerto.Length - 1)
    End Function

    Public Function LeerModelo(direccion As String) As String
        Try
            Return ServicioAdb.Ejecutar("-s " & direccion & " shell getprop ro.product.model").Trim().Replace("_"c, " "c)
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            Return ""
        End Try
    End Function

    Public Function Recordados() As List(Of EquipoWifi)
        Dim lista As New List(Of EquipoWifi)
        If Not File.Exists(Archivo) Then Return lista

        For Each linea In File.ReadAllLines(Archivo)
            Dim partes = linea.Split("|"c)
            ' Lines are address|model|date; a line without a model part or with an empty address
            ' is skipped, and a missing or unparsable date leaves Ultima empty.
            If partes.Length < 2 OrElse partes(0).Trim() = "" Then Continue For

            Dim equipo As New EquipoWifi With {.Direccion = partes(0).Trim(), .Modelo = partes(1).Trim()}
            Dim ultima As DateTime
            If partes.Length >= 3 AndAlso DateTime.TryParseExact(partes(2).Trim(), FormatoFecha,
                    Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ultima) Then
                equipo.Ultima = ultima
            End If

            ' A repeated address keeps only its first line, which is the newest because Recordar
            ' always writes the latest device on top.
            If Not lista.Any(Function(x) x.Direccion = equipo.Direccion) Then lista.Add(equipo)
        Next
        Return lista
    End Function

    Public Sub Recordar(modelo As String, direccion As String)
        Dim lista = Recordados().Where(Function(x) x.Direccion <> direccion).ToList()
        lista.Insert(0, New EquipoWifi With {
                             .Direccion = direccion,
                             .Modelo = modelo.Replace("|", " "),
                             .Ultima = DateTime.Now
                         })
        Guardar(lista)
    End Sub

    Public Sub Olvidar(direccion As String)
        Guardar(Recordados().Where(Function(x) x.Direccion <> direccion).ToList())
    End Sub

    Private Sub Guardar(lista As List(Of EquipoWifi))
        File.WriteAllLines(Archivo, lista.Select(Function(x) x.Direccion & "|" & x.Modelo &
                                  If(x.Ultima.HasValue, "|" & x.Ultima.Value.ToString(FormatoFecha, Globalization.CultureInfo.InvariantCulture), "")).ToArray())
    End Sub

    Private ReadOnly Property Archivo As String
        Get
            Return Path.Combine(Ajustes.CarpetaDatos, "wifi.txt")
        End Get
    End Property
End Module
