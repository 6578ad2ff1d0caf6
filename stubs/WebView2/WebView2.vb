' Stand-in de WebView2 (Microsoft.Web.WebView2), para correr BriveRex en esta PC, donde no hay
' motor WebView2: solo los miembros que usa VisorRemoto. Hace el HTTP de verdad: Navigate trae la
' página con sus galletas, ExecuteScriptAsync le pasa el guion a la página (su dirección + /guion) y
' devuelve lo que ella contesta, y lo que la página publica (su dirección + /mensajes, una línea
' JSON por mensaje) llega como WebMessageReceived, en orden y en el hilo del control. El control
' muestra la imagen de la página (su <img>), traída otra vez cada segundo.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Namespace Microsoft.Web.WebView2.Core

    Public Class WebView2RuntimeNotFoundException : Inherits Exception
    End Class

    Public Class CoreWebView2Environment
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing,
                                           Optional userDataFolder As String = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
    End Class

    Public Class CoreWebView2Cookie
        Friend ReadOnly Galleta As Cookie

        Friend Sub New(galleta As Cookie)
            Me.Galleta = galleta
        End Sub

        Public Property IsHttpOnly As Boolean
            Get
                Return Galleta.HttpOnly
            End Get
            Set(value As Boolean)
                Galleta.HttpOnly = value
            End Set
        End Property

        Public Property IsSecure As Boolean
            Get
                Return Galleta.Secure
            End Get
            Set(value As Boolean)
                Galleta.Secure = value
            End Set
        End Property
    End Class

    Public Class CoreWebView2CookieManager
        Friend ReadOnly Galletas As New CookieContainer()

        Public Function CreateCookie(name As String, value As String, Domain As String, Path As String) As CoreWebView2Cookie
            Return New CoreWebView2Cookie(New Cookie(name, value, Path, Domain))
        End Function

        Public Sub AddOrUpdateCookie(cookie As CoreWebView2Cookie)
            Galletas.Add(New Uri("http://" & cookie.Galleta.Domain & "/"), cookie.Galleta)
        End Sub
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs : Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean

        Friend Sub New(exito As Boolean)
            IsSuccess = exito
        End Sub
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs : Inherits EventArgs
        Public ReadOnly Property WebMessageAsJson As String

        Friend Sub New(json As String)
            WebMessageAsJson = json
        End Sub

        ' El mensaje si es un texto; si no, ArgumentException, como el de verdad
        Public Function TryGetWebMessageAsString() As String
            Dim texto = TryCast(New JavaScriptSerializer().DeserializeObject(WebMessageAsJson), String)
            If texto Is Nothing Then Throw New ArgumentException("El mensaje no es un texto.")
            Return texto
        End Function
    End Class

    Public Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property CookieManager As New CoreWebView2CookieManager()
        Public ReadOnly Property Source As String = "about:blank"
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        ' La dirección de la imagen que muestra la página, o ""
        Friend Imagen As String = ""
        ' Conexiones propias: el límite de 2 por servidor es por grupo y la espera de mensajes ocupa una
        Friend ReadOnly Grupo As String = Guid.NewGuid().ToString("N")
        Private ReadOnly _control As Control
        ' Cada navegación es una página nueva; la anterior deja de avisar
        Private _navegacion As Integer

        Friend Sub New(control As Control)
            _control = control
        End Sub

        Public Async Sub Navigate(uri As String)
            _navegacion += 1
            Dim numero = _navegacion
            _Source = uri
            Imagen = ""
            Dim exito = False
            Try
                Using respuesta = Await Pedir(uri, Nothing, Grupo), lector As New IO.StreamReader(respuesta.GetResponseStream())
                    _Source = respuesta.ResponseUri.ToString()
                    Dim img = Regex.Match(Await lector.ReadToEndAsync(), "<img[^>]*\ssrc=""([^""]+)""")
                    If img.Success Then Imagen = New Uri(respuesta.ResponseUri, img.Groups(1).Value).ToString()
                End Using
                exito = True
            Catch ex As WebException
                ' Sin servidor o con un error HTTP: la navegación falla
            End Try
            EnHilo(Sub() RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(exito)))
            If Not exito Then Return
            ' Lo que la página publica, hasta que se navegue a otra o se cierre el control
            Do While numero = _navegacion AndAlso Not _control.IsDisposed
                Dim lineas As String
                Try
                    lineas = Await Texto(Pagina() & "/mensajes", Nothing, "m" & Grupo)
                Catch ex As WebException
                    Return
                End Try
                For Each json In lineas.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    If numero = _navegacion Then EnHilo(Sub() RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(json)))
                Next
            Loop
        End Sub

        ' El resultado del guion en JSON, como lo devuelve la página; "null" si no hay página
        Public Async Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            If Not _Source.StartsWith("http", StringComparison.Ordinal) Then Return "null"
            Try
                Return Await Texto(Pagina() & "/guion", javaScript, Grupo)
            Catch ex As WebException
                Return "null"
            End Try
        End Function

        ' La dirección de la página cargada, sin la consulta
        Private Function Pagina() As String
            Return New Uri(_Source).GetLeftPart(UriPartial.Path).TrimEnd("/"c)
        End Function

        ' Los eventos van en el hilo del control, como en el navegador de verdad
        Private Sub EnHilo(accion As Action)
            If _control.IsDisposed Then Return
            If _control.InvokeRequired Then _control.BeginInvoke(accion) Else accion()
        End Sub

        ' Un pedido con las galletas de este navegador (POST si lleva cuerpo); hay que cerrar la respuesta
        Friend Async Function Pedir(direccion As String, cuerpo As String, grupo As String) As Task(Of HttpWebResponse)
            Dim pedido = CType(WebRequest.Create(direccion), HttpWebRequest)
            pedido.CookieContainer = CookieManager.Galletas
            pedido.ConnectionGroupName = grupo
            If cuerpo IsNot Nothing Then
                pedido.Method = "POST"
                Dim datos = Text.Encoding.UTF8.GetBytes(cuerpo)
                Using flujo = Await pedido.GetRequestStreamAsync()
                    Await flujo.WriteAsync(datos, 0, datos.Length)
                End Using
            End If
            Return CType(Await pedido.GetResponseAsync(), HttpWebResponse)
        End Function

        Private Async Function Texto(direccion As String, cuerpo As String, grupo As String) As Task(Of String)
            Using respuesta = Await Pedir(direccion, cuerpo, grupo), lector As New IO.StreamReader(respuesta.GetResponseStream(), Text.Encoding.UTF8)
                Return Await lector.ReadToEndAsync()
            End Using
        End Function
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2 : Inherits Control
        Private _core As Core.CoreWebView2
        Private _imagen As Image
        Private WithEvents _reloj As New Timer With {.Interval = 1000, .Enabled = True}

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2
            Get
                Return _core
            End Get
        End Property

        Public Property DefaultBackgroundColor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _core Is Nothing Then _core = New Core.CoreWebView2(Me)
            Return Task.CompletedTask
        End Function

        ' Trae otra vez la imagen de la página
        Private Async Sub _reloj_Tick(sender As Object, e As EventArgs) Handles _reloj.Tick
            If _core Is Nothing OrElse _core.Imagen = "" OrElse Not Visible Then Return
            _reloj.Stop()
            Try
                Using respuesta = Await _core.Pedir(_core.Imagen, Nothing, "i" & _core.Grupo), copia As New IO.MemoryStream()
                    Await respuesta.GetResponseStream().CopyToAsync(copia)
                    Dim anterior = _imagen
                    _imagen = Image.FromStream(copia)
                    anterior?.Dispose()
                End Using
                Invalidate()
            Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is ArgumentException
                ' Sin imagen por ahora
            Finally
                If Not IsDisposed Then _reloj.Start()
            End Try
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _imagen Is Nothing Then Return
            Dim escala = Math.Min(Width / _imagen.Width, Height / _imagen.Height)
            Dim ancho = CInt(_imagen.Width * escala), alto = CInt(_imagen.Height * escala)
            e.Graphics.DrawImage(_imagen, (Width - ancho) \ 2, (Height - alto) \ 2, ancho, alto)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _reloj.Dispose()
                _imagen?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
