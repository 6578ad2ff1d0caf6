Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Class VisorRemoto
    Implements IDisposable

    Public Event Cambio(texto As String, hayVideo As Boolean, controla As String)
    Public Event Fallo(texto As String)
    Public Event GrabacionTerminada()
    Public Event Aviso(texto As String)
    Public Event Instalacion(correcto As Boolean, detalle As String)

    Private ReadOnly Shared _abiertos As New Concurrent.ConcurrentDictionary(Of Integer, VisorRemoto)

    'el visor vigente de un equipo (o nada, si no hay uno abierto)
    Public Shared Function De(equipoId As Integer) As VisorRemoto
        Dim v As VisorRemoto = Nothing
        _abiertos.TryGetValue(equipoId, v)
        Return v
    End Function

    Private ReadOnly _web As New WebView2
    ''' <summary>
    ''' Replaced on every InstaladaAsync call; Mensaje completes whichever instance is current when
    ''' the "sdn:instalada|" reply arrives.
    ''' </summary>
    Private _consulta As TaskCompletionSource(Of String)   'la respuesta a la consulta de apk, si alguien la pide
    Private _ubicacion As TaskCompletionSource(Of String)  'la ubicación del equipo, si alguien la pide
    ''' <summary>
    ''' Only PedirArchivoAsync increments this, and it runs on the window's thread through Invoke,
    ''' so each request gets its own number.
    ''' </summary>
    Private _numeroPedido As Integer  'lleva la cuenta de los pedidos de archivo, hacia el equipo y de vuelta
    Private _equipoId As Integer
    ''' <summary>
    ''' Nothing means no recording is in progress, so EscribirPedazo drops any incoming chunk.
    ''' </summary>
    Private _grabacion As IO.FileStream  'el video de la pantalla, pedazo a pedazo, directo al archivo
    ''' <summary>
    ''' A new one is created per recording by EmpezarGrabacionAsync and completed by
    ''' CerrarGrabacion.
    ''' </summary>
    Private _finGrabacion As TaskCompletionSource(Of Boolean)  'el FIN llego y se termino de escribir

    'el puente del navegador: lo que la pagina avisa vuelve como "A:"
    Private Sub Mensaje(origen As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' WebMessageAsJson returns JSON, so a string message starts with a quote and the prefix
        ' test includes it; the state object starts with "{" and reaches the last branch.
        Dim mensajeJson = e.WebMessageAsJson
        If mensajeJson.StartsWith("""A:", StringComparison.Ordinal) Then
            ' The raw string is read, and Substring(2) drops the "A:" marker added by the wrapper
            ' that Cargada installs.
            Dim aviso = e.TryGetWebMessageAsString.Substring(2)
            'el equipo contestó un pedido de archivo
            If aviso.StartsWith("sdn:archivo|", StringComparison.Ordinal) Then
                ' The limit of 4 keeps any "|" in the last field: "sdn:archivo|7|ok|a|b" gives
                ' "sdn:archivo", "7", "ok", "a|b".
                Dim partes = aviso.Split({"|"c}, 4)
                Dim esperando As TaskCompletionSource(Of String) = Nothing
                ' TryRemove means a second reply with the same number finds nothing and is
                ' ignored.
                If _pedidos.TryRemove(Integer.Parse(partes(1)), esperando) Then
                    If partes(2) = "ok" Then
                        esperando.TrySetResult(partes(3))
                    Else
                        esperando.TrySetException(New IO.IOException(partes(3)))
                    End If
                End If
                Return
            End If
            'la respuesta a la consulta de una app instalada: desbloquea a quien espera
            If aviso.StartsWith("sdn:instalada|", StringComparison.Ordinal) Then
                ' With no query started, _consulta is Nothing and the reply is dropped;
                ' TrySetResult ignores a reply to an already completed query.
                _consulta?.TrySetResult(aviso)
                Return
            End If
            If aviso.StartsWith("sdn:ubicacion|", StringComparison.Ordinal) Then
                _ubicacion?.TrySetResult(aviso)
                Return
            End If
            'el equipo terminó la instalación: avisa si salió bien y el detalle
            If aviso.StartsWith("sdn:resultado|", StringComparison.Ordinal) Then
                ' Split has no limit, so the message needs at least three fields for r(2) to
                ' exist.
                Dim r = aviso.Split("|"c)
                RaiseEvent Instalacion(r(1) = "ok", r(2))
                Return
            End If
            'cualquier otro aviso de la pagina se pasa tal cual
            RaiseEvent Aviso(aviso)
            Return
        End If
        ' The chunk arrives as JSON text such as "G:QUJD" in quotes (length 8); Substring(3, 4)
        ' strips the quote and "G:" at the front and the quote at the end, leaving QUJD.
        If mensajeJson.StartsWith("""G:", StringComparison.Ordinal) Then
            'un pedazo de la grabación de pantalla: se escribe tal cual al archivo
            EscribirPedazo(mensajeJson.Substring(3, mensajeJson.Length - 4))
        Else
            'el estado, si hay video y quién tiene el control
            RaiseEvent Cambio(Json.Texto(mensajeJson, "estado"), Json.Booleano(mensajeJson, "video"), Json.Texto(mensajeJson, "controla"))
        End If
    End Sub

    Private Sub Cargada(origen As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' The navigation can finish after Dispose has already run.
        If _web.IsDisposed Then Return
        If Not e.IsSuccess Then
            RaiseEvent Fallo("No se pudo abrir el equipo. Revise internet e intente otra vez.")
        ElseIf Not _web.CoreWebView2.Source.Contains("/visor/") Then
            RaiseEvent Fallo("La sesión venció. Vuelva a iniciar sesión en Configurar.")
        Else
            'los avisos de la pagina se envuelven y se mandan también por el puente
            Ordenar("(function(){var antes=window.avisar;window.avisar=function(t){antes(t);chrome.webview.postMessage('A:'+t);};})()")
        End If
    End Sub

    'prende un botón del equipo desde el panel (ej. "menu")
    Public Sub Boton(cual As String)
        ' The guard makes this do nothing when the page has no sdnBoton; the call is
        ' fire-and-forget through Ordenar.
        Ordenar("window.sdnBoton && sdnBoton('" & cual & "')")
        Enfocar()  'volver a la ventana del equipo: sus teclas pican bien
    End Sub

    'Solo Ver: congela o destraba el control de la pantalla del equipo, sin cortarle la imagen
    Public Sub SoloVer(valor As Boolean)
        Ordenar("window.sdnSoloVer && sdnSoloVer(" & If(valor, "true", "false") & ")")
    End Sub

    'recibe un pedazo de la grabación y lo escribe al archivo
    Private Sub EscribirPedazo(texto As String)
        ' Chunks that arrive with no open file are dropped, including a late FIN, so
        ' GrabacionTerminada is only raised while a file is open.
        If _grabacion Is Nothing Then Return
        If texto = "FIN" Then
            CerrarGrabacion()
            RaiseEvent GrabacionTerminada()
            Return
        End If
        Try
            ' A chunk that cannot be decoded or written is logged and skipped, and recording
            ' continues.
            Dim datos = Convert.FromBase64String(texto)
            _grabacion.Write(datos, 0, datos.Length)
        Catch ex As Exception
            Registro.Escribir(ex.ToString)
        End Try
    End Sub

    Private Sub CerrarGrabacion()
        ' Can run more than once: the second call finds Nothing and only retries TrySetResult,
        ' which has no effect.
        _grabacion?.Dispose()
        _grabacion = Nothing
        _finGrabacion?.TrySetResult(True)   'despierta al detener, si espera
    End Sub

    'se llama desde otro hilo: pide el archivo en el hilo de la ventana y espera la respuesta
    Public Function PedirArchivo(campos As String) As String
        ' It must be called off the window's thread, because GetResult blocks the caller while the
        ' reply has to come in through Mensaje on the window's thread.
        If _web.IsDisposed OrElse Not _web.InvokeRequired Then
            Throw New IO.IOException("Se cerró la pantalla del equipo.")
        End If
        ' Invoke runs PedirArchivoAsync on the window's thread and hands back its Task as Object.
        ' GetResult then blocks until the file text, a 30-second timeout, a device error or
        ' Dispose's IOException, rethrowing exceptions unwrapped.
        Return DirectCast(_web.Invoke(New Func(Of Task(Of String))(Function() PedirArchivoAsync(campos))), Task(Of String)).GetAwaiter.GetResult
    End Function

    Public Sub Enfocar()
        If _web.IsDisposed Then Return
        _web.Focus()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CerrarGrabacion()   'por si el visor se cerró con una grabación a la mitad
        ' Only removes the registry entry if no newer viewer for the same device has replaced this
        ' one.
        If Me Is De(_equipoId) Then
            _abiertos.TryRemove(_equipoId, Nothing)
        End If
        'si alguien esperaba un archivo, que ya no espere: el equipo se cerró.
        For Each esperando In _pedidos.Values
            esperando.TrySetException(New IO.IOException("Se cerró la pantalla del equipo."))
        Next
        ' After this, IsDisposed is true, and every other method checks it before touching the
        ' browser.
        _web.Dispose()
    End Sub

    'en el panel indicado: la pantalla del equipo en el navegador
    Public Async Function AbrirAsync(panel As Control, equipoId As Integer, soloVer As Boolean) As Task
        ' An empty session token throws before any state or control is touched.
        Dim sesion = ServicioRemoto.FichaActual
        If sesion = "" Then Throw New InvalidOperationException("Inicie sesión en el modo remoto (Configurar) y vuelva a intentar.")
        _equipoId = equipoId
        ' Registered before the browser is ready, so De already returns this viewer while it
        ' loads; a later viewer for the same device overwrites it.
        _abiertos(equipoId) = Me
        _web.Dock = DockStyle.Fill
        _web.DefaultBackgroundColor = Color.FromArgb(17, 17, 17)
        panel.Controls.Add(_web)
        _web.SendToBack()
        'sin el motor WebView2 en esta PC no hay pantalla
        Dim entorno As CoreWebView2Environment
        Try
            ' Browser data such as cookies and cache lives in a "navegador" folder under
            ' Ajustes.CarpetaDatos.
            entorno = Await CoreWebView2Environment.CreateAsync(Nothing, IO.Path.Combine(Ajustes.CarpetaDatos, "navegador"))
        Catch ex As WebView2RuntimeNotFoundException
            Throw New InvalidOperationException("Falta el componente ""Microsoft Edge WebView2 Runtime"" en esta PC.", ex)
        End Try
        'si el visor se cerró mientras se armaba el navegador, ya no se sigue
        If _web.IsDisposed Then Return
        Await _web.EnsureCoreWebView2Async(entorno)
        If _web.IsDisposed Then Return
        With _web.CoreWebView2
            ' Menus, dev tools, status bar, zoom and browser shortcuts are turned off so keys and
            ' clicks go to the device page.
            .Settings.AreDefaultContextMenusEnabled = False
            .Settings.AreDevToolsEnabled = False
            .Settings.IsStatusBarEnabled = False
            .Settings.IsZoomControlEnabled = False
            .Settings.AreBrowserAcceleratorKeysEnabled = False
            'la cookie de sesión viaja con la navegación
            Dim base As New Uri(ServicioRemoto.Base)
            ' The cookie is set for the host of ServicioRemoto.Base on path "/", so it is sent
            ' with the visor navigation.
            Dim galleta = .CookieManager.CreateCookie("sdn_sesion", sesion, base.Host, "/")
            galleta.IsHttpOnly = True
            ' Secure only under https, so an http base still receives the cookie.
            galleta.IsSecure = base.Scheme = Uri.UriSchemeHttps
            .CookieManager.AddOrUpdateCookie(galleta)
            ' Handlers are attached before Navigate so the first NavigationCompleted and messages
            ' are caught.
            AddHandler .WebMessageReceived, AddressOf Mensaje
            AddHandler .NavigationCompleted, AddressOf Cargada
            ' For example, device 42 with soloVer gives Base & "/visor/42?solo=video&ver=1".
            .Navigate(ServicioRemoto.Base & "/visor/" & equipoId & "?solo=video" & If(soloVer, "&ver=1", ""))
        End With
    End Function

    'la imagen actual del equipo, tal como llega en el video, guardada como PNG.
    'Lanza error si todavia no ha llegado el primer cuadro.
    Public Async Function CapturarAsync(archivo As String) As Task
        ' Stays empty when the browser is not ready, which leads to the error below.
        Dim datos = ""
        If Not _web.IsDisposed AndAlso _web.CoreWebView2 IsNot Nothing Then
            ' The script returns '' when the video element is missing or has no width yet;
            ' otherwise it draws the current frame and returns a PNG data URL wrapped in JSON
            ' quotes.
            datos = Await _web.CoreWebView2.ExecuteScriptAsync(
                "(function(){var v=document.getElementById('pantalla');if(!v||!v.videoWidth)return '';var c=document.createElement('canvas');c.width=v.videoWidth;c.height=v.videoHeight;c.getContext('2d').drawImage(v,0,0);return c.toDataURL('image/png');})()")
        End If
        Dim cabeza = datos.IndexOf("base64,", StringComparison.Ordinal)
        If cabeza < 0 Then Throw New InvalidOperationException("Todavía no hay imagen del equipo para capturar.")
        ' For "data:image/png;base64,iVBO…" followed by a quote, only iVBO… is decoded; the
        ' trailing quote is trimmed.
        IO.File.WriteAllBytes(archivo, Convert.FromBase64String(datos.Substring(cabeza + "base64,".Length).TrimEnd(""""c)))
    End Function

    'empieza la grabación directo al archivo. Devuelve la ruta con la extensión
    'de lo que graba el navegador (.mp4 o .webm).
    Public Async Function EmpezarGrabacionAsync(rutaSinExtension As String) As Task(Of String)
        ' A recording already running is stopped and its file closed first.
        If _grabacion IsNot Nothing Then Await DetenerGrabacionAsync()
        Dim extension = ""
        If Not _web.IsDisposed AndAlso _web.CoreWebView2 IsNot Nothing Then
            'MP4 (H.264) lo abre cualquier reproductor; si el navegador no lo soporta, se graba WebM.
            extension = Await _web.CoreWebView2.ExecuteScriptAsync(
                "(function(){var v=document.getElementById('pantalla');if(!v||!v.srcObject||!v.videoWidth)return '';var mp4=MediaRecorder.isTypeSupported('video/mp4;codecs=avc1');var g=new MediaRecorder(v.srcObject,{mimeType:mp4?'video/mp4;codecs=avc1':'video/webm',videoBitsPerSecond:4000000});var cola=Promise.resolve();g.ondataavailable=function(e){cola=cola.then(function(){return new Promise(function(listo){var r=new FileReader();r.onload=function(){chrome.webview.postMessage('G:'+r.result.split(',').pop());listo();};r.readAsDataURL(e.data);});});};g.onstop=function(){cola.then(function(){chrome.webview.postMessage('G:FIN');});};g.start(1000);window.sdnGrabador=g;return mp4?'.mp4':'.webm';})()")
        End If
        ' The JSON result ".mp4" in quotes becomes .mp4; an empty result does not start with "."
        ' and throws.
        Dim ext = extension.Trim(""""c)
        If Not ext.StartsWith(".", StringComparison.Ordinal) Then Throw New InvalidOperationException("Todavía no hay imagen del equipo para grabar.")
        _finGrabacion = New TaskCompletionSource(Of Boolean)
        ' File.Create replaces any existing file with the same name.
        _grabacion = IO.File.Create(rutaSinExtension & ext)
        Return rutaSinExtension & ext
    End Function

    'para la grabación. Espera a que llegue el FIN y se escriban todos los
    'pedazos; nunca más de cinco segundos.
    Public Async Function DetenerGrabacionAsync() As Task
        If _grabacion Is Nothing Then Return
        ' The task is taken before stopping so the FIN that follows can complete it.
        Dim fin = _finGrabacion.Task
        Ordenar("window.sdnGrabador && sdnGrabador.state!='inactive' && sdnGrabador.stop()")
        ' Continues on FIN or after 5000 ms, whichever comes first; after CerrarGrabacion any
        ' later chunk is dropped.
        Await Task.WhenAny(fin, Task.Delay(5000))
        CerrarGrabacion()
    End Function

    'manda el apk al equipo por pedacitos, avisando el avance y dejando respirar
    'al conducto cuando se llena. Lanza un error si se corta la conexión.
    Public Async Function EnviarApkAsync(archivo As String, abrir As Boolean, avance As Action(Of Integer)) As Task
        ' 49152 bytes encode to exactly 65536 Base64 characters per message.
        Dim pedazo(49152 - 1) As Byte
        Using fuente = IO.File.OpenRead(archivo)
            Dim parte = 0
            Dim leidos = fuente.Read(pedazo, 0, pedazo.Length)
            Do While leidos > 0
                ' Mandar waits while the socket is full and throws when the connection is gone,
                ' which ends the loop; Using still closes the file.
                Await Mandar("{tipo:'apk',parte:" & parte & ",datos:'" & Convert.ToBase64String(pedazo, 0, leidos) & "'}")
                ' A 100000-byte file reports 49 after the first chunk (49152*100\100000); an empty
                ' file never enters the loop, so there is no division by zero.
                avance(CInt(fuente.Position * 100 \ fuente.Length))
                parte += 1
                leidos = fuente.Read(pedazo, 0, pedazo.Length)
            Loop
        End Using
        ' The closing message, with the abrir flag, goes only after every part has been handed
        ' over.
        Await Mandar("{tipo:'apk',fin:true,abrir:" & If(abrir, "true", "false") & "}")
    End Function

    '¿hay instalada una versión de esta app en el equipo? Nothing si no está.
    Public Async Function InstaladaAsync(paquete As String) As Task(Of DatosApk)
        _consulta = New TaskCompletionSource(Of String)
        Dim esperada = _consulta.Task
        Await Mandar("{tipo:'apk_consulta',paquete:'" & paquete & "'}")
        ' The device has 8 seconds to answer the query.
        If Await Task.WhenAny(esperada, Task.Delay(8000)) IsNot esperada Then Throw New InvalidOperationException("El equipo no contestó. Revise que tenga la app Soporte SDN actualizada.")
        ' "sdn:instalada|-1|" returns Nothing; "sdn:instalada|120|2.3" gives Codigo 120 and
        ' Version "2.3".
        Dim partes = esperada.Result.Split("|"c)  'sdn:instalada|código|versión (código -1 = no está)
        Dim codigo = Long.Parse(partes(1))
        If codigo < 0 Then Return Nothing
        Return New DatosApk With {.Paquete = paquete, .Codigo = codigo, .Version = partes(2)}
    End Function

    'pide la ubicación al equipo y espera su respuesta
    Public Async Function UbicacionAsync() As Task(Of String)
        _ubicacion = New TaskCompletionSource(Of String)
        Dim esperada = _ubicacion.Task
        Await Mandar("{tipo:'ubicacion'}")
        ' Waits up to 25 seconds and returns the raw "sdn:ubicacion|…" text without parsing it.
        If Await Task.WhenAny(esperada, Task.Delay(25000)) IsNot esperada Then Throw New InvalidOperationException("El equipo no contestó. Revise que tenga la app Soporte SDN actualizada.")
        Return esperada.Result
    End Function

    'los pedidos de archivo que esperan la vuelta del equipo, por su número
    Private ReadOnly _pedidos As New Concurrent.ConcurrentDictionary(Of Integer, TaskCompletionSource(Of String))

    'pide un archivo al equipo y espera su respuesta (el archivo o el error)
    Private Async Function PedirArchivoAsync(campos As String) As Task(Of String)
        _numeroPedido += 1
        Dim numero = _numeroPedido
        Dim vuelta As New TaskCompletionSource(Of String)
        ' Registered before sending, so even an immediate reply finds its entry.
        _pedidos(numero) = vuelta
        Await Mandar("{tipo:'archivo',id:" & numero & "," & campos & "}")
        If Await Task.WhenAny(vuelta.Task, Task.Delay(30000)) IsNot vuelta.Task Then _
            Throw New IO.IOException("El equipo no contestó. Revise que tenga la app Soporte SDN actualizada.")
        ' Rethrows the IOException set by Mensaje for a reply that is not "ok", or set by Dispose.
        Return Await vuelta.Task
    End Function

    'le pasa a la pagina la orden para el equipo por el socket. Si el socket está lleno
    'espera un respiro; si no hay conexión (o alguien más tiene el control) lanza error.
    Private Async Function Mandar(orden As String) As Task
        ' Returns -1 when someone else has control, there is no connection, the socket is not open
        ' (readyState 1), or the body has 'sin-manejo'. Returns 0 above 500000 buffered bytes, and
        ' 1 after passing orden, a JavaScript object literal inserted as is, to ordenar.
        Dim codigo = "(function(){if(controla||!conexion||socket.readyState!==1||document.body.classList.contains('sin-manejo'))return -1;if(socket.bufferedAmount>500000)return 0;ordenar(" & orden & ");return 1;})()"
        Do
            If _web.IsDisposed OrElse _web.CoreWebView2 Is Nothing Then Exit Do
            ' The script result comes back as JSON text, so the cases compare against "1" and "0".
            Dim resultado = Await _web.CoreWebView2.ExecuteScriptAsync(codigo)
            Select Case resultado
                Case "1"
                    Return
                Case "0"  'lleno: un respiro y otra vez
                    Await Task.Delay(100)
                Case Else  'el control, el socket o la pagina ya no estan
                    Exit Do
            End Select
        Loop
        ' Reached both when the browser is gone and when the page answered -1.
        Throw New InvalidOperationException("Se cortó el envío: no hay conexión con el equipo.")
    End Function

    'ejecuta código en la pagina sin esperar resultado
    Private Async Sub Ordenar(codigo As String)
        Try
            If _web.IsDisposed OrElse _web.CoreWebView2 Is Nothing Then Return
            Await _web.CoreWebView2.ExecuteScriptAsync(codigo)
        Catch ex As Exception
            Registro.Escribir(ex.ToString)
        End Try
    End Sub

End Class
