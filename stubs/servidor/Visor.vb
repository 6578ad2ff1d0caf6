' La página /visor/ID del servidor de soporte stand-in y el agente del equipo remoto detrás de ella.
' La página contesta los guiones que le pasa el navegador (POST /visor/ID/guion: el envoltorio de
' avisar, Mandar con su ordenar({...}), la captura, el grabador, sdnBoton y sdnSoloVer), publica sus
' mensajes (GET /visor/ID/mensajes: una línea JSON por mensaje; espera hasta 15 s si no hay) y
' muestra la pantalla (GET /visor/ID/pantalla.png). El agente trabaja en la carpeta del equipo:
' almacenamiento/ es /sdcard, paquetes.txt (paquete|versionCode|versionName), registro.txt (su
' logcat), acciones.txt (los botones) y ubicacion=lat,lon,metros,fuente en equipo.txt.
Imports System.Drawing
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

''' <summary>Una página abierta por un navegador: su equipo y lo que pasa en ella.</summary>
Friend Class Pagina
    Public Equipo As Integer
    ' Ya envolvió avisar (sus avisos van al navegador), solo ver, grabando, pantalla apagada
    Public Avisar, SinManejo, Grabando, Apagada As Boolean
    Public Boton As String = ""
    Public Cuadro As Date
    Public ReadOnly Mensajes As New Queue(Of String)
    Public ReadOnly Apk As New IO.MemoryStream()
End Class

Friend Module Visor

    Private ReadOnly _paginas As New Dictionary(Of String, Pagina)
    Private Const Tanda As Integer = 100      ' entradas por respuesta de listar
    Private Const Pedazo As Integer = 49152   ' bytes por respuesta de leer

    Public Sub Atender(contexto As HttpListenerContext)
        Dim pedido = contexto.Request, respuesta = contexto.Response
        Dim ruta = pedido.Url.AbsolutePath, codigo = 200, tipo = "text/html; charset=utf-8", texto = ""
        Dim cuerpo As Byte() = Nothing
        Try
            Using lector As New IO.StreamReader(pedido.InputStream, Encoding.UTF8)
                texto = lector.ReadToEnd()
            End Using
            Dim partes = ruta.Split("/"c)
            SyncLock Datos.Cerrojo
                If ruta = "/ingresar" Then
                    texto = "<!DOCTYPE html><html><body>Inicie sesión en Soporte Móvil.</body></html>"
                ElseIf partes.Length = 3 Then
                    texto = Abrir(CInt(partes(2)), pedido, respuesta, codigo)
                Else
                    Dim p As Pagina = Nothing
                    If pedido.Cookies("sdn_pagina") IsNot Nothing Then _paginas.TryGetValue(pedido.Cookies("sdn_pagina").Value, p)
                    If p Is Nothing OrElse p.Equipo.ToString() <> partes(2) Then
                        codigo = 404 : texto = "Esta página ya no está abierta."
                    ElseIf partes(3) = "guion" Then
                        tipo = "application/json; charset=utf-8" : texto = Guion(p, texto)
                    ElseIf partes(3) = "mensajes" Then
                        tipo = "text/plain; charset=utf-8" : texto = Esperar(p)
                    Else
                        tipo = "image/png" : cuerpo = Dibujar(p)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            codigo = 500 : tipo = "text/plain; charset=utf-8" : texto = "Error del servidor: " & ex.Message
        End Try
        If Not ruta.EndsWith("/mensajes") AndAlso Not ruta.EndsWith(".png") Then
            Console.WriteLine(Date.Now.ToString("HH:mm:ss") & " " & pedido.HttpMethod & " " & ruta & " " & codigo)
        End If
        Try
            If cuerpo Is Nothing Then cuerpo = Encoding.UTF8.GetBytes(texto)
            respuesta.StatusCode = codigo
            respuesta.ContentType = tipo
            respuesta.ContentLength64 = cuerpo.Length
            respuesta.OutputStream.Write(cuerpo, 0, cuerpo.Length)
            respuesta.Close()
        Catch ex As Exception
            Console.WriteLine("No se pudo contestar: " & ex.Message)
        End Try
    End Sub

    ' La página de un equipo de la empresa del técnico; sin una sesión viva, lo manda a ingresar
    Private Function Abrir(id As Integer, pedido As HttpListenerRequest, respuesta As HttpListenerResponse, ByRef codigo As Integer) As String
        Dim ficha = Datos.FichaViva(If(pedido.Cookies("sdn_sesion")?.Value, ""))
        If ficha Is Nothing Then
            codigo = 302
            respuesta.AddHeader("Location", "/ingresar")
            Return ""
        End If
        Dim equipo = Datos.Remotos(Datos.PcPorClave(ficha.ClaveEquipo).Empresa).FirstOrDefault(Function(x) CInt(x("id")) = id)
        If equipo Is Nothing Then
            codigo = 404
            Return "No existe ese equipo."
        End If
        Dim p As New Pagina With {.Equipo = id, .SinManejo = pedido.QueryString("ver") = "1"}
        Dim clave = Guid.NewGuid().ToString("N")
        _paginas(clave) = p
        respuesta.AddHeader("Set-Cookie", "sdn_pagina=" & clave & "; Path=/visor/" & id)
        ' La página se conecta con el agente y empieza el video
        Publicar(p, Estado("Conectando con el equipo…", False))
        Publicar(p, Estado("En línea", True))
        Return "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & WebUtility.HtmlEncode(CStr(equipo("nombre"))) &
            "</title></head><body" & If(p.SinManejo, " class=""sin-manejo""", "") & "><img id=""pantalla"" src=""/visor/" & id & "/pantalla.png""></body></html>"
    End Function

    Private Function Estado(texto As String, video As Boolean) As String
        Return New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"estado", texto}, {"video", video}, {"controla", ""}})
    End Function

    Private Function Cadena(texto As String) As String
        Return New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.Serialize(texto)
    End Function

    ' Un mensaje de la página al navegador (chrome.webview.postMessage)
    Private Sub Publicar(p As Pagina, json As String)
        p.Mensajes.Enqueue(json)
        Threading.Monitor.PulseAll(Datos.Cerrojo)
    End Sub

    ' Lo que la página avisa; llega al navegador si ya envolvió avisar
    Private Sub Avisar(p As Pagina, texto As String)
        If p.Avisar Then Publicar(p, Cadena("A:" & texto))
    End Sub

    ' Los mensajes pendientes; sin ellos espera (soltando el cerrojo) hasta 15 s. Mientras graba, un pedazo por segundo.
    Private Function Esperar(p As Pagina) As String
        Dim limite = Date.Now.AddSeconds(15)
        Do
            If p.Grabando AndAlso Date.Now >= p.Cuadro.AddSeconds(1) Then Grabar(p)
            If p.Mensajes.Count > 0 OrElse Date.Now >= limite Then Exit Do
            Threading.Monitor.Wait(Datos.Cerrojo, 250)
        Loop
        Dim lineas = String.Join(vbLf, p.Mensajes)
        p.Mensajes.Clear()
        Return lineas
    End Function

    ' Un pedazo del video: el cuadro de este momento
    Private Sub Grabar(p As Pagina)
        p.Cuadro = Date.Now
        Publicar(p, Cadena("G:" & Convert.ToBase64String(Dibujar(p))))
    End Sub

    ' ---- Los guiones de VisorRemoto --------------------------------------------

    Private Function Guion(p As Pagina, g As String) As String
        If g.Contains("window.avisar=function") Then
            p.Avisar = True
            Return "null"
        End If
        Dim orden = Regex.Match(g, "ordenar\((\{.*\})\);return 1;", RegexOptions.Singleline)
        If orden.Success Then
            If p.SinManejo Then Return "-1"
            Ordenar(p, Objeto(orden.Groups(1).Value))
            Return "1"
        End If
        If g.Contains("toDataURL('image/png')") Then Return Cadena("data:image/png;base64," & Convert.ToBase64String(Dibujar(p)))
        If g.Contains("new MediaRecorder(") Then
            ' Este navegador graba WebM
            p.Grabando = True
            p.Cuadro = Date.Now
            Return Cadena(".webm")
        End If
        If g.Contains("sdnGrabador.stop()") Then
            If Not p.Grabando Then Return "false"
            Grabar(p)
            p.Grabando = False
            Publicar(p, Cadena("G:FIN"))
            Return "null"
        End If
        Dim boton = Regex.Match(g, "sdnBoton\('(\w+)'\)")
        If boton.Success AndAlso Not p.SinManejo Then
            p.Boton = boton.Groups(1).Value
            If p.Boton = "pantalla" Then p.Apagada = Not p.Apagada
            Anotar(p.Equipo, "acciones.txt", Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " botón " & p.Boton)
        End If
        Dim soloVer = Regex.Match(g, "sdnSoloVer\((true|false)\)")
        If soloVer.Success Then
            p.SinManejo = soloVer.Groups(1).Value = "true"
            Publicar(p, Estado("En línea", True))
        End If
        Return "null"
    End Function

    ' El objeto que VisorRemoto escribe en JavaScript: claves sin comillas, textos entre ' o ", números y true/false
    Private Function Objeto(texto As String) As Dictionary(Of String, String)
        Dim o As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(texto, "(\w+)\s*:\s*('[^']*'|""(?:[^""\\]|\\.)*""|[^,}]*)")
            Dim v = m.Groups(2).Value
            o(m.Groups(1).Value) = If(v.StartsWith("'"), v.Trim("'"c), If(v.StartsWith(""""), New JavaScriptSerializer().Deserialize(Of String)(v), v.Trim()))
        Next
        Return o
    End Function

    ' Lo que hace el agente del equipo; contesta por avisar
    Private Sub Ordenar(p As Pagina, o As Dictionary(Of String, String))
        Dim campo = Function(k As String) If(o.ContainsKey(k), o(k), "")
        Select Case campo("tipo")
            Case "archivo"
                Dim respuesta As String
                Try
                    respuesta = "ok|" & Archivo(p.Equipo, campo)
                Catch ex As Exception
                    respuesta = "error|" & ex.Message
                End Try
                Avisar(p, "sdn:archivo|" & campo("id") & "|" & respuesta)
            Case "apk"
                If campo("fin") = "true" Then
                    Avisar(p, "sdn:resultado|" & Instalar(p, campo("abrir") = "true"))
                Else
                    If campo("parte") = "0" Then p.Apk.SetLength(0)
                    Dim datos = Convert.FromBase64String(campo("datos"))
                    p.Apk.Write(datos, 0, datos.Length)
                End If
            Case "apk_consulta"
                Dim paquete = Paquetes(p.Equipo).FirstOrDefault(Function(x) x(0) = campo("paquete"))
                Avisar(p, "sdn:instalada|" & If(paquete Is Nothing, "-1|", paquete(1) & "|" & paquete(2)))
            Case "ubicacion"
                Dim u = Dato(p.Equipo, "ubicacion").Split(","c)
                Avisar(p, "sdn:ubicacion|" & If(u.Length < 4, "error|El equipo tiene la ubicación apagada.",
                    "ok|" & u(0) & "|" & u(1) & "|" & u(2) & "|" & DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() & "|" & u(3)))
        End Select
    End Sub

    ' ---- Los archivos del equipo ----------------------------------------------

    Private Function Archivo(id As Integer, campo As Func(Of String, String)) As String
        Dim op = campo("op")
        If op = "espacio" Then
            Dim equipo = Datos.Remotos(Dato(id, "empresa")).First(Function(x) CInt(x("id")) = id)
            If equipo("total") Is Nothing Then Throw New IO.IOException("El equipo no informó su espacio.")
            Return equipo("libre").ToString() & vbTab & equipo("total").ToString()
        End If
        If op = "registro" Then Return Trozo(Registro(id, campo("ruta") = "errores"), campo("desde"))
        Dim ruta = Local(id, campo("ruta")), existe = IO.File.Exists(ruta) OrElse IO.Directory.Exists(ruta)
        If Not existe AndAlso op <> "listar" AndAlso op <> "escribir" AndAlso op <> "existe" AndAlso op <> "carpeta" Then
            Throw New IO.IOException("No existe " & campo("ruta") & ".")
        End If
        Select Case op
            Case "listar"
                If Not IO.Directory.Exists(ruta) Then Return "-1"
                Dim todas = New IO.DirectoryInfo(ruta).GetFileSystemInfos().OrderBy(Function(x) x.Name, StringComparer.Ordinal).ToList()
                Return String.Join(vbLf, {todas.Count.ToString()}.Concat(todas.Skip(CInt(campo("desde"))).Take(Tanda).Select(
                    Function(x) If(TypeOf x Is IO.FileInfo, "f" & vbTab & CType(x, IO.FileInfo).Length, "d" & vbTab & "0") & vbTab &
                        New DateTimeOffset(x.LastWriteTimeUtc).ToUnixTimeMilliseconds() & vbTab & x.Name)))
            Case "leer"
                If IO.Directory.Exists(ruta) Then Throw New IO.IOException(campo("ruta") & " es una carpeta.")
                Return Trozo(IO.File.ReadAllBytes(ruta), campo("desde"))
            Case "escribir"
                Using destino As New IO.FileStream(ruta, If(campo("desde") = "0", IO.FileMode.Create, IO.FileMode.Open))
                    Dim datos = Convert.FromBase64String(campo("datos"))
                    destino.Position = CLng(campo("desde"))
                    destino.Write(datos, 0, datos.Length)
                End Using
            Case "existe"
                Return If(existe, "SI", "NO")
            Case "mover", "copiar"
                Dim destino = Local(id, campo("destino"))
                If IO.File.Exists(destino) OrElse IO.Directory.Exists(destino) Then Throw New IO.IOException("Ya existe " & campo("destino") & ".")
                If op = "mover" Then
                    If IO.Directory.Exists(ruta) Then IO.Directory.Move(ruta, destino) Else IO.File.Move(ruta, destino)
                ElseIf IO.Directory.Exists(ruta) Then
                    FileIO.FileSystem.CopyDirectory(ruta, destino)
                Else
                    IO.File.Copy(ruta, destino)
                End If
            Case "borrar"
                If IO.Directory.Exists(ruta) Then Throw New IO.IOException(campo("ruta") & " es una carpeta.")
                IO.File.Delete(ruta)
            Case "borrar_carpeta"
                If IO.Directory.EnumerateFileSystemEntries(ruta).Any() Then Throw New IO.IOException("La carpeta no está vacía.")
                IO.Directory.Delete(ruta)
            Case "carpeta"
                If existe Then Throw New IO.IOException("Ya existe " & campo("ruta") & ".")
                IO.Directory.CreateDirectory(ruta)
            Case Else
                Throw New IO.IOException("El agente no conoce la operación " & op & ".")
        End Select
        Return ""
    End Function

    ' La ruta del equipo en su carpeta almacenamiento/, que es /sdcard (o /storage/emulated/0)
    Private Function Local(id As Integer, ruta As String) As String
        Dim raiz = IO.Path.GetFullPath(IO.Path.Combine(Datos.CarpetaRemoto(id), "almacenamiento"))
        Dim m = Regex.Match(ruta, "^/(sdcard|storage/emulated/0)(/.*)?$")
        Dim completa = If(m.Success, IO.Path.GetFullPath(IO.Path.Combine(raiz, m.Groups(2).Value.TrimStart("/"c))), "")
        If Not completa.StartsWith(raiz) Then Throw New IO.IOException("El agente solo llega al almacenamiento del equipo (/sdcard).")
        Return completa
    End Function

    ' Una tanda de un archivo desde el byte pedido: "total<TAB>base64"
    Private Function Trozo(bytes As Byte(), desde As String) As String
        Dim inicio = Math.Min(CInt(desde), bytes.Length)
        Return bytes.Length & vbTab & Convert.ToBase64String(bytes, inicio, Math.Min(Pedazo, bytes.Length - inicio))
    End Function

    ' El logcat del equipo, o solo sus líneas de error (E y F)
    Private Function Registro(id As Integer, soloErrores As Boolean) As Byte()
        Dim archivo = IO.Path.Combine(Datos.CarpetaRemoto(id), "registro.txt")
        Dim lineas = If(IO.File.Exists(archivo), IO.File.ReadAllLines(archivo, Encoding.UTF8), {})
        Return Encoding.UTF8.GetBytes(String.Concat(lineas.Where(Function(l) Not soloErrores OrElse Regex.IsMatch(l, "^\S+ \S+\s+\d+\s+\d+ [EF] ")).
            Select(Function(l) l & vbLf)))
    End Function

    ' ---- Aplicaciones, datos y pantalla del equipo ------------------------------

    ' Instala el APK recibido (lo lee aapt) si no hay una versión más nueva
    Private Function Instalar(p As Pagina, abrir As Boolean) As String
        Dim archivo = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(archivo, p.Apk.ToArray())
            Dim info As New ProcessStartInfo("aapt", "dump badging """ & archivo & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Dim salida As String
            Using proc = Process.Start(info)
                proc.StandardError.ReadToEndAsync()
                salida = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
            End Using
            Dim m = Regex.Match(salida, "package: name='([^']*)' versionCode='(\d*)' versionName='([^']*)'")
            If Not m.Success Then Return "error|El archivo no es una aplicación de Android."
            Dim lista = Paquetes(p.Equipo)
            Dim actual = lista.FirstOrDefault(Function(x) x(0) = m.Groups(1).Value)
            If actual IsNot Nothing AndAlso CLng(actual(1)) > CLng(m.Groups(2).Value) Then Return "error|El equipo tiene una versión más nueva."
            lista.Remove(actual)
            lista.Add({m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value})
            IO.File.WriteAllLines(IO.Path.Combine(Datos.CarpetaRemoto(p.Equipo), "paquetes.txt"), lista.Select(Function(x) String.Join("|", x)))
            Anotar(p.Equipo, "registro.txt", Date.Now.ToString("MM-dd HH:mm:ss.fff") & "  1000  1000 I PackageManager: Installed " & m.Groups(1).Value)
            If abrir Then Anotar(p.Equipo, "acciones.txt", Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " abre " & m.Groups(1).Value)
            Return "ok|" & m.Groups(1).Value & " " & m.Groups(3).Value
        Catch ex As ComponentModel.Win32Exception
            Return "error|El agente no pudo leer la aplicación (falta aapt)."
        Finally
            IO.File.Delete(archivo)
            p.Apk.SetLength(0)
        End Try
    End Function

    Private Function Paquetes(id As Integer) As List(Of String())
        Dim archivo = IO.Path.Combine(Datos.CarpetaRemoto(id), "paquetes.txt")
        If Not IO.File.Exists(archivo) Then Return New List(Of String())
        Return IO.File.ReadAllLines(archivo).Where(Function(l) l.Contains("|")).Select(Function(l) l.Split("|"c)).ToList()
    End Function

    Private Function Dato(id As Integer, clave As String) As String
        Dim valores = Datos.Propiedades(IO.Path.Combine(Datos.CarpetaRemoto(id), "equipo.txt"))
        Return If(valores.ContainsKey(clave), valores(clave), "")
    End Function

    Private Sub Anotar(id As Integer, archivo As String, linea As String)
        IO.File.AppendAllText(IO.Path.Combine(Datos.CarpetaRemoto(id), archivo), linea & vbLf, Encoding.UTF8)
    End Sub

    ' La pantalla del equipo en este momento: hora, batería, su nombre y el último botón; negra si está apagada
    Private Function Dibujar(p As Pagina) As Byte()
        Using imagen As New Bitmap(360, 740), g = Graphics.FromImage(imagen), grande As New Font(FontFamily.GenericSansSerif, 22),
              chica As New Font(FontFamily.GenericSansSerif, 12), salida As New IO.MemoryStream()
            g.Clear(If(p.Apagada, Color.Black, Color.FromArgb(24, 70, 110)))
            If Not p.Apagada Then
                g.DrawString(Date.Now.ToString("HH:mm:ss") & If(Dato(p.Equipo, "bateria") = "", "", "    " & Dato(p.Equipo, "bateria") & " %"), chica, Brushes.White, 14, 10)
                g.DrawString(Dato(p.Equipo, "nombre"), grande, Brushes.White, 20, 300)
                g.DrawString(Dato(p.Equipo, "modelo"), chica, Brushes.LightGray, 22, 345)
                If p.Boton <> "" Then g.DrawString("Último botón: " & p.Boton, chica, Brushes.White, 22, 380)
            End If
            imagen.Save(salida, Imaging.ImageFormat.Png)
            Return salida.ToArray()
        End Using
    End Function

End Module
