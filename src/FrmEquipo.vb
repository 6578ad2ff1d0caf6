Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>La pantalla de un equipo conectado.
'''
'''     A la izquierda, la imagen del equipo dentro de su marco, con los botones
'''     físicos debajo; a la derecha, una columna con las herramientas, el modo
'''     (controlar o solo ver), los datos del equipo y sus últimos archivos. La barra
'''     de arriba indica con qué equipo y con qué cliente se está trabajando.
'''
'''     La imagen de un equipo por cable o Wi-Fi es la ventana de scrcpy incrustada
'''     en el panel del video; la de un equipo remoto la muestra el VisorRemoto.
'''     Toda la geometría se escala con la altura de la barra.</summary>
Public Class FrmEquipo

    ' ── Mensajes de Windows, para mover y cambiar el tamaño de la ventana ────────
    <DllImport("user32.dll")> Private Shared Function ReleaseCapture() As Boolean
    End Function
    ''' <summary>
    ''' Paired with ReleaseCapture in Barra_MouseDown, it sends WM_NCLBUTTONDOWN with HTCAPTION to
    ''' the form, so Windows moves the borderless window as if its caption had been pressed.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ventana As IntPtr, mensaje As Int32, w As IntPtr, l As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Polled by tmrRaton_Tick for the primary mouse button, so a press over the embedded scrcpy
    ''' window can be detected.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetAsyncKeyState(tecla As Int32) As Int16
    End Function
    ''' <summary>
    ''' Compared with _ventana in tmrRaton_Tick to know whether the press landed on the embedded
    ''' scrcpy window and not on some other control.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function WindowFromPoint(punto As Point) As IntPtr
    End Function

    ''' <summary>
    ''' WndProc handles this message by returning keyboard focus to the embedded scrcpy window
    ''' whenever one is present.
    ''' </summary>
    Private Const WM_PARENTNOTIFY As Int32 = &H210
    Private Const KEYCODE_WAKEUP As Int32 = 224 ' equivalente a encender la pantalla
    ''' <summary>
    ''' WndProc answers this message with a border value from Borde, so the frameless window can be
    ''' resized from its edges.
    ''' </summary>
    Private Const WM_NCHITTEST As Int32 = &H84
    Private Const WM_NCLBUTTONDOWN As Int32 = &HA1
    ''' <summary>
    ''' Sent as the wParam of WM_NCLBUTTONDOWN, so the press counts as a press on the title bar and
    ''' the window can be dragged.
    ''' </summary>
    Private Const HTCAPTION As Int32 = 2
    ''' <summary>
    ''' Added to the window style in CreateParams.
    ''' </summary>
    Private Const WS_MINIMIZEBOX As Int32 = &H20000

    ' Las medidas de diseño del área del video.
    Private Const AnchoVideo As Int32 = 344
    Private Const AltoVideo As Int32 = 600

    ' ── Datos ──────────────────────────────────────────────────────────────────────
    ''' <summary>El equipo que representa esta ventana.</summary>
    Private ReadOnly _equipo As Equipo
    ''' <summary>
    ''' The scrcpy session currently open. Conectar compares it with its own local copy to notice
    ''' that Desconectar or a newer Conectar replaced it while the wait loop was running.
    ''' </summary>
    Private _sesion As SesionPantalla
    ''' <summary>
    ''' Handle of the scrcpy window once it has been found and embedded; IntPtr.Zero means no local
    ''' image. The mouse polling, focus handling, resizing and title status all check it.
    ''' </summary>
    Private _ventana As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Path of the file being recorded, or Nothing when nothing is being recorded. MarcarGrabacion
    ''' derives the Grabar button, the mode lock and the red chip from it, and PintarRecientes marks
    ''' this file as "grabando…".
    ''' </summary>
    Private _video As String
    ''' <summary>
    ''' True while connecting or toggling a recording or mode. btnGrabar_Click and CambiarModo
    ''' ignore clicks while it is set, pnlVideo_Resize leaves the window alone, and the title shows
    ''' "Conectando…" when there is no image yet.
    ''' </summary>
    Private _ocupado As Boolean

    ' Lo que se imprime en la barra: el modelo (y " · solo ver" cuando no puede
    ' tocarse) y el subtítulo en gris.
    Private _modelo As String = ""
    ''' <summary>
    ''' Built by ArmarSubtitulo and printed under the model in the title bar.
    ''' </summary>
    Private _subtitulo As String = ""

    ' El reloj de la conexión y el de la grabación.
    Private ReadOnly _desdeConexion As New Stopwatch
    ''' <summary>
    ''' Started by MarcarGrabacion when a recording begins and reset when it ends; its elapsed time
    ''' feeds the red "Grabando video" chip.
    ''' </summary>
    Private ReadOnly _desdeGrabacion As New Stopwatch

    ''' <summary>Los archivos guardados más recientemente en la carpeta del equipo.</summary>
    Private _recientes As New List(Of ArchivoReciente)
    ''' <summary>
    ''' Counts tmrTiempo ticks, so every fifth one-second tick reloads the recent files.
    ''' </summary>
    Private _tics As Int32
    ''' <summary>
    ''' Box rectangles in pixels, computed by AcomodarLateral and turned back into 96-dpi units with
    ''' En96 when painting. Their zero size before the first layout makes pnlLateral_Paint skip
    ''' drawing.
    ''' </summary>
    Private _rcHerramientas, _rcModo As Rectangle
    Private _rcEquipo, _rcGuardado As Rectangle
    ''' <summary>
    ''' Pixel y below the physical-button groups, set by AcomodarEscena; pnlEscena_Paint draws the
    ''' hints or the current notice centered 9 units below it.
    ''' </summary>
    Private _yPistas As Int32

    ' ── El mouse en la imagen ─────────────────────────────────────────────────────
    ' El temporizador detecta cuándo se hunde el botón del mouse sobre la ventana de
    ' scrcpy para darle el foco (y, por Wi-Fi, despertar la pantalla del equipo).
    Private ReadOnly _ultimoDespertar As New Stopwatch
    ''' <summary>
    ''' Polls the mouse every 50 ms while a local image is shown; Conectar starts it and Desconectar
    ''' stops it.
    ''' </summary>
    Private WithEvents tmrRaton As New Timer With {.Interval = 50}
    ''' <summary>
    ''' The button state seen on the previous poll, so only a change from up to down counts as a new
    ''' click and a held button does not repeat.
    ''' </summary>
    Private _botonAbajo As Boolean

    ''' <summary>
    ''' Its Activa state disables window dragging and edge resizing, and flips the symbols of the
    ''' full-screen and maximize buttons.
    ''' </summary>
    Private ReadOnly _maximizador As New Maximizador(Me)

    ' ── El equipo remoto ──────────────────────────────────────────────────────────
    Private _visor As VisorRemoto
    ''' <summary>
    ''' True while the VisorRemoto reports live video; Visor_Cambio keeps it. PuedePedir, AlVerse,
    ''' InstalarRemoto and the title status depend on it.
    ''' </summary>
    Private _videoRemoto As Boolean
    ''' <summary>
    ''' Name of another controller reported by the visor; when it is not empty the physical buttons
    ''' are disabled and remote requests are refused.
    ''' </summary>
    Private _controlaOtro As String = ""
    ''' <summary>Lo que se pidió mientras el equipo remoto todavía no se veía: se
    '''     ejecuta en cuanto llega el video.</summary>
    Private _alVerse As Action(Of FrmEquipo)

    ' El aviso de abajo se apaga solo.
    Private _aviso As String = ""
    ''' <summary>
    ''' Restarted with every notice; tmrTiempo clears the notice once this reaches 6000 ms.
    ''' </summary>
    Private ReadOnly _desdeAviso As New Stopwatch

    Public ReadOnly Property Serie() As String
        Get
            Return _equipo.Serie
        End Get
    End Property

    ''' <summary>Un archivo reciente: su ruta completa y la hora de su última
    '''     escritura.</summary>
    Public Class ArchivoReciente
        Public Property Ruta As String = ""
        Public Property Hora As String = ""
    End Class

    ''' <summary>
    ''' InitializeComponent must run first because every later call reads the designer controls. The
    ''' model text gets the " · solo ver" suffix when the saved preference is view-only, and the
    ''' buttons, subtitle, mode and recent files are set before the form is shown.
    ''' </summary>
    Public Sub New(equipo As Equipo)
        InitializeComponent()

        _equipo = equipo
        Icon = Recursos.Icono
        Text = equipo.Modelo & " - Soporte Móvil Soft Development"
        _modelo = equipo.Modelo
        If Preferencias.Actual.SoloVer Then _modelo &= " · solo ver"

        SinParpadeo()
        VestirBotones()
        ArmarSubtitulo()
        ActualizarModo()
        ActualizarRecientes()
        ' La imagen del equipo se conecta al mostrarse la ventana
        ' (FrmEquipo_Shown), con la geometría ya fijada.
    End Sub

    ''' <summary>
    ''' Clamps the form to the working area of its screen and centers it there. For example, a
    ''' 1366×728 area and the 1392×832 design size give a 1366×728 window at the area's top-left
    ''' corner. The layout is then fixed before connecting without recording.
    ''' </summary>
    Private Async Sub FrmEquipo_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim area = Screen.FromControl(Me).WorkingArea
        If Width > area.Width Then Width = area.Width
        If Height > area.Height Then Height = area.Height
        Left = area.Left + (area.Width - Width) \ 2
        Top = area.Top + (area.Height - Height) \ 2
        Acomodar()
        Await Conectar(Nothing)
    End Sub

    ''' <summary>
    ''' Builds the name of a new local recording with the video extension that ServicioPantalla
    ''' uses.
    ''' </summary>
    Private Function NuevoVideo() As String
        Return ServicioPantalla.NombreArchivo("Video", _equipo, ServicioPantalla.ExtensionVideo)
    End Function

    ' ── La conexión ──────────────────────────────────────────────────────────────
    ''' <summary>Abre la imagen del equipo; con <paramref name="video"/>, la graba
    '''     además en ese archivo.</summary>
    Private Async Function Conectar(video As String) As Task
        ' Remote devices are shown by the VisorRemoto; the rest of this method is only the scrcpy
        ' path.
        If _equipo.EsRemoto Then
            Await ConectarRemoto()
            Return
        End If

        ' Stopping tmrVigilar keeps it from judging a session that is being replaced; it is
        ' started again only after the new window is embedded.
        _ocupado = True
        tmrVigilar.Stop()
        lblMensaje.Text = "Conectando con el equipo..."
        lblMensaje.Visible = True
        Try
            ' The GUID makes the window title unique, so the loop below only accepts the window of
            ' this session, even if another scrcpy window for the same serial is open.
            Dim titulo As String = "SDN " & _equipo.Serie & " " & Guid.NewGuid().ToString("N")
            ' Stored before opening so that MarcarGrabacion in Finally shows the recording state;
            ' it is cleared again if the window never appears.
            _video = video
            Dim sesion = ServicioPantalla.Abrir(_equipo, titulo, video)
            _sesion = sesion

            ' Se espera a que aparezca la ventana de scrcpy con el título pedido.
            For intento = 1 To 400
                ' Polls up to 400 times every 100 ms, about 40 seconds in all, for a window with
                ' the requested title.
                Await Task.Delay(100)
                ' Leaves quietly if the form closed or the session was replaced during the delay,
                ' for example by Desconectar setting _sesion to Nothing.
                If IsDisposed OrElse _sesion IsNot sesion Then Return
                Dim proceso As Process = sesion.Proceso
                ' If the process already ended, the loop stops with _ventana still zero and the
                ' failure branch below takes over.
                If proceso.HasExited Then Exit For
                ' Process caches MainWindowHandle and MainWindowTitle, so without Refresh the loop
                ' would keep seeing the values from its first read.
                proceso.Refresh()
                If proceso.MainWindowHandle <> IntPtr.Zero AndAlso proceso.MainWindowTitle = titulo Then
                    _ventana = proceso.MainWindowHandle
                    Exit For
                End If
            Next

            ' Failure branch. The output is read from the local session object, which is still
            ' available after Desconectar has cleared _sesion.
            If _ventana = IntPtr.Zero Then
                Dim salida As String = sesion.Mensajes
                Await Desconectar()
                _video = Nothing
                Registro.Escribir("scrcpy: " & salida)
                ' Keeps the last non-empty line of the output that contains "ERROR", splitting on
                ' CR and LF. For example, "INFO: start" followed by "ERROR: device not found"
                ' shows the second line; with no such line, the cable hint is shown.
                Dim ultimoError = salida.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                    LastOrDefault(Function(x) x.Contains("ERROR"))
                lblMensaje.Text = "No se pudo mostrar la pantalla." & Environment.NewLine &
                    If(ultimoError, "Revise el cable y la depuración USB.")
                Return
            End If

            ' Reparents the scrcpy window into pnlVideo, sizes it to the panel's client area, and
            ' gives it focus so keyboard input goes to the device.
            Ventanas.Incrustar(_ventana, pnlVideo.Handle)
            Ventanas.Ajustar(_ventana, pnlVideo.ClientSize.Width, pnlVideo.ClientSize.Height)
            Ventanas.SetFocus(_ventana)
            lblMensaje.Visible = False
            ' The connection clock shown in the title starts now; tmrTiempo repaints the title
            ' every second.
            _desdeConexion.Restart()
            tmrTiempo.Start()
            ActualizarRecientes()
            ' tmrVigilar watches for the scrcpy process to exit, and tmrRaton starts polling for
            ' clicks on the image.
            tmrVigilar.Start()
            tmrRaton.Start()
        Catch ex As Exception
            ' Nothing is recording when scrcpy could not start.
            _video = Nothing
            Informar(ex)
        Finally
            ' Also runs on the early Returns, so the busy flag never stays set. MarcarGrabacion is
            ' skipped if the form has already been disposed.
            _ocupado = False
            If Not IsDisposed Then MarcarGrabacion()
        End Try
    End Function

    Private Async Function ConectarRemoto() As Task
        ' Handlers are attached before AbrirAsync so no early event is missed. tmrTiempo starts
        ' right away to repaint the title and expire notices; there is no process to watch, so
        ' tmrVigilar is not used here.
        _ocupado = True
        lblMensaje.Text = "Conectando con el equipo..."
        lblMensaje.Visible = True
        Try
            _visor = New VisorRemoto()
            AddHandler _visor.Cambio, AddressOf Visor_Cambio
            AddHandler _visor.Fallo, AddressOf Visor_Fallo
            AddHandler _visor.Aviso, AddressOf Visor_Aviso
            AddHandler _visor.Instalacion, AddressOf Visor_Instalacion
            AddHandler _visor.GrabacionTerminada, AddressOf Visor_GrabacionTerminada
            tmrTiempo.Start()
            ' The visor is given pnlVideo to draw in, the device's remote id, and the saved
            ' view-only choice.
            Await _visor.AbrirAsync(pnlVideo, _equipo.RemotoId, Preferencias.Actual.SoloVer)
        Catch ex As Exception
            ' If the form closed while opening, nothing is left to update.
            If IsDisposed Then Return
            Desconectar()
            lblMensaje.Text = "No se pudo mostrar la pantalla."
            Informar(ex)
        Finally
            _ocupado = False
            ' Repaints the title so "Conectando…" gives way to the new state.
            If Not IsDisposed Then pnlTitulo.Invalidate()
        End Try
    End Function

    ' ── El video del equipo remoto ───────────────────────────────────────────────
    Private Sub Visor_Cambio(texto As String, hayVideo As Boolean, controla As String)
        ' Raised by the visor with its status text, whether video is visible, and who else
        ' controls the device.
        If IsDisposed Then Exit Sub
        ' A change of controller re-evaluates the mode buttons and the physical buttons.
        If controla <> _controlaOtro Then
            _controlaOtro = controla
            ActualizarModo()
        End If
        ' Without video, the status text is shown in the centered label.
        If Not hayVideo Then lblMensaje.Text = texto
        ' Only a change between having video and not having it does the work below.
        If hayVideo <> _videoRemoto Then
            _videoRemoto = hayVideo
            lblMensaje.Visible = Not hayVideo
            If hayVideo Then
                _desdeConexion.Restart()
                _visor?.Enfocar()
                ' The pending action is captured and cleared first so it runs only once;
                ' BeginInvoke defers it until this handler has returned.
                If _alVerse IsNot Nothing Then
                    Dim accion = _alVerse
                    _alVerse = Nothing
                    BeginInvoke(New Action(Sub() accion(Me)))
                End If
            Else
                ' Losing the video resets the clock. An ongoing recording is stopped through
                ' CortarGrabacion, unless a start, stop or connect is already in progress.
                _desdeConexion.Reset()
                If _video IsNot Nothing AndAlso Not _ocupado Then CortarGrabacion()
            End If
            pnlTitulo.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Also used by this form for its own progress messages. The text replaces the usage hints
    ''' under the buttons for six seconds.
    ''' </summary>
    Private Sub Visor_Aviso(texto As String)
        If IsDisposed Then Exit Sub
        _aviso = texto
        _desdeAviso.Restart()
        pnlEscena.Invalidate()
    End Sub

    ''' <summary>
    ''' Shows the failure text over the video area.
    ''' </summary>
    Private Sub Visor_Fallo(texto As String)
        If IsDisposed Then Exit Sub
        lblMensaje.Text = texto
        lblMensaje.Visible = True
    End Sub

    ''' <summary>
    ''' The device ended the recording on its own; it is ignored when this form is not recording.
    ''' </summary>
    Private Sub Visor_GrabacionTerminada()
        If IsDisposed OrElse _video Is Nothing Then Exit Sub
        _video = Nothing ' el equipo paró por su cuenta: el video quedó listo
        MarcarGrabacion()
    End Sub

    ''' <summary>Instala una aplicación en el equipo remoto; el equipo pide que se
    '''     confirme en su pantalla.</summary>
    Friend Sub InstalarRemoto()
        ' Failed preconditions are thrown so the catch block reports them through Informar.
        Try
            If _visor Is Nothing OrElse Not _videoRemoto Then Throw New InvalidOperationException("Espere a que se vea el equipo.")
            If Preferencias.Actual.SoloVer OrElse _controlaOtro <> "" Then Throw New InvalidOperationException("Cambie a Controlar para instalar.")
            Dim apk = FrmInstalar.ElegirApk(Me)
            ' _visor is checked again because it can be cleared while the APK picker is open.
            If apk Is Nothing OrElse _visor Is Nothing Then Exit Sub
            ' Gets the visor, so the installation goes through the remote connection, and an empty
            ' list of other devices.
            Using ventana As New FrmInstalar(_equipo, New List(Of Equipo), apk, _visor)
                ' An OK result only means the request was sent; the notice asks the user to
                ' confirm on the device's screen.
                If ventana.ShowDialog(Me) = DialogResult.OK Then _
                    Visor_Aviso("Toque ""Instalar"" en la imagen del equipo para terminar.")
            End Using
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Sub Visor_Instalacion(correcto As Boolean, detalle As String)
        If IsDisposed Then Exit Sub
        ' The message box is queued with BeginInvoke, so it opens after the event handler has
        ' returned.
        BeginInvoke(New Action(Sub()
                                   If correcto Then
                                       Mensajes.Exito(Me, "Aplicación instalada", "Ya quedó instalada en " & _equipo.Modelo & ".")
                                   Else
                                       Mensajes.Falla(Me, detalle)
                                   End If
                               End Sub))
    End Sub

    ''' <summary>Hace lo pedido en cuanto el equipo remoto se vea (de inmediato si
    '''     ya se ve).</summary>
    Friend Sub AlVerse(accion As Action(Of FrmEquipo))
        ' Only one pending action is kept; a second call before the video arrives replaces the
        ' first.
        If _videoRemoto Then accion.Invoke(Me) Else _alVerse = accion
    End Sub

    ''' <summary>Si se le puede pedir algo al equipo remoto (se ve y está en modo
    '''     Controlar); si no, avisa por qué y regresa falso.</summary>
    Private Function PuedePedir(titulo As String) As Boolean
        ' A request is possible only with live video, Controlar mode, and nobody else controlling
        ' the device.
        If _videoRemoto AndAlso Not Preferencias.Actual.SoloVer AndAlso _controlaOtro = "" Then Return True
        Mensajes.Aviso(Me, titulo, "Espere a que se vea el equipo y use el modo Controlar.", Simbolo.Informacion)
        Return False
    End Function

    ''' <summary>Cierra la imagen del equipo y termina la sesión de scrcpy, lo que
    '''     libera el archivo de video.</summary>
    Private Function Desconectar() As Task
        ' The fields are cleared before the session is ended, so the wait loop in Conectar,
        ' tmrVigilar and the resize handler stop using the old session at once. It serves both the
        ' remote and the scrcpy path.
        _videoRemoto = False
        _visor?.Dispose()
        _visor = Nothing
        tmrVigilar.Stop()
        tmrRaton.Stop()
        tmrTiempo.Stop()
        _desdeConexion.Reset()

        Dim sesion = _sesion
        _sesion = Nothing
        Dim ventana = _ventana
        _ventana = IntPtr.Zero

        ' With no session there is nothing to wait for. Without a window the session is ended at
        ' once; otherwise the window is closed first and Terminar gets a larger argument.
        If sesion Is Nothing Then Return Task.CompletedTask
        If ventana = IntPtr.Zero Then Return sesion.Terminar(0)
        Ventanas.Cerrar(ventana)
        Return sesion.Terminar(6000)
    End Function

    ''' <summary>El nombre de la tecla mandada al equipo remoto.</summary>
    Private Shared Function NombreRemoto(codigo As Int32) As String
        ' Translates the key codes used by the physical buttons into the names the visor expects.
        ' Any other code, including 26 from the Pantalla button, becomes "pantalla".
        Select Case codigo
            Case 4 : Return "atras"
            Case 3 : Return "inicio"
            Case 187 : Return "recientes"
            Case 24 : Return "volumen_subir"
            Case 25 : Return "volumen_bajar"
            Case Else : Return "pantalla"
        End Select
    End Function

    ' ── Botones ────────────────────────────────────────────────────────────────────
    Private Sub btnArchivos_Click(sender As Object, e As EventArgs) Handles btnArchivos.Click
        AbrirArchivos()
    End Sub

    ''' <summary>
    ''' Remote devices install through the visor. Locally FrmInstalar gets no visor and does the
    ''' installation itself.
    ''' </summary>
    Private Sub btnInstalar_Click(sender As Object, e As EventArgs) Handles btnInstalar.Click
        If _equipo.EsRemoto Then
            InstalarRemoto()
            Exit Sub
        End If
        Try
            Dim apk = FrmInstalar.ElegirApk(Me)
            If apk Is Nothing Then Exit Sub

            Using ventana As New FrmInstalar(_equipo, New List(Of Equipo), apk, Nothing)
                ventana.ShowDialog(Me)
            End Using
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Sub btnVolver_Click(sender As Object, e As EventArgs) Handles btnVolver.Click
        Close()
    End Sub

    Private Sub btnAbrirCarpeta_Click(sender As Object, e As EventArgs) Handles btnAbrirCarpeta.Click
        Try
            Process.Start("explorer.exe", Ajustes.CarpetaDe(_equipo))
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    ''' <summary>Abre los archivos del equipo; la comparten el botón Archivos y la
    '''     lista de equipos.</summary>
    Friend Sub AbrirArchivos()
        ' Local devices always open; remote ones only pass PuedePedir, which warns when they
        ' cannot.
        If Not _equipo.EsRemoto OrElse PuedePedir("Archivos") Then _
            FrmArchivos.AbrirPara(_equipo, Me)
    End Sub

    ''' <summary>
    ''' Remotely, the file name is chosen here and the visor writes the capture. Locally,
    ''' ServicioPantalla.Capturar runs on a worker thread and returns the path. In both cases the
    ''' picture can then be copied to the clipboard.
    ''' </summary>
    Private Async Sub btnCapturar_Click(sender As Object, e As EventArgs) Handles btnCapturar.Click
        Try
            Dim archivo As String
            If _equipo.EsRemoto Then
                ' A remote capture without a visor does nothing.
                If _visor Is Nothing Then Return
                archivo = ServicioPantalla.NombreArchivo("Captura", _equipo, ".png")
                Await _visor.CapturarAsync(archivo)
                ActualizarRecientes()
            Else
                archivo = Await Task.Run(Function() ServicioPantalla.Capturar(_equipo))
            End If
            If Preferencias.Actual.CapturaAlPortapapeles Then
                ' Image.FromFile keeps the file locked until the image is disposed, so Using
                ' releases it right after the copy.
                Using imagen = Image.FromFile(archivo)
                    Clipboard.SetImage(imagen)
                End Using
            End If
            MostrarSiCorresponde(archivo)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub btnGrabar_Click(sender As Object, e As EventArgs) Handles btnGrabar.Click
        ' Clicks are ignored while a connect or another toggle is in progress.
        If _ocupado Then Return
        If _equipo.EsRemoto Then
            Await GrabarRemoto()
            Return
        End If
        ' Por cable o Wi-Fi, grabar o dejar de grabar vuelve a abrir scrcpy.
        Dim anterior = _video
        _ocupado = True
        Try
            Await Desconectar()
            ' The form may close while the old session ends; then there is nothing to reconnect.
            If IsDisposed Then Return
            Await Conectar(If(anterior Is Nothing, NuevoVideo(), Nothing))
            If anterior IsNot Nothing Then MostrarSiCorresponde(anterior)
        Catch ex As Exception
            Informar(ex)
        Finally
            _ocupado = False
        End Try
    End Sub

    ''' <summary>
    ''' Lets Visor_Cambio, which is a plain Sub, start stopping the recording without waiting for
    ''' it. Because _video is set, GrabarRemoto takes the stop branch.
    ''' </summary>
    Private Async Sub CortarGrabacion()
        Await GrabarRemoto()
    End Sub

    ''' <summary>Empieza o detiene la grabación del equipo remoto.</summary>
    Private Async Function GrabarRemoto() As Task
        ' With no visor there is nothing to record.
        If _visor Is Nothing Then Return
        _ocupado = True
        Try
            If _video Is Nothing Then
                ' The visor returns the path it records into, and that path becomes _video.
                _video = Await _visor.EmpezarGrabacionAsync(ServicioPantalla.NombreArchivo("Video", _equipo, ""))
                MarcarGrabacion()
            Else
                ' The path is kept before _video is cleared so the finished file can be shown.
                Dim archivo = _video
                Await _visor.DetenerGrabacionAsync()
                ' If the form closed while stopping, the controls are no longer touched.
                If IsDisposed Then Return
                _video = Nothing
                MarcarGrabacion()
                MostrarSiCorresponde(archivo)
            End If
        Catch ex As Exception
            Informar(ex)
        Finally
            _ocupado = False
        End Try
    End Function

    ''' <summary>
    ''' The answer is split on "|": field 1 must be "ok", 2 and 3 are latitude and longitude, 4 the
    ''' precision in meters, 5 Unix milliseconds, and 6 the source. On failure, field 2 is used as
    ''' the message when there is one.
    ''' </summary>
    Private Async Sub btnUbicacion_Click(sender As Object, e As EventArgs) Handles btnUbicacion.Click
        Try
            If Not PuedePedir("Ubicación del equipo") Then Return
            Visor_Aviso("Pidiendo la ubicación al equipo…")
            Dim respuesta = Await _visor.UbicacionAsync()
            Dim partes = respuesta.Split("|"c)
            If partes.Length < 7 OrElse partes(1) <> "ok" Then
                Mensajes.Aviso(Me, "Ubicación del equipo",
                               If(partes.Length > 2 AndAlso partes(2) <> "", partes(2), "No se pudo obtener la ubicación."),
                               Simbolo.Informacion)
                Return
            End If
            ' Parsed with the invariant culture, so a dot is always the decimal separator. A
            ' malformed number throws and is reported through Informar, and values outside ±90 or
            ' ±180 are refused.
            Dim latitud = Double.Parse(partes(2), System.Globalization.CultureInfo.InvariantCulture)
            Dim longitud = Double.Parse(partes(3), System.Globalization.CultureInfo.InvariantCulture)
            If Math.Abs(latitud) > 90 OrElse Math.Abs(longitud) > 180 Then
                Throw New InvalidOperationException("El equipo mandó una ubicación que no se entiende.")
            End If
            ' Six decimals with a dot. For example, 10.5 and -20.25 become "10.500000,-20.250000"
            ' for the map query, and "10.500000, -20.250000" in the dialog.
            Dim coordenadas = latitud.ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture) & "," &
                longitud.ToString("0.000000", System.Globalization.CultureInfo.InvariantCulture)
            ' Converts the Unix milliseconds to local time for the dialog.
            Dim tomada = DateTimeOffset.FromUnixTimeMilliseconds(Long.Parse(partes(5))).LocalDateTime
            Dim detalle = coordenadas.Replace(",", ", ") & vbCrLf &
                "Precisión: ±" & partes(4) & " m (" & If(partes(6) = "gps", "GPS", "red, aproximada") & ")" & vbCrLf &
                "Tomada: " & tomada.ToString("dd/MM/yyyy HH:mm")
            If Mensajes.Confirmar(Me, "Ubicación del equipo", detalle, "Abrir en Google Maps", False) Then
                ' Shell execute opens the default browser with the coordinates as the query.
                Process.Start(New ProcessStartInfo("https://www.google.com/maps?q=" & coordenadas) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub btnRegistro_Click(sender As Object, e As EventArgs) Handles btnRegistro.Click
        Try
            ' Remote logs need PuedePedir; local ones are always allowed.
            If _equipo.EsRemoto AndAlso Not PuedePedir("Registro del equipo") Then Return
            Dim archivo = ServicioPantalla.NombreArchivo("Registro", _equipo, ".txt")
            If _equipo.EsRemoto Then
                Visor_Aviso("Trayendo el registro del equipo…")
                Await Task.Run(Sub() ServicioArchivosRemoto.TraerRegistro(_equipo, False, archivo))
                ActualizarRecientes()
                Visor_Aviso("Registro guardado en esta PC.")
            Else
                ' Locally, "logcat -d" dumps the device log and exits, and ServicioAdb writes the
                ' output into the file.
                Await Task.Run(Sub() ServicioAdb.GuardarSalida("-s " & _equipo.Serie & " logcat -d", archivo))
            End If
            MostrarSiCorresponde(archivo)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub btnReporte_Click(sender As Object, e As EventArgs) Handles btnReporte.Click
        Await CrearReporte()
    End Sub

    ''' <summary>Pide los datos del caso y genera el reporte de error del equipo.</summary>
    Private Async Function CrearReporte() As Task
        ' The temporary capture path; an empty value means there is nothing to delete in Finally.
        Dim temporal = ""
        Try
            If _equipo.EsRemoto AndAlso Not PuedePedir("Reporte de error") Then Return
            ' The installed applications are read first; the name of the first one, or an empty
            ' text, is offered as a default in the form.
            Dim aplicaciones = Await Task.Run(Function() ServicioEquipos.Aplicaciones(_equipo))
            Dim caso As DatosCaso
            Using ventana As New FrmReporte(_equipo.Modelo, Ajustes.Cliente, If(aplicaciones.FirstOrDefault()?.Nombre, ""))
                If ventana.ShowDialog(Me) <> DialogResult.OK Then Return
                caso = ventana.Caso
            End Using
            ' The client typed in the form is stored in Ajustes only when ServicioRemoto is not
            ' active.
            If Not ServicioRemoto.Actual.Activo Then Ajustes.Cliente = caso.Cliente
            UseWaitCursor = True
            If _equipo.EsRemoto Then
                ' Remotely, a screen capture is written to a temporary file and handed to the
                ' report. Locally, an empty path is passed.
                temporal = IO.Path.GetTempFileName()
                Await _visor.CapturarAsync(temporal)
            End If
            Dim archivo = Await Task.Run(Function() ServicioReporte.Generar(_equipo, caso, temporal))
            Mensajes.Exito(Me, "Reporte creado", "Envíenos el archivo que se mostrará seleccionado.")
            Mostrar(archivo)
        Catch ex As Exception
            Informar(ex)
        Finally
            UseWaitCursor = False
            ' The temporary capture is deleted whether the report succeeded or not.
            If temporal <> "" Then IO.File.Delete(temporal)
        End Try
    End Function

    ' ── Los botones físicos ─────────────────────────────────────────────────────────
    Private Async Sub btnEncender_Click(sender As Object, e As EventArgs) Handles btnEncender.Click
        ' 26 is mapped to "pantalla" by NombreRemoto's fallback when the device is remote.
        Await Tecla(26)
    End Sub

    Private Async Sub btnAtras_Click(sender As Object, e As EventArgs) Handles btnAtras.Click
        Await Tecla(4)
    End Sub

    Private Async Sub btnInicio_Click(sender As Object, e As EventArgs) Handles btnInicio.Click
        Await Tecla(3)
    End Sub

    Private Async Sub btnRecientes_Click(sender As Object, e As EventArgs) Handles btnRecientes.Click
        Await Tecla(187)
    End Sub

    Private Async Sub btnVolumenSubir_Click(sender As Object, e As EventArgs) Handles btnVolumenSubir.Click
        Await Tecla(24)
    End Sub

    Private Async Sub btnVolumenBajar_Click(sender As Object, e As EventArgs) Handles btnVolumenBajar.Click
        Await Tecla(25)
    End Sub

    ''' <summary>Manda una tecla al equipo: por el visor si es remoto, por adb si no.</summary>
    Private Async Function Tecla(codigo As Int32) As Task
        ' In view-only mode the physical buttons do nothing. Remotely, the key name is sent to the
        ' visor without waiting for an answer.
        If Preferencias.Actual.SoloVer Then Return
        If _equipo.EsRemoto Then
            _visor?.Boton(NombreRemoto(codigo))
            Return
        End If
        Try
            ' Locally, adb "shell input keyevent" runs on a worker thread; focus then goes back to
            ' scrcpy, because pressing the button took it away from the image.
            Await Task.Run(Function() ServicioAdb.Ejecutar("-s " & _equipo.Serie & " shell input keyevent " & CStr(codigo)))
            If _ventana <> IntPtr.Zero Then Ventanas.SetFocus(_ventana)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Function

    ' ── El modo ─────────────────────────────────────────────────────────────────────
    Private Async Sub btnControlar_Click(sender As Object, e As EventArgs) Handles btnControlar.Click
        Await CambiarModo(False)
    End Sub

    Private Async Sub btnSoloVer_Click(sender As Object, e As EventArgs) Handles btnSoloVer.Click
        Await CambiarModo(True)
    End Sub

    ''' <summary>Cambia entre Controlar y Solo ver, guarda la elección y, por cable o
    '''     Wi-Fi, vuelve a abrir la imagen en el modo nuevo.</summary>
    Private Async Function CambiarModo(soloVer As Boolean) As Task
        ' Ignored while busy, when the mode is already selected, or while recording, so a
        ' recording is never cut by a mode change.
        If _ocupado OrElse Preferencias.Actual.SoloVer = soloVer OrElse _video IsNot Nothing Then Return
        Preferencias.Actual.SoloVer = soloVer
        Try
            ' A failure to save is reported, but the mode still changes for this session.
            Preferencias.Actual.Guardar()
        Catch ex As Exception
            Informar(ex)
        End Try
        _modelo = _equipo.Modelo
        If soloVer Then _modelo &= " · solo ver"
        ActualizarModo()
        ' The visor switches mode in place; the scrcpy path reconnects so the new session opens in
        ' the new mode.
        If _equipo.EsRemoto Then
            _visor?.SoloVer(soloVer)
            Return
        End If
        _ocupado = True
        Try
            Await Desconectar()
            If IsDisposed Then Return
            Await Conectar(Nothing)
        Catch ex As Exception
            Informar(ex)
        Finally
            _ocupado = False
        End Try
    End Function

    ''' <summary>Deja el botón Grabar video según si la ventana está grabando o no;
    '''     mientras graba, corre el reloj de la grabación.</summary>
    Private Sub MarcarGrabacion()
        ' The only place that turns _video into the recording look of the button, the clock and
        ' the mode lock.
        Dim grabando = _video IsNot Nothing
        btnGrabar.Simbolo = If(grabando, Simbolo.Detener, Simbolo.Video)
        btnGrabar.Text = If(grabando, "Detener video", "Grabar video")
        btnGrabar.Estilo = If(grabando, EstiloOscuro.Peligro, EstiloOscuro.Herramienta)
        tipAyuda.SetToolTip(btnGrabar, If(grabando, "Detener la grabación", "Grabar video"))
        If grabando Then
            ' Started only if it is not already running, so repeated calls during one recording
            ' keep counting from its start.
            If Not _desdeGrabacion.IsRunning Then _desdeGrabacion.Start()
        Else
            _desdeGrabacion.Reset()
        End If
        ' Mientras se graba no se puede cambiar de modo.
        btnControlar.Enabled = Not grabando
        btnSoloVer.Enabled = Not grabando
        If pnlTitulo IsNot Nothing Then pnlTitulo.Invalidate()
        ' Recent files are reloaded so a new or finished video appears right away.
        ActualizarRecientes()
    End Sub

    Private Sub btnCompleta_Click(sender As Object, e As EventArgs) Handles btnCompleta.Click, btnMaximizar.Click
        AlternarCompleta()
    End Sub

    Private Sub AlternarCompleta()
        _maximizador.Alternar()
    End Sub

    Private Sub btnMinimizar_Click(sender As Object, e As EventArgs) Handles btnMinimizar.Click
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Close()
    End Sub

    Private Sub Barra_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlTitulo.MouseDown
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' Doble clic en la barra: ventana completa o vuelta, igual que cualquier app.
        If e.Clicks = 2 Then
            AlternarCompleta()
            Exit Sub
        End If

        ' Desde la barra se arrastra la ventana.
        If Not _maximizador.Activa Then
            ' Releasing the mouse capture first lets Windows run its own move loop for the
            ' WM_NCLBUTTONDOWN. In full-screen mode the window stays where it is.
            ' Without user32 (Mono) the calls throw, and the window just stays where it is.
            Try
                ReleaseCapture()
                SendMessage(Me.Handle, WM_NCLBUTTONDOWN, New IntPtr(HTCAPTION), IntPtr.Zero)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub FrmEquipo_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Durante la carga del formulario los botones todavía no existen.
        If btnCompleta Is Nothing Then Exit Sub
        ' Resize follows every full-screen toggle, so the button symbols and tooltips are updated
        ' here before the layout is redone.
        Dim completa = _maximizador.Activa
        btnCompleta.Simbolo = If(completa, Simbolo.Restaurar, Simbolo.Completa)
        tipAyuda.SetToolTip(btnCompleta, If(completa, "Reducir", "Pantalla completa"))
        If btnMaximizar IsNot Nothing Then
            btnMaximizar.Simbolo = If(completa, Simbolo.Restaurar, Simbolo.Cuadro)
            tipAyuda.SetToolTip(btnMaximizar, If(completa, "Restaurar", "Maximizar"))
        End If
        Acomodar()
    End Sub

    ' La ventana no tiene borde; el estilo de minimizar permite minimizarla desde la
    ' barra de tareas.
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.Style = cp.Style Or WS_MINIMIZEBOX
            Return cp
        End Get
    End Property

    ' Los bordes y esquinas de la ventana sin marco: el puntero cambia a doble flecha
    ' y se puede jalar para cambiar el tamaño.
    Private Function Borde(punto As Point) As Int32
        ' A 6-pixel band on each side. The top and bottom rows are checked first, so corners win
        ' over side edges. For example, (3, 3) gives the top-left value 13, a point 3 pixels from
        ' the left halfway down gives 10, and an inner point gives 0, which WndProc leaves alone.
        Const tamano = 6
        Dim izquierda As Boolean = punto.X < tamano
        Dim derecha As Boolean = punto.X >= ClientSize.Width - tamano
        If punto.Y < tamano Then Return If(izquierda, 13, If(derecha, 14, 12))
        If punto.Y >= ClientSize.Height - tamano Then Return If(izquierda, 16, If(derecha, 17, 15))
        If izquierda Then Return 10
        If derecha Then Return 11
        Return 0
    End Function

    ' La ventana de scrcpy sigue el tamaño del panel del video.
    Private Sub pnlVideo_Resize(sender As Object, e As EventArgs) Handles pnlVideo.Resize
        ' Skipped while connecting, because Conectar sizes the window itself right after embedding
        ' it.
        If _ventana = IntPtr.Zero OrElse _ocupado Then Exit Sub
        Ventanas.Ajustar(_ventana, pnlVideo.ClientSize.Width, pnlVideo.ClientSize.Height)
    End Sub

    ' ── Los relojes ───────────────────────────────────────────────────────────────
    ' Cada segundo se repinta la barra y se apaga el aviso vencido; cada cinco, se
    ' vuelven a leer los archivos recientes.
    Private Sub tmrTiempo_Tick(sender As Object, e As EventArgs) Handles tmrTiempo.Tick
        ' The repaint each second keeps the connection and recording clocks in the title current.
        If pnlTitulo IsNot Nothing Then pnlTitulo.Invalidate()
        If Not _aviso = "" AndAlso _desdeAviso.ElapsedMilliseconds >= 6000 Then
            _aviso = ""
            pnlEscena.Invalidate()
        End If
        _tics += 1
        If _tics >= 5 Then
            _tics = 0
            ActualizarRecientes()
        End If
    End Sub

    Private Async Sub tmrVigilar_Tick(sender As Object, e As EventArgs) Handles tmrVigilar.Tick
        ' Acts only after the scrcpy process has exited. Remote windows have no session, so they
        ' return at once.
        If _sesion Is Nothing OrElse Not _sesion.Proceso.HasExited Then Return
        _ventana = IntPtr.Zero
        _video = Nothing
        MarcarGrabacion()
        lblMensaje.Text = "El equipo se desconectó. Cierre esta ventana y vuelva a abrirla."
        lblMensaje.Visible = True
        ' Desconectar also stops tmrVigilar, so this message is shown only once.
        Await Desconectar()
    End Sub

    ' ── La geometría ──────────────────────────────────────────────────────────────
    ' Todas las medidas están en unidades de 96 puntos por pulgada; la escala la da
    ' la altura de la barra, que mide 60 en esas unidades.
    Private ReadOnly Property Escala() As Single
        Get
            ' The title bar measures 60 units at 96 dpi. At 144 dpi the Dpi scaling makes it 90
            ' pixels tall, which gives 1.5.
            Return pnlTitulo.Height / 60
        End Get
    End Property

    Private Sub SinParpadeo()
        ' DoubleBuffered is a protected property, so reflection turns it on for the three panels
        ' that are painted by hand.
        Dim doble As PropertyInfo =
            GetType(Windows.Forms.Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each panel As Windows.Forms.Control In {pnlTitulo, pnlEscena, pnlLateral}
            doble.SetValue(panel, True, Nothing)
        Next
    End Sub

    ''' <summary>Da a los botones dibujados el fondo de la caja donde están.</summary>
    Private Sub VestirBotones()
        ' Matches the fill of the side boxes drawn in pnlLateral_Paint; the mode buttons use the
        ' darker fill of their sunken strip.
        Dim cavidad = Color.FromArgb(28, 38, 44) ' el fondo de las cajas del lateral
        For Each boton As BotonOscuro In {btnCapturar, btnGrabar, btnRegistro, btnReporte, btnArchivos, btnInstalar, btnAbrirCarpeta, btnUbicacion}
            boton.Fondo = cavidad
        Next
        ' Los botones del modo van sobre su franja hundida, más oscura.
        btnControlar.Fondo = Color.FromArgb(17, 24, 28)
        btnSoloVer.Fondo = Color.FromArgb(17, 24, 28)
    End Sub

    Private Sub Acomodar()
        ' Before the bar has a height the scale would be zero, and no layout is attempted.
        If pnlTitulo Is Nothing OrElse pnlTitulo.Height <= 0 Then Exit Sub
        Dim esc = Escala
        If esc <= 0 Then Exit Sub
        AcomodarEncabezado(esc)
        AcomodarEscena(esc)
        AcomodarLateral(esc)
        pnlTitulo.Invalidate()
        pnlEscena.Invalidate()
        pnlLateral.Invalidate()
    End Sub

    ''' <summary>Los lugares de la barra: a la izquierda, el botón para volver al
    '''     listado; a la derecha, el botón de pantalla completa y los tres botones de
    '''     la ventana.</summary>
    Private Sub AcomodarEncabezado(esc As Single)
        Dim alturaBarra = pnlTitulo.Height
        ' Los botones de la ventana, apretados a la orilla derecha.
        Dim anchoBoton = CInt(46 * esc)
        btnCerrar.SetBounds(pnlTitulo.Width - anchoBoton, 0, anchoBoton, alturaBarra)
        btnMaximizar.SetBounds(btnCerrar.Left - anchoBoton, 0, anchoBoton, alturaBarra)
        btnMinimizar.SetBounds(btnMaximizar.Left - anchoBoton, 0, anchoBoton, alturaBarra)
        ' El botón volver.
        btnVolver.SetBounds(CInt(16 * esc), CInt(12 * esc), btnVolver.AnchoIdeal, CInt(36 * esc))
        ' El botón de pantalla completa, con el ancho que pide su texto.
        btnCompleta.Width = btnCompleta.AnchoIdeal
        ' Placed 10 units to the left of the minimize button, with the width its text asks for.
        btnCompleta.SetBounds(btnMinimizar.Left - CInt(10 * esc) - btnCompleta.Width,
                              CInt(12 * esc), btnCompleta.Width, CInt(36 * esc))
    End Sub

    ''' <summary>La escena: el marco con el video, centrado y reducido si no cabe, y
    '''     debajo los dos grupos de botones físicos; más abajo, las pistas.</summary>
    Private Sub AcomodarEscena(esc As Single)
        ' altoBajoMarco is the vertical space kept below the frame for the buttons: 14 + 46 + 8 + 18
        ' = 86 units at scale 1.
        Dim alturaBotones = CInt(46 * esc)
        Dim altoBajoMarco = CInt(14 * esc) + alturaBotones + CInt(8 * esc) + CInt(18 * esc)
        Dim anchoMarcoNativo = CInt(348 * esc)
        Dim altoMarcoNativo = CInt(604 * esc)

        ' El marco, centrado en el espacio que dejan los botones de abajo.
        Dim altoDisponible = Math.Max(CInt(80 * esc), pnlEscena.Height - CInt(32 * esc) - altoBajoMarco)
        Dim anchoDisponible = Math.Max(CInt(80 * esc), pnlEscena.Width - CInt(32 * esc))
        Dim escalaMarco = Math.Min(1.0F, Math.Min(altoDisponible / CSng(altoMarcoNativo), anchoDisponible / CSng(anchoMarcoNativo)))
        Dim anchoMarco = CInt(anchoMarcoNativo * escalaMarco)
        Dim altoMarco = CInt(altoMarcoNativo * escalaMarco)
        Dim xMarco = Math.Max(0, (pnlEscena.Width - anchoMarco) \ 2)
        ' Frame and buttons are centered together vertically, never closer than 8 units to the
        ' top. For example, (772 − (604 + 86)) \ 2 = 41.
        Dim yMarco = Math.Max(CInt(8 * esc), (pnlEscena.Height - (altoMarco + altoBajoMarco)) \ 2)
        pnlMarco.SetBounds(xMarco, yMarco, anchoMarco, altoMarco)

        ' El video dentro del marco, dejando su orilla.
        Dim grosor = Math.Max(1, CInt(2 * esc * escalaMarco))
        pnlVideo.SetBounds(grosor, grosor, Math.Max(1, anchoMarco - grosor * 2), Math.Max(1, altoMarco - grosor * 2))

        ' Los dos grupos de botones físicos, centrados debajo del marco.
        Dim anchoGrupo1 = AcomodarGrupo(New BotonOscuro() {btnAtras, btnInicio, btnRecientes}, esc)
        Dim anchoGrupo2 = AcomodarGrupo(New BotonOscuro() {btnEncender, btnVolumenBajar, btnVolumenSubir}, esc)
        yMarco += altoMarco + CInt(14 * esc)
        Dim xGrupos = Math.Max(0, (pnlEscena.Width - (anchoGrupo1 + CInt(10 * esc) + anchoGrupo2)) \ 2)
        pnlGrupo1.SetBounds(xGrupos, yMarco, anchoGrupo1, alturaBotones)
        pnlGrupo2.SetBounds(xGrupos + anchoGrupo1 + CInt(10 * esc), yMarco, anchoGrupo2, alturaBotones)

        ' The hint line sits 8 units below the buttons.
        _yPistas = yMarco + alturaBotones + CInt(8 * esc)
    End Sub

    ''' <summary>Acomoda los botones del grupo según sus anchos ideales y regresa el
    '''     ancho del grupo completo.</summary>
    Private Function AcomodarGrupo(botones() As BotonOscuro, esc As Single) As Int32
        ' At scale 1 with widths 72, 74 and 100, the running x goes 4, 78, 154, 256; the group
        ' width is 256 − 2 + 4 = 258.
        Dim x = CInt(4 * esc)
        Dim arriba = CInt(4 * esc)
        Dim altoBoton = CInt(36 * esc)
        For Each boton In botones
            Dim ancho = boton.AnchoIdeal
            boton.SetBounds(x, arriba, ancho, altoBoton)
            x += ancho + CInt(2 * esc)
        Next
        Return x - CInt(2 * esc) + CInt(4 * esc)
    End Function

    ''' <summary>Las cuatro cajas del lateral: herramientas, modo, equipo y lo
    '''     guardado; la última ocupa lo que sobra. Dentro, los botones de las
    '''     herramientas en dos columnas, los dos botones del modo y el de abrir la
    '''     carpeta.</summary>
    Private Sub AcomodarLateral(esc As Single)
        ' At scale 1 the tools box is 39 + 40×3 + 8×2 + 14 = 189 tall locally and 39 + 36×4 + 6×3
        ' + 14 = 215 remotely. The mode box is 135, the device box 243, and the saved-files box
        ' takes what is left, never less than zero, with 9-unit gaps between boxes.
        Dim margen = CInt(16 * esc)
        Dim ancho = Math.Max(CInt(120 * esc), pnlLateral.ClientSize.Width - margen * 2)
        Dim separacion = CInt(9 * esc)
        Dim y = margen
        ' El equipo remoto tiene una herramienta más (Ubicación): cuatro filas de
        ' botones algo más bajos en lugar de tres.
        Dim esRemoto = _equipo IsNot Nothing AndAlso _equipo.EsRemoto
        Dim filas As Int32 = If(esRemoto, 4, 3)
        Dim altoBoton = If(esRemoto, 36, 40)
        Dim sepBotones = If(esRemoto, 6, 8)
        _rcHerramientas = New Rectangle(margen, y, ancho, CInt((39 + altoBoton * filas + sepBotones * (filas - 1) + 14) * esc))
        y += _rcHerramientas.Height + separacion
        _rcModo = New Rectangle(margen, y, ancho, CInt(135 * esc))
        y += _rcModo.Height + separacion
        _rcEquipo = New Rectangle(margen, y, ancho, CInt(243 * esc))
        y += _rcEquipo.Height + separacion
        _rcGuardado = New Rectangle(margen, y, ancho, Math.Max(0, pnlLateral.ClientSize.Height - margen - y))

        ' Los botones de las herramientas: dos columnas.
        Dim relleno = CInt(14 * esc)
        Dim x = _rcHerramientas.Left + relleno
        Dim yBtns = _rcHerramientas.Top + relleno + CInt(25 * esc)
        ' Two columns with an 8-unit gap. With the 376-wide side panel at scale 1: ancho = 344, so
        ' each button is (344 − 28 − 8) \ 2 = 154, the designer width.
        Dim anchoBoton = (_rcHerramientas.Width - relleno * 2 - CInt(8 * esc)) \ 2
        Dim altoBtns = CInt(altoBoton * esc)

        ' El botón de ubicación solo existe para el equipo remoto.
        btnUbicacion.Visible = esRemoto
        Dim orden = If(esRemoto,
                       New BotonOscuro() {btnCapturar, btnGrabar, btnRegistro, btnReporte, btnArchivos, btnInstalar, btnUbicacion},
                       New BotonOscuro() {btnCapturar, btnGrabar, btnRegistro, btnReporte, btnArchivos, btnInstalar})

        ' Todos los botones de herramientas llevan la misma letra: la más grande que
        ' les quepa a todos.
        Dim letraBoton = TamanoDeHerramientas(orden, anchoBoton, esc)
        For i = 0 To orden.Length - 1
            orden(i).LetraFija = letraBoton
            ' i Mod 2 picks the column and i \ 2 the row; Ubicación, at index 6, lands alone at
            ' the start of the fourth row.
            orden(i).SetBounds(x + (i Mod 2) * (anchoBoton + CInt(8 * esc)),
                               yBtns + (i \ 2) * (altoBtns + CInt(sepBotones * esc)), anchoBoton, altoBtns)
        Next

        ' Los dos botones del modo, uno al lado del otro.
        Dim anchoSeg = (_rcModo.Width - relleno * 2 - CInt(6 * esc)) \ 2
        Dim ySeg = _rcModo.Top + relleno + CInt(25 * esc) + CInt(3 * esc)
        btnControlar.SetBounds(x + CInt(3 * esc), ySeg, anchoSeg, CInt(32 * esc))
        btnSoloVer.SetBounds(btnControlar.Right + CInt(2 * esc), ySeg, anchoSeg, CInt(32 * esc))

        ' El enlace para abrir la carpeta, arriba a la derecha de la caja de lo guardado.
        btnAbrirCarpeta.Width = btnAbrirCarpeta.AnchoIdeal
        ' Aligned with the right padding of the saved-files box, just above its title line.
        btnAbrirCarpeta.SetBounds(_rcGuardado.Right - relleno - btnAbrirCarpeta.Width,
                                  _rcGuardado.Top + relleno - CInt(2 * esc), btnAbrirCarpeta.Width, CInt(18 * esc))
    End Sub

    ''' <summary>La letra más grande que les cabe a todos los botones a la vez, en
    '''     unidades de 96 puntos por pulgada; 10.5 como mínimo.</summary>
    Private Function TamanoDeHerramientas(botones() As BotonOscuro, anchoBoton As Int32, esc As Single) As Single
        ' Tries sizes from largest to smallest and keeps the first one at which every label, bold,
        ' plus 40 units of padding fits the button width in 96-dpi units. If none fits, 10.5 is
        ' still returned.
        Dim tamanoElegido As Single = 10.5
        Dim anchoBtn = anchoBoton / Math.Max(0.01F, esc)
        Const relleno = 40 ' el margen interior más el símbolo
        Using g = CreateGraphics()
            Dibujo.Preparar(g)
            For Each tamano In {12.5F, 12.25F, 12.0F, 11.75F, 11.5F, 11.25F, 11.0F, 10.5F}
                Dim cabe = True
                For Each boton In botones
                    If relleno + AnchoLetra(g, esc, boton.Text, tamano, 600) > anchoBtn Then cabe = False : Exit For
                Next
                If cabe Then tamanoElegido = tamano : Exit For
            Next
        End Using
        Return tamanoElegido
    End Function

    ' ── Las medidas y su impresión ───────────────────────────────────────────────
    Private Shared Function En96(rect As Rectangle, esc As Single) As RectangleF
        ' The paint handlers work in 96-dpi units, so the pixel rectangles from the layout are
        ' divided by the scale.
        If esc <= 0 Then esc = 1
        Return New RectangleF(rect.X / esc, rect.Y / esc, rect.Width / esc, rect.Height / esc)
    End Function

    ''' <summary>Una caja redondeada; sin orilla cuando la línea es transparente.</summary>
    Private Shared Sub CajaRedonda(g As Graphics, r As RectangleF, relleno As Color, linea As Color, radio As Single)
        ' Four quarter arcs of diameter twice the radius, clockwise from the top-left corner,
        ' closed into one outline.
        Dim c As Single = radio * 2
        Using camino As New GraphicsPath()
            camino.AddArc(r.X, r.Y, c, c, 180, 90)
            camino.AddArc(r.Right - c, r.Y, c, c, 270, 90)
            camino.AddArc(r.Right - c, r.Bottom - c, c, c, 0, 90)
            camino.AddArc(r.X, r.Bottom - c, c, c, 90, 90)
            camino.CloseFigure()
            Using cepillo As New SolidBrush(relleno)
                g.FillPath(cepillo, camino)
            End Using
            If linea.A > 0 Then
                Using pluma As New Pen(linea, 1)
                    g.DrawPath(pluma, camino)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The size is given in 96-dpi units and turned into pixels here, because TextRenderer works in
    ''' pixels.
    ''' </summary>
    Private Shared Function FuenteDe(tamano As Single, peso As Int32, esc As Single) As Font
        If esc <= 0 Then esc = 1
        Return Dibujo.Fuente(tamano * esc, peso, "Segoe UI")
    End Function

    ''' <summary>
    ''' The pixel width is divided back by the scale, giving 96-dpi units. NoPadding keeps the
    ''' measurement equal to the drawn text, so widths added up in LetraEspaciada and the hints line
    ''' up.
    ''' </summary>
    Private Shared Function AnchoLetra(g As Graphics, esc As Single, texto As String, tamano As Single, peso As Int32) As Single
        Dim fuente = FuenteDe(tamano, peso, esc)
        Return TextRenderer.MeasureText(g, texto, fuente, New Size(4096, 4096), _
                                        TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width / _
                                        Math.Max(0.01F, esc)
    End Function

    ''' <summary>Imprime un texto en unidades de 96 puntos por pulgada, centrado
    '''     verticalmente en <paramref name="centro"/>; con un ancho, lo recorta con
    '''     puntos suspensivos. Usa TextRenderer para una letra nítida.</summary>
    Private Shared Sub Letra(g As Graphics, esc As Single, texto As String,
                             tamano As Single, peso As Int32, tinta As Color,
                             x As Single, centro As Single,
                             Optional ancho As Single = 0,
                             Optional alineacion As StringAlignment = StringAlignment.Near)
        If esc <= 0 Then esc = 1
        Dim fuente = FuenteDe(tamano, peso, esc)
        ' The box is one line tall plus 2 pixels, centered on centro. Without a width it is 4000
        ' pixels wide and no ellipsis is added.
        Dim altoCaja = CInt(Math.Ceiling(Dibujo.AltoLinea(fuente))) + 2
        Dim area As New Rectangle(CInt(x * esc), CInt(centro * esc) - altoCaja \ 2,
                                  If(ancho > 0, Math.Max(4, CInt(ancho * esc)), 4000), altoCaja)
        Dim banderas = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or
                       TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
        Select Case alineacion
            Case StringAlignment.Center : banderas = banderas Or TextFormatFlags.HorizontalCenter
            Case StringAlignment.Far : banderas = banderas Or TextFormatFlags.Right
            Case Else : banderas = banderas Or TextFormatFlags.Left
        End Select
        If ancho > 0 Then banderas = banderas Or TextFormatFlags.EndEllipsis
        TextRenderer.DrawText(g, texto, fuente, area, tinta, banderas)
    End Sub

    ''' <summary>Imprime un texto letra por letra, con una separación extra entre
    '''     letras (en los títulos de caja).</summary>
    Private Shared Sub LetraEspaciada(g As Graphics, esc As Single, texto As String,
                                      tamano As Single, peso As Int32, tinta As Color,
                                      x As Single, centro As Single, espacio As Single)
        ' Each character is drawn on its own and the pen advances by its measured width plus
        ' espacio; the box titles use 0.8.
        Dim xActual = x
        For Each l As Char In texto
            Dim s = l.ToString()
            Letra(g, esc, s, tamano, peso, tinta, xActual, centro)
            xActual += AnchoLetra(g, esc, s, tamano, peso) + espacio
        Next
    End Sub

    ' ── La barra: el equipo con el que se trabaja y el estado de la conexión ─────
    Private Sub pnlTitulo_Paint(sender As Object, e As PaintEventArgs) Handles pnlTitulo.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dim esc = Dibujo.Preparar(g)

        ' Positions are in units of the 60-tall bar. The divider goes 16 units to the right of the
        ' back button, from 15 to 45.
        Dim xActual = btnVolver.Right / esc + 16
        Using pluma As New Pen(Color.FromArgb(64, 255, 255, 255))
            g.DrawLine(pluma, xActual, 15F, xActual, 45F)
        End Using
        xActual += 16

        ' El teléfono blanco en su caja redondeada.
        Dim cajaTelefono = New RectangleF(xActual, 12, 36, 36)
        CajaRedonda(g, cajaTelefono, Color.FromArgb(41, 255, 255, 255), Color.FromArgb(41, 255, 255, 255), 9)
        Dim estadoTel = g.Save()
        g.TranslateTransform(xActual + 8, 20)
        g.ScaleTransform(10.0F / 12.0F, 10.0F / 12.0F)
        Dibujo.Pintar(g, Simbolo.Telefono, 0, 0, Color.White)
        g.Restore(estadoTel)
        xActual += 47

        ' El modelo y, a su lado, la vía de conexión.
        Dim anchoLibre = Math.Max(120.0F, btnCompleta.Left / esc - 16)
        Dim anchoModelo = AnchoLetra(g, esc, _modelo, 15, 600)
        Letra(g, esc, _modelo, 15, 600, Color.White, xActual, 21, anchoLibre - xActual, StringAlignment.Near)
        ' The connection label follows the full, uncut width of the model plus 8 units; finModelo
        ' is where it ends.
        Dim finModelo = DibujarVia(g, esc, xActual + anchoModelo + 8, 12)

        ' El subtítulo: el nombre o la serie del equipo y el cliente, en gris.
        Letra(g, esc, _subtitulo, 12, 400, Color.FromArgb(235, 255, 255, 255),
              xActual, 43, anchoLibre - xActual, StringAlignment.Near)
        Dim anchoSubtitulo = AnchoLetra(g, esc, _subtitulo, 12, 400)

        ' El estado de la conexión.
        Dim conexion As String
        ' Priority: no image, then another controller, then view-only, then control. For example,
        ' after 1 h 5 min 3 s in control it reads "Usted controla · 01:05:03".
        If _ventana = IntPtr.Zero AndAlso Not _videoRemoto Then
            conexion = If(_ocupado, "Conectando…", "Sin conexión")
        ElseIf _controlaOtro <> "" Then
            conexion = "Solo ver · controla " & _controlaOtro
        ElseIf Preferencias.Actual.SoloVer Then
            conexion = "Solo ver · " & Tiempo(_desdeConexion.Elapsed)
        Else
            conexion = "Usted controla · " & Tiempo(_desdeConexion.Elapsed)
        End If

        ' Chips start 16 units after the wider of the model line and the subtitle, and are drawn
        ' only if they start at least 90 units left of the full-screen button. The recording chip
        ' follows 10 units later.
        Dim xEstado = Math.Max(finModelo, xActual + anchoSubtitulo) + 16
        If xEstado < btnCompleta.Left / esc - 90 Then
            xEstado = DibujarChip(g, esc, xEstado, conexion, Color.FromArgb(46, 0, 0, 0),
                                  Color.FromArgb(95, 212, 126), Color.White)
            If _video IsNot Nothing Then DibujarChip(g, esc, xEstado + 10, _
                                                     "Grabando video · " + Tiempo(_desdeGrabacion.Elapsed),
                                                     Dibujo.Rojo, Color.White, Color.White)
        End If

        g.Restore(estado)
    End Sub

    ''' <summary>Una píldora de estado con su piloto a la izquierda; regresa la x donde
    '''     acaba.</summary>
    Private Function DibujarChip(g As Graphics, esc As Single, x As Single, texto As String,
                                 rellenoChip As Color, punto As Color, tinta As Color) As Single
        ' 28 units for the padding and the dot, plus the text, plus 12. The 8-unit dot at y 26 is
        ' vertically centered in the 30-tall pill that starts at 15.
        Dim ancho = 28 + AnchoLetra(g, esc, texto, 12.5, 600) + 12
        Dim r As New RectangleF(x, 15, ancho, 30)
        CajaRedonda(g, r, rellenoChip, rellenoChip, 15)
        Using cepillo As New SolidBrush(punto)
            g.FillEllipse(cepillo, x + 12, 26, 8, 8)
        End Using
        Letra(g, esc, texto, 12.5, 600, tinta, x + 28, 30, ancho - 34, StringAlignment.Near)
        Return x + ancho
    End Function

    ''' <summary>La etiqueta de la vía de conexión: USB, Wi-Fi o remoto; regresa la x
    '''     donde acaba.</summary>
    Private Function DibujarVia(g As Graphics, esc As Single, x As Single, y As Single) As Single
        ' Remote takes precedence over Wi-Fi, and anything else is shown as USB.
        Dim texto = If(_equipo.EsRemoto, "REMOTO", If(_equipo.EsWifi, "WI-FI", "USB"))
        Dim signo = If(_equipo.EsRemoto, Simbolo.Web, If(_equipo.EsWifi, Simbolo.Wifi, Simbolo.Usb))
        Dim ancho = 24 + AnchoLetra(g, esc, texto, 11, 600) + 8
        Dim caja As New RectangleF(x, y, ancho, 19)
        CajaRedonda(g, caja, Color.FromArgb(46, 255, 255, 255), Color.FromArgb(46, 255, 255, 255), 5)
        Dim estado = g.Save()
        g.TranslateTransform(x + 6, y + 3)
        g.ScaleTransform(26.0F / 48.0F, 26.0F / 48.0F)
        Dibujo.Pintar(g, signo, 0, 0, Color.White)
        g.Restore(estado)
        Letra(g, esc, texto, 11, 600, Color.White, x + 24, y + 9.5F, 0, StringAlignment.Near)
        Return x + ancho
    End Function

    ' ── Debajo de los botones: las pistas de uso o el aviso vigente ─────────────
    Private Sub pnlEscena_Paint(sender As Object, e As PaintEventArgs) Handles pnlEscena.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dim esc = Dibujo.Preparar(g)

        ' While a notice is active it replaces the hints, centered across the whole scene.
        If Not _aviso = "" Then
            Dim ancho = pnlEscena.Width / esc
            Letra(g, esc, _aviso, 13, 600, Color.FromArgb(255, 199, 102), 0, _yPistas / esc + 9, ancho, StringAlignment.Center)
            g.Restore(estado)
            Exit Sub
        End If

        ' Each hint is a bold gesture followed by its regular action. The whole row is measured
        ' first so it can be centered, with 16 units between pairs.
        Dim gestos = {"Clic", "Arrastrar", "Clic derecho", "Teclado de la PC"}
        Dim acciones = {" tocar", " deslizar", " atrás", " escribe en el equipo"}
        Dim separador As Single = 16 ' entre los gestos
        Dim anchoTotal As Single = 0
        For i = 0 To gestos.Length - 1
            anchoTotal += AnchoLetra(g, esc, gestos(i), 12, 600) + AnchoLetra(g, esc, acciones(i), 12, 400)
            If i < gestos.Length - 1 Then anchoTotal += separador
        Next
        Dim xActual = Math.Max(0.0F, (pnlEscena.Width / esc - anchoTotal) / 2)
        Dim centro = _yPistas / esc + 9
        For i = 0 To gestos.Length - 1
            Letra(g, esc, gestos(i), 12, 600, Color.FromArgb(219, 229, 234), xActual, centro)
            xActual += AnchoLetra(g, esc, gestos(i), 12, 600)
            Letra(g, esc, acciones(i), 12, 400, Color.FromArgb(158, 176, 186), xActual, centro)
            xActual += AnchoLetra(g, esc, acciones(i), 12, 400) + separador
        Next
        g.Restore(estado)
    End Sub

    ' ── La columna lateral ────────────────────────────────────────────────────────
    Private Sub pnlLateral_Paint(sender As Object, e As PaintEventArgs) Handles pnlLateral.Paint
        ' Antes del primer acomodo no hay cajas que dibujar.
        If _rcHerramientas.Width <= 0 OrElse _rcHerramientas.Height <= 0 Then Exit Sub
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dim esc = Dibujo.Preparar(g)

        ' Una raya sutil separa el lateral de la escena.
        Using pluma As New Pen(Color.FromArgb(36, 48, 56))
            g.DrawLine(pluma, 0.5F, 0, 0.5F, pnlLateral.Height / esc)
        End Using
        Dim rHerramientas = En96(_rcHerramientas, esc)
        Dim rModo = En96(_rcModo, esc)
        Dim rEquipo = En96(_rcEquipo, esc)
        Dim rGuardado = En96(_rcGuardado, esc)
        ' Las cajas, un poco más claras que el fondo, con una orilla tenue.
        For Each r In {rHerramientas, rModo, rEquipo, rGuardado}
            ' The half-unit inset keeps the one-unit outline inside the box.
            Dim en As New RectangleF(r.X + 0.5F, r.Y + 0.5F, r.Width - 1, r.Height - 1)
            CajaRedonda(g, en, Color.FromArgb(28, 38, 44), Color.FromArgb(42, 55, 64), 12)
        Next

        ' La franja hundida debajo de los dos botones del modo.
        Dim hundido As New RectangleF(btnControlar.Left / esc - 3, btnControlar.Top / esc - 3,
                                      (btnSoloVer.Right - btnControlar.Left) / esc + 6, btnControlar.Height / esc + 6)
        CajaRedonda(g, hundido, Color.FromArgb(17, 24, 28), Color.FromArgb(17, 24, 28), 9)
        TituloCaja(g, esc, rHerramientas, "HERRAMIENTAS", "")
        TituloCaja(g, esc, rModo, "MODO", "también en Configurar › Equipo")
        TituloCaja(g, esc, rEquipo, "EQUIPO", TextoBateria())
        TituloCaja(g, esc, rGuardado, "GUARDADO EN ESTA PC", "")

        ' La nota del modo: cómo encender la pantalla del equipo.
        Parrafo(g, esc, If(_equipo.EsRemoto,
                            "El botón Pantalla enciende la pantalla del equipo si está apagada.",
                            "Por Wi-Fi o remoto, un clic sobre la imagen enciende la pantalla del equipo."),
                    12, 400, Color.FromArgb(167, 186, 196), rModo.X + 14, rModo.Bottom - 50, rModo.Width - 28, 18)

        PintarDatos(g, esc)
        PintarRecientes(g, esc)

        g.Restore(estado)
    End Sub

    ''' <summary>El título espaciado de una caja y, a la derecha, un texto opcional
    '''     (la batería, en verde, para EQUIPO).</summary>
    Private Sub TituloCaja(g As Graphics, esc As Single, marco As RectangleF, texto As String, derecha As String)
        Dim xTexto = marco.X + 14
        Dim centro = marco.Y + 21
        LetraEspaciada(g, esc, texto, 11.5, 600, Color.FromArgb(167, 186, 196), xTexto, centro, 0.8)
        If Not derecha = "" Then
            ' Only the EQUIPO title gets its right text in larger bold green; the others use the
            ' title gray.
            Dim esEquipo = texto = "EQUIPO"
            Letra(g, esc, derecha, If(esEquipo, 12, 11.5), If(esEquipo, 600, 400),
                  If(esEquipo, Color.FromArgb(140, 226, 164), Color.FromArgb(167, 186, 196)),
                  xTexto, centro, marco.Width - 28, StringAlignment.Far)
        End If
    End Sub

    ''' <summary>Un dato del equipo: su etiqueta en gris y su valor debajo.</summary>
    Private Shared Sub Dato(g As Graphics, esc As Single, x As Single, y As Single, ancho As Single, etiqueta As String, valor As String)
        Letra(g, esc, etiqueta, 12, 400, Color.FromArgb(167, 186, 196), x, y + 7, ancho, StringAlignment.Near)
        Letra(g, esc, valor, 13.5, 600, Color.FromArgb(238, 244, 247), x, y + 24, ancho, StringAlignment.Near)
    End Sub

    ''' <summary>Los datos del equipo, en dos columnas.</summary>
    Private Sub PintarDatos(g As Graphics, esc As Single)
        ' Two columns 165 units apart, each 151 wide, with rows every 42 units. The build line in
        ' the last row spans the whole box.
        Dim marco = En96(_rcEquipo, esc)
        Dim xPrimera = marco.X + 14
        Dim xSegunda = xPrimera + 165
        Dim anchoColumna = 151 ' el ancho de cada columna
        Dim yFila = marco.Y + 39
        Dato(g, esc, xPrimera, yFila, anchoColumna, "Modelo", Valor(_equipo.Modelo))
        Dato(g, esc, xSegunda, yFila, anchoColumna, "Android", Valor(_equipo.Android))
        yFila += 42
        Dato(g, esc, xPrimera, yFila, anchoColumna, "Red Wi-Fi", Valor(_equipo.Red))
        Dato(g, esc, xSegunda, yFila, anchoColumna, "Dirección IP", Valor(_equipo.Ip))
        yFila += 42
        Dato(g, esc, xPrimera, yFila, anchoColumna, "Espacio libre", Espacio())
        Dato(g, esc, xSegunda, yFila, anchoColumna, "Video", If(_equipo.EsRemoto, "Por internet", TextoVideo()))
        yFila += 42
        Dato(g, esc, xPrimera, yFila, marco.Width - 28, "Compilación", Valor(_equipo.Compilacion))
    End Sub

    ''' <summary>Los archivos recientes que caben en la caja de lo guardado.</summary>
    Private Sub PintarRecientes(g As Graphics, esc As Single)
        ' Rows are 31 units tall, starting 36 units below the top of the box.
        Dim marco = En96(_rcGuardado, esc)
        Dim xTexto = marco.X + 14
        Dim anchoTitulo = Math.Max(40.0F, marco.Width - 28)
        Dim renglón = marco.Y + 36

        If _recientes.Count = 0 Then
            ' In an empty list, the placeholder is drawn only if the box is at least 60 units
            ' tall.
            If marco.Height < 60 Then Exit Sub
            Letra(g, esc, "Todavía no hay capturas, videos ni registros.",
                  12, 400, Color.FromArgb(167, 186, 196), xTexto, renglón + 8, anchoTitulo, StringAlignment.Near)
            Exit Sub
        End If

        ' As many rows as fit: a 140-unit box gives floor((140 − 40) / 31) = 3.
        ' ActualizarRecientes never supplies more than three.
        Dim visibles = Math.Min(_recientes.Count, Math.Max(0, CInt(Math.Floor((marco.Height - 36 - 4) / 31))))
        For i = 0 To visibles - 1
            Dim r = _recientes(i)
            Dim centroFila = renglón + 15.5
            Dim estado = g.Save()
            g.TranslateTransform(xTexto, centroFila - 8)
            g.ScaleTransform(16.0F / 24.0F, 16.0F / 24.0F)
            Dibujo.Pintar(g, SimboloDe(r.Ruta), 0, 0, Color.FromArgb(167, 186, 196))
            g.Restore(estado)
            ' El nombre en blanco a la izquierda y la hora en gris a la derecha.
            Dim hora = If(r.Ruta = _video, "grabando…", r.Hora)
            Dim anchoHora = AnchoLetra(g, esc, hora, 12.5, 400) + 4
            Letra(g, esc, IO.Path.GetFileName(r.Ruta), 12.5, 400, Color.FromArgb(238, 244, 247),
                  xTexto + 26, centroFila, Math.Max(20, anchoTitulo - 26 - anchoHora), StringAlignment.Near)
            Letra(g, esc, hora, 12.5, 400, Color.FromArgb(167, 186, 196),
                  xTexto + anchoTitulo - anchoHora, centroFila, anchoHora, StringAlignment.Far)
            If i < visibles - 1 Then
                Using pluma As New Pen(Color.FromArgb(38, 50, 58))
                    g.DrawLine(pluma, xTexto, renglón + 30, xTexto + anchoTitulo, renglón + 30)
                End Using
            End If
            renglón += 31
        Next
    End Sub

    ''' <summary>El símbolo de una ruta según su extensión.</summary>
    Private Shared Function SimboloDe(ruta As String) As Simbolo
        ' The extension is compared in lower case, so ".PNG" and ".png" get the same symbol.
        Select Case IO.Path.GetExtension(ruta).ToLowerInvariant
            Case ".mp4", ".mkv", ".avi" : Return Simbolo.Video
            Case ".png", ".jpg", ".jpeg", ".bmp" : Return Simbolo.Imagen
            Case ".txt", ".log" : Return Simbolo.Registro
            Case Else : Return Simbolo.Archivo
        End Select
    End Function

    ''' <summary>Imprime un texto partido en renglones palabra por palabra dentro del
    '''     ancho dado; regresa el alto que ocupó.</summary>
    Private Shared Function Parrafo(g As Graphics, esc As Single, texto As String,
                                    tamano As Single, peso As Int32, tinta As Color,
                                    x As Single, y As Single, ancho As Single, altoLinea As Single) As Single
        ' Greedy word wrap. A single word wider than the width still gets its own line, cut with
        ' an ellipsis by Letra. The return value is the number of lines times altoLinea.
        Dim alto As Single = 0
        Dim actual = ""
        For Each palabra In texto.Split(" "c)
            If actual = "" Then
                actual = palabra
            ElseIf AnchoLetra(g, esc, actual + " " + palabra, tamano, peso) > ancho Then
                Letra(g, esc, actual, tamano, peso, tinta, x, y + alto + altoLinea / 2, ancho, StringAlignment.Near)
                alto += altoLinea
                actual = palabra
            Else
                actual += " " + palabra
            End If
        Next
        If Not actual = "" Then
            Letra(g, esc, actual, tamano, peso, tinta, x, y + alto + altoLinea / 2, ancho, StringAlignment.Near)
            alto += altoLinea
        End If
        Return alto
    End Function

    ' ── Los datos del equipo y sus archivos ──────────────────────────────────────
    Private Shared Function Tiempo(t As TimeSpan) As String
        Dim cultura = System.Globalization.CultureInfo.InvariantCulture
        ' Uses TotalHours, so times past a day keep counting: 26 h 3 min 9 s gives "26:03:09".
        Return CInt(Math.Floor(t.TotalHours)).ToString("00", cultura) + ":" + t.Minutes.ToString("00", cultura) + ":" + t.Seconds.ToString("00", cultura)
    End Function

    Private Shared Function Valor(texto As String) As String
        Return If(String.IsNullOrWhiteSpace(texto), "—", texto)
    End Function

    Private Shared Function Gigas(bytes As Int64) As String
        ' Divides by 1024³: 53,687,091,200 bytes gives "50", and a negative value means unknown.
        Return If(bytes < 0, "—", (bytes / (1024.0 * 1024 * 1024)).ToString("0.#"))
    End Function

    Private Function Espacio() As String
        ' If either amount is unknown only a dash is shown, never half a figure.
        If _equipo.BytesLibres < 0 OrElse _equipo.BytesTotales < 0 Then Return "—"
        Return Gigas(_equipo.BytesLibres) + " de " + Gigas(_equipo.BytesTotales) + " GB"
    End Function

    ''' <summary>La resolución, la tasa y los cuadros por segundo del video.</summary>
    Private Shared Function TextoVideo() As String
        Dim pref = Preferencias.Actual
        ' A resolution of zero or less means the device's own resolution is kept.
        Dim resolucion = If(pref.Resolucion > 0, pref.Resolucion.ToString(), "la del equipo")
        Return resolucion + " · " + pref.VideoMbps.ToString() + " Mbps · " + pref.Cuadros.ToString() + " cps"
    End Function

    Private Function TextoBateria() As String
        ' A negative level means unknown; the empty text makes TituloCaja draw nothing on the
        ' right.
        If _equipo.NivelBateria < 0 Then Return ""
        Dim texto As String = "BATERÍA " + _equipo.NivelBateria.ToString() + " %"
        If _equipo.Cargando Then texto &= " · CARGANDO"
        Return texto
    End Function

    Private Function CarpetaDelEquipo() As String
        Dim destino = Preferencias.Actual.CarpetaDestino
        If destino = "" Then destino = Ajustes.CarpetaPredeterminada
        If Not Preferencias.Actual.CarpetaPorEquipo Then Return destino
        ' Characters not allowed in file names become "-" through the split and join. For example,
        ' model "Pixel 7" and serial "AB:12" give "Pixel 7 - AB-12". Trailing dots and spaces are
        ' trimmed because Windows does not keep them at the end of folder names.
        Dim carpeta As String = String.Join("-", (_equipo.Modelo & " - " & _equipo.NumeroSerie).Split(IO.Path.GetInvalidFileNameChars()))
        Return IO.Path.Combine(destino, carpeta.TrimEnd("."c, " "c))
    End Function

    Private Sub ArmarSubtitulo()
        ' Remote devices show their name and local ones their serial number. If reading the client
        ' fails, the error is logged and the subtitle stays without it.
        _subtitulo = If(_equipo.EsRemoto, _equipo.Nombre, _equipo.NumeroSerie)
        Try
            Dim cliente As String = Ajustes.Cliente
            If Not cliente = "" Then _subtitulo &= " · " & cliente
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
        End Try
    End Sub

    ' ── El modo y los archivos recientes ──────────────────────────────────────────
    Private Sub ActualizarModo()
        ' Guarded because it can run before the designer controls exist.
        If btnControlar Is Nothing Then Exit Sub
        Dim soloVer = Preferencias.Actual.SoloVer
        btnControlar.Activo = Not soloVer
        btnSoloVer.Activo = soloVer
        ' Los botones físicos solo funcionan cuando esta ventana controla el equipo.
        Dim puedeTocar = Not soloVer AndAlso _controlaOtro = ""
        btnEncender.Enabled = puedeTocar
        btnAtras.Enabled = puedeTocar
        btnInicio.Enabled = puedeTocar
        btnRecientes.Enabled = puedeTocar
        btnVolumenBajar.Enabled = puedeTocar
        btnVolumenSubir.Enabled = puedeTocar
        If pnlTitulo IsNot Nothing Then pnlTitulo.Invalidate()
    End Sub

    Private Sub ActualizarRecientes()
        ' Keeps the three files with the newest write time. Any I/O error is logged and leaves
        ' whatever was gathered until then. The field is replaced as a whole, so painting never
        ' sees a list that is still being filled.
        Dim lista As New List(Of ArchivoReciente)
        Try
            Dim carpeta As String = CarpetaDelEquipo()
            If IO.Directory.Exists(carpeta) Then
                For Each archivo In New IO.DirectoryInfo(carpeta).GetFiles().OrderByDescending( _
                        Function(f) f.LastWriteTime).Take(3)
                    lista.Add(New ArchivoReciente() With {
                        .Ruta = archivo.FullName, .Hora = archivo.LastWriteTime.ToString("HH:mm", _
                            System.Globalization.CultureInfo.CurrentCulture)})
                Next
            End If
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
        End Try
        _recientes = lista
        If pnlLateral IsNot Nothing Then pnlLateral.Invalidate()
    End Sub

    ' ── El mouse sobre la imagen ─────────────────────────────────────────────────
    ' Al hundirse el botón principal sobre la ventana de scrcpy, esta recibe el foco;
    ' por Wi-Fi, además se despierta la pantalla del equipo.
    Private Sub tmrRaton_Tick(sender As Object, e As EventArgs) Handles tmrRaton.Tick
        ' With swapped mouse buttons the primary button is read from the other virtual key. The
        ' high bit of GetAsyncKeyState means the key is down right now.
        Dim boton = (GetAsyncKeyState(If(SystemInformation.MouseButtonsSwapped, 2, 1)) And &H8000) <> 0
        ' A click counts only on the change from up to down, with a local window embedded, and
        ' with the cursor over that very window.
        Dim clic = boton AndAlso Not _botonAbajo AndAlso _ventana <> IntPtr.Zero AndAlso _
            WindowFromPoint(System.Windows.Forms.Cursor.Position) = _ventana
        _botonAbajo = boton
        If clic Then
            Activate()
            Ventanas.SetFocus(_ventana)
            If _equipo.EsWifi AndAlso Not Preferencias.Actual.SoloVer Then Despertar()
        End If
    End Sub

    ''' <summary>Enciende la pantalla del equipo, como mucho una vez cada tres segundos.</summary>
    Private Async Sub Despertar()
        ' Repeated clicks within 3000 ms of the last wake-up do not send another key.
        If _ultimoDespertar.IsRunning AndAlso _ultimoDespertar.ElapsedMilliseconds < 3000 Then Return
        _ultimoDespertar.Restart()
        Try
            Await Task.Run(Function() ServicioAdb.Ejecutar("-s " & _equipo.Serie & " shell input keyevent " & CStr(KEYCODE_WAKEUP)))
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
        End Try
    End Sub

    ' Los bordes de la ventana sin marco responden como bordes de tamaño; y cuando
    ' se hace clic en la ventana, el foco vuelve a la de scrcpy.
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first, so its result stands unless the point is on a border. The
        ' lParam holds screen coordinates as signed 16-bit halves: 65526 becomes −10 on a monitor
        ' to the left of the primary one.
        MyBase.WndProc(m)
        If m.Msg = WM_NCHITTEST AndAlso Not _maximizador.Activa Then
            Dim lp = m.LParam.ToInt64()
            Dim x = CInt(lp And &HFFFFL), y = CInt(lp >> 16 And &HFFFFL)
            If x > Short.MaxValue Then x -= &H10000
            If y > Short.MaxValue Then y -= &H10000
            Dim arista = Borde(PointToClient(New Point(x, y)))
            If arista <> 0 Then m.Result = New IntPtr(arista)
        End If
        ' Any notification from a child, such as a click inside the form, sends focus back to the
        ' scrcpy window.
        If m.Msg = WM_PARENTNOTIFY AndAlso _ventana <> IntPtr.Zero Then Ventanas.SetFocus(_ventana)
    End Sub

    ' ── El cierre y los archivos que salieron ─────────────────────────────────────
    Private Sub FrmEquipo_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Ends the scrcpy session or the visor and stops every timer. tmrRaton is created in code,
        ' so it is also disposed here.
        Desconectar()
        tmrTiempo.Stop()
        tmrVigilar.Stop()
        tmrRaton.Stop()
        tmrRaton.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the file only when the user asked for that in the preferences.
    ''' </summary>
    Private Shared Sub MostrarSiCorresponde(archivo As String)
        If Preferencias.Actual.MostrarAlTerminar Then Mostrar(archivo)
    End Sub

    ''' <summary>Muestra un archivo seleccionado en el Explorador.</summary>
    Private Shared Sub Mostrar(archivo As String)
        ' The path is quoted so Explorer selects files whose path contains spaces or commas.
        Process.Start("explorer.exe", "/select,""" & archivo & """")
    End Sub

    ' Registra el error y lo muestra.
    Private Sub Informar(ex As Exception)
        ' Logs the full exception, but shows only its message to the user.
        Registro.Escribir(ex.ToString())
        Mensajes.Falla(Me, ex.Message)
    End Sub
End Class
