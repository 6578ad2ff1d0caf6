Imports System.Drawing.Drawing2D

Public Class FrmPrincipal

    ''' <summary>
    ''' Set by Actualizar for the whole refresh. While it is true, both Actualizar and the timer
    ''' tick return at once, so only one refresh runs at a time and the countdown stops advancing.
    ''' </summary>
    Private _ocupado As Boolean
    ''' <summary>
    ''' Seconds left until the next automatic refresh. ProgramarActualizacion and the Finally block
    ''' of Actualizar reset it from the preference, and each timer tick subtracts one.
    ''' </summary>
    Private _faltan As Integer
    ''' <summary>
    ''' Holds the status text that MostrarEstado also sets as the tooltip. It is cleared whenever a
    ''' temporary message such as an error or an operation in progress takes over the status label.
    ''' </summary>
    Private _estado As String = ""
    ''' <summary>
    ''' Remote devices from the last remote query. Actualizar appends them after the local list, so
    ''' the first repaint of a refresh still shows remote cards while the new remote query is
    ''' running.
    ''' </summary>
    Private _remotos As New List(Of Equipo)
    ''' <summary>
    ''' Whether the remote service was in session at the last refresh. Remoto_Cambio compares it
    ''' with the current state to skip refreshes when the session did not flip.
    ''' </summary>
    Private _conRemoto As Boolean
    ''' <summary>
    ''' Cards in the same order as the last device list. MostrarFichas rebuilds this list and reuses
    ''' cards by serial; AplicarFiltro and ContarFichas read it.
    ''' </summary>
    Private ReadOnly _fichas As New List(Of TarjetaEquipo)
    ''' <summary>
    ''' Placeholder card that exists only while there are no cards or the filter hides them all.
    ''' MostrarVacia is the only method that creates or disposes it.
    ''' </summary>
    Private _vacia As TarjetaVacia
    ''' <summary>
    ''' Becomes true once the user resizes or maximizes the window. From then on AjustarAlto leaves
    ''' the height alone.
    ''' </summary>
    Private _tamanoDelUsuario As Boolean

    ''' <summary>
    ''' Thickness in pixels of the border OnPaint draws. Acomodar places every panel 3 pixels in
    ''' from each edge so the border stays visible.
    ''' </summary>
    Private Const MargenBorde As Integer = 3
    ''' <summary>
    ''' Windows sends this message to ask which part of the window is under the cursor; WndProc
    ''' answers it for the edges of this frameless form.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    ''' <summary>
    ''' Style bit OR-ed into CreateParams so the borderless window can still be minimized by the
    ''' system.
    ''' </summary>
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    ''' <summary>
    ''' Side menu width in 96-DPI units; Acomodar multiplies it by Escala.
    ''' </summary>
    Private Const AnchoLateral As Integer = 224
    ''' <summary>
    ''' Gap in 96-DPI units between the side menu and the content, and on the right of the content.
    ''' </summary>
    Private Const MargenContenido As Integer = 28
    ''' <summary>
    ''' Height in 96-DPI units that AjustarAlto reserves above the card list for the title, summary
    ''' and search row.
    ''' </summary>
    Private Const AltoTitulo As Integer = 128
    ''' <summary>
    ''' Makes the tray balloon appear only on the first hide in a session.
    ''' </summary>
    Private _avisado As Boolean
    ''' <summary>
    ''' Kept so FrmPrincipal_Resize can swap its symbol between maximize and restore.
    ''' </summary>
    Private _btnMaximizar As BotonIcono
    ''' <summary>
    ''' Its Activa flag decides the maximize button's symbol and blocks edge resizing and dragging.
    ''' Barra_MouseDown and AlternarMaximizada toggle it.
    ''' </summary>
    Private ReadOnly _maximizador As New Maximizador(Me)
    ''' <summary>
    ''' Tray icon created in PrepararVentana and disposed in FormClosed. It is the way back to the
    ''' window after OcultarJuntoAlReloj.
    ''' </summary>
    Private _icono As NotifyIcon

    ''' <summary>
    ''' Tooltip shared by the side-menu buttons and the status label.
    ''' </summary>
    Private ReadOnly _ayudaBarra As New ToolTip()

    Public Sub New()
        InitializeComponent()
        Me.Icon = Recursos.Icono()
        ' Reducida disposes the loaded image and keeps a bitmap already sized to the picture box.
        picIcono.Image = Reducida(Recursos.Imagen("soporte.png"), picIcono.Size)
        ' Sets the consent panels' visibility before PrepararVentana and the first layout.
        MostrarAutorizacion()
        PrepararVentana()
    End Sub

    ''' <summary>Reduce una imagen a su tamaño final de forma nítida y libera el recurso.</summary>
    Friend Shared Function Reducida(original As Image, tamano As Size) As Image
        ' Draws the source once into a new bitmap of the exact target size, so the control never
        ' has to rescale it at paint time.
        Dim resultado As New Bitmap(tamano.Width, tamano.Height)
        Using g = Graphics.FromImage(resultado)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.DrawImage(original, New Rectangle(Point.Empty, tamano))
        End Using
        ' The caller gives up the original: it is disposed here, and only the returned bitmap
        ' remains valid.
        original.Dispose()
        Return resultado
    End Function

    Private Sub ProgramarActualizacion()
        ' Stopping first means a second call restarts the countdown from the full value instead of
        ' running two countdowns.
        tmrActualizar.Stop()
        _faltan = Preferencias.Actual.SegundosActualizar
        ' With zero or a negative preference the timer stays stopped; the next MostrarCuenta,
        ' called from Actualizar, then shows the manual-refresh text.
        If _faltan > 0 Then
            ' One tick per second; each tick subtracts one from _faltan.
            tmrActualizar.Interval = 1000
            tmrActualizar.Start()
            MostrarCuenta()
        End If
    End Sub

    Private Sub MostrarCuenta()
        ' Enabled doubles as the "automatic refresh is on" flag, because only
        ' ProgramarActualizacion starts the timer.
        If Not tmrActualizar.Enabled Then
            lblVivo.Text = "Se revisa solo al abrir o al tocar Actualizar"
            Return
        End If
        ' Under a minute it shows seconds; otherwise minutes and zero-padded seconds. For example,
        ' 45 gives "45 s" and 125 gives 125\60 = 2 and 125 Mod 60 = 5, so "2:05 min".
        Dim tiempo As String = If(_faltan < 60, _faltan & " s", _faltan \ 60 & ":" & (_faltan Mod 60).ToString("00") & " min")
        lblVivo.Text = "Se revisa solo · próxima en " & tiempo
    End Sub

    Private Sub MostrarEstado(equipos As List(Of Equipo))
        ' An empty list shows a cable hint rather than a zero count.
        If equipos.Count = 0 Then
            lblEstado.Text = "Sin equipos: conecte el cable USB"
        Else
            ' For example, three devices with one ready give "3 equipos detectados · 1 listo".
            Dim listos As Integer = equipos.Where(Function(x) x.Listo).Count()
            lblEstado.Text = equipos.Count & If(equipos.Count = 1, " equipo detectado", " equipos detectados") &
                " · " & listos & If(listos = 1, " listo", " listos")
            ' Without automatic refresh the text carries the time of this check, so the technician
            ' can see how old the data is.
            If Preferencias.Actual.SegundosActualizar <= 0 Then lblEstado.Text &= " · datos de las " & Date.Now.ToString("HH:mm")
        End If
        _estado = lblEstado.Text
        _ayudaBarra.SetToolTip(lblEstado, _estado)
        ' The dot takes the first color if at least one device is ready and the second otherwise.
        ' Actualizar paints it red on failure.
        lblPunto.ForeColor = If(equipos.Any(Function(x) x.Listo),
            Color.FromArgb(46, 158, 75), Color.FromArgb(217, 140, 0))
        MostrarResumen(equipos)
        ' The status width depends on its new text, so the bottom bar is laid out again. The width
        ' passed matches the bar width Acomodar sets.
        AcomodarBarra(ClientSize.Width - 6)
    End Sub

    Private Sub MostrarResumen(equipos As List(Of Equipo))
        ' An empty string shows no count on the side button when there are no devices.
        btnEquipos.Cuenta = If(equipos.Count = 0, "", equipos.Count.ToString())
        Dim listos As Integer = equipos.Where(Function(x) x.Listo).Count()
        lblListos.Text = If(equipos.Count = 0, "Ninguno listo", listos & If(listos = 1, " listo", " listos"))
        Dim remotos As Integer = equipos.Where(Function(x) x.EsRemoto).Count()
        Dim wifi As Integer = equipos.Where(Function(x) x.EsWifi).Count()
        ' The cable count comes from subtraction rather than its own test. For example, five
        ' devices with two on Wi-Fi and one remote give 5 - 2 - 1 = 2 by cable.
        Dim cable As Integer = equipos.Count - wifi - remotos
        Dim partes As New List(Of String)
        If cable > 0 Then partes.Add(cable & " por cable USB")
        If wifi > 0 Then partes.Add(wifi & " por Wi-Fi")
        If remotos > 0 Then partes.Add(remotos & " por internet (remoto)")
        ' Only non-zero groups are listed, for example "· 2 por cable USB · 1 por internet
        ' (remoto)". With no devices the label is empty.
        lblResumen.Text = If(partes.Count = 0, "", "· " & String.Join(" · ", partes))
        ' The ready-count label width follows its text, so the header row is laid out again.
        Acomodar()
    End Sub

    ''' <summary>
    ''' Muestra las fichas: reutiliza las que ya existen (y su estado,
    ''' como el progreso de una copia en curso) y retira las que ya no
    ''' corresponden.
    ''' </summary>
    Private Sub MostrarFichas(equipos As List(Of Equipo))
        ' Snapshot of the previous cards. _fichas is emptied and refilled in the order of the new
        ' list, and whatever stays in this snapshot unmatched is disposed below.
        Dim sobran As List(Of TarjetaEquipo) = _fichas.ToList()
        _fichas.Clear()
        For Each eq In equipos
            Dim serie As String = eq.Serie
            Dim ficha As TarjetaEquipo =
                sobran.FirstOrDefault(Function(f) f.Equipo.Serie = serie AndAlso Not _fichas.Contains(f))
            If ficha Is Nothing Then
                ' Handlers are attached only when a card is created; a reused card already has
                ' them, so they are never attached twice.
                ficha = New TarjetaEquipo
                AddHandler ficha.PedirVer, AddressOf Ficha_PedirVer
                AddHandler ficha.PedirArchivos, AddressOf Ficha_PedirArchivos
                AddHandler ficha.PedirCarpeta, AddressOf Ficha_PedirCarpeta
                AddHandler ficha.PedirInstalar, AddressOf Ficha_PedirInstalar
                AddHandler ficha.PedirPreparar, AddressOf Ficha_PedirPreparar
                AddHandler ficha.PedirWifi, AddressOf Ficha_PedirWifi
                AddHandler ficha.PedirQuitarWifi, AddressOf Ficha_PedirQuitarWifi
                AddHandler ficha.PedirActualizar, AddressOf Ficha_PedirActualizar
                AddHandler ficha.PedirAyuda, AddressOf Ficha_PedirAyuda
                AddHandler ficha.MouseEnter, AddressOf Ficha_MouseEnter
                ' New cards go into the scrolling panel; Acomodar sets their bounds later.
                pnlLista.Controls.Add(ficha)
            End If
            _fichas.Add(ficha)
            ' Reused cards also get the current device data here.
            ficha.Mostrar(eq)
        Next
        ' The Except runs against the rebuilt list, so only cards no device claimed are removed
        ' and disposed.
        For Each vieja In sobran.Except(_fichas).ToList()
            pnlLista.Controls.Remove(vieja)
            vieja.Dispose()
        Next
        ' The order matters: counts first, then the filter rebuilds _visibles, and AjustarAlto
        ' measures rows from that rebuilt list.
        ContarFichas()
        AplicarFiltro()
        AjustarAlto()
    End Sub

    ''' <summary>
    ''' Pone a cada filtro el número de equipos que le corresponde.
    ''' </summary>
    Private Sub ContarFichas()
        ' A card counts as cable only when it is neither Wi-Fi nor remote, which is the same test
        ' as the "usb" filter. Cards without a device are skipped in every count.
        Dim cable = _fichas.Where(Function(f) f.Equipo IsNot Nothing AndAlso
                                 Not f.Equipo.EsWifi AndAlso Not f.Equipo.EsRemoto).Count()
        ' Counted even while the remote filter button is hidden, so the number is already correct
        ' when it appears.
        _btnFiltroRemoto.Cuenta = _fichas.Where(Function(f) f.Equipo IsNot Nothing AndAlso f.Equipo.EsRemoto).Count().ToString()
        Dim wifi = _fichas.Where(Function(f) f.Equipo IsNot Nothing AndAlso f.Equipo.EsWifi).Count()
        btnFiltroTodos.Cuenta = _fichas.Count.ToString()
        btnFiltroUsb.Cuenta = cable.ToString()
        btnFiltroWifi.Cuenta = wifi.ToString()
    End Sub

    ''' <summary>
    ''' Muestra solo los equipos del filtro activo y, además, los que calzan
    ''' con el texto escrito en el buscador. Mientras no hay equipos o el
    ''' filtro los deja fuera, se muestra un mensaje en su lugar.
    ''' </summary>
    Private Sub AplicarFiltro()
        ' Rebuilt from scratch in _fichas order. Acomodar places cards into the grid in this
        ' order.
        _visibles.Clear()
        ' The remote button is hidden when the service is inactive, so a stale remote filter falls
        ' back to showing every device.
        If _filtro = "remoto" AndAlso Not ServicioRemoto.Actual.Activo Then _filtro = "todos"
        ' Both sides are lowercased with the invariant culture, so matching ignores case.
        ' _busqueda is already trimmed.
        Dim texto = _busqueda.ToLowerInvariant()
        For Each ficha As TarjetaEquipo In _fichas
            Dim eq = ficha.Equipo
            If eq Is Nothing Then Continue For
            Dim encaja As Boolean
            Select Case _filtro
                Case "todos" : encaja = True
                Case "usb" : encaja = Not (eq.EsWifi OrElse eq.EsRemoto)
                Case "remoto" : encaja = eq.EsRemoto
                Case "wifi" : encaja = eq.EsWifi
                ' Any value other than the four known ones matches nothing.
                Case Else : encaja = False
            End Select
            ' An empty search matches every device; otherwise a substring of the name, model,
            ' serial or serial number is enough. For example, "ab" matches a serial "XAB12".
            Dim alBuscar = texto = "" OrElse eq.Nombre.ToLowerInvariant().Contains(texto) OrElse
                eq.Modelo.ToLowerInvariant().Contains(texto) OrElse eq.Serie.ToLowerInvariant().Contains(texto) OrElse
                eq.NumeroSerie.ToLowerInvariant().Contains(texto)
            If encaja AndAlso alBuscar Then _visibles.Add(ficha)
        Next
        ' Exactly one filter button is highlighted, because _filtro holds a single value.
        btnFiltroTodos.Activo = _filtro = "todos"
        btnFiltroUsb.Activo = _filtro = "usb"
        btnFiltroWifi.Activo = _filtro = "wifi"
        _btnFiltroRemoto.Activo = _filtro = "remoto"
        For Each ficha As TarjetaEquipo In _fichas
            ' Hidden cards stay in the panel and keep their old bounds; Acomodar lays out only the
            ' visible ones.
            ficha.Visible = _visibles.Contains(ficha)
        Next
        ' Two different messages: nothing connected at all, or connected devices all filtered out.
        If _fichas.Count = 0 Then
            MostrarVacia(True, "No hay equipos conectados", "Conecte un equipo Android con el cable USB para comenzar.")
        ElseIf _visibles.Count = 0 Then
            MostrarVacia(True, "Ningún equipo coincide", "Pruebe con otro nombre, modelo o serie, o cambie el filtro.")
        Else
            MostrarVacia(False)
        End If
        ' Cards only become visible in their grid positions once Acomodar has run.
        Acomodar()
    End Sub

    Private Sub btnFiltroTodos_Click(sender As Object, e As EventArgs) Handles btnFiltroTodos.Click
        _filtro = "todos" : AplicarFiltro()
    End Sub

    Private Sub btnFiltroUsb_Click(sender As Object, e As EventArgs) Handles btnFiltroUsb.Click
        _filtro = "usb" : AplicarFiltro()
    End Sub

    Private Sub btnFiltroWifi_Click(sender As Object, e As EventArgs) Handles btnFiltroWifi.Click
        _filtro = "wifi" : AplicarFiltro()
    End Sub

    Private Sub Ficha_PedirAyuda(sender As Object, e As EventArgs)
        btnAyuda_Click(sender, e)
    End Sub

    Private Sub MostrarVacia(mostrar As Boolean,
                             Optional titulo As String = "",
                             Optional texto As String = "")
        If mostrar AndAlso _vacia Is Nothing Then
            _vacia = New TarjetaVacia
            ' From the placeholder, "connect" opens the connect-by-IP dialog and "help" opens
            ' help, the same as the side buttons.
            AddHandler _vacia.PedirConectar, Sub(o, a) btnWifi_Click(o, a)
            AddHandler _vacia.PedirAyuda, Sub(o, a) btnAyuda_Click(o, a)
            pnlLista.Controls.Add(_vacia)
        ElseIf Not mostrar AndAlso _vacia IsNot Nothing Then
            pnlLista.Controls.Remove(_vacia)
            ' The placeholder is disposed rather than hidden, so the next empty state builds a new
            ' one.
            _vacia.Dispose()
            _vacia = Nothing
        End If
        ' Texts are applied only when a title is given, so hiding the placeholder passes none.
        If _vacia IsNot Nothing AndAlso titulo <> "" Then _vacia.FijarTextos(titulo, texto)
    End Sub

    ''' <summary>
    ''' Al entrar el puntero a una tarjeta, toma el foco para que la rueda
    ''' del mouse recorra la lista aunque el puntero quede sobre un botón.
    ''' </summary>
    Private Sub Ficha_MouseEnter(sender As Object, e As EventArgs)
        pnlLista.Focus()
    End Sub

    Private Sub Ficha_PedirVer(sender As Object, e As EventArgs)
        ' AbrirEquipo itself handles a card with no device and asks for consent.
        AbrirEquipo(DirectCast(sender, TarjetaEquipo).Equipo)
    End Sub

    ''' <summary>
    ''' Abre los archivos del equipo. Si es remoto y su pantalla ya está
    ''' abierta, los abre desde esa pantalla en cuanto se vea; si no, en su
    ''' propia ventana.
    ''' </summary>
    Private Sub Ficha_PedirArchivos(sender As Object, e As EventArgs)
        Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
        If eq Is Nothing OrElse Not Autorizado() Then Return
        ' OwnedForms finds only windows shown with this form as owner, which is how AbrirEquipo
        ' shows device windows.
        If eq.EsRemoto AndAlso OwnedForms.OfType(Of FrmEquipo)().Any(Function(v) v.Serie = eq.Serie) Then
            Dim ventana = AbrirEquipo(eq)
            If ventana Is Nothing Then Return
            ' The files are opened from the device window once it is visible, instead of in a
            ' separate window.
            ventana.AlVerse(Sub(v) v.AbrirArchivos())
            Return
        End If
        Try
            ' Errors opening the files window are logged and shown through Informar.
            FrmArchivos.AbrirPara(eq, Me)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Sub Ficha_PedirCarpeta(sender As Object, e As EventArgs)
        Try
            Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
            ' The device's own folder opens only when the device is ready; otherwise the general
            ' folder opens. Process.Start on a folder path opens it in the shell.
            Process.Start(If(eq IsNot Nothing AndAlso eq.Listo, Ajustes.CarpetaDe(eq), Ajustes.CarpetaArchivos))
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    ''' <summary>Muestra el cartón de autorización solo hasta que se acepta.</summary>
    Private Sub MostrarAutorizacion()
        ' Both consent panels hide together once consent is recorded. Acomodar then repositions
        ' the side menu for the new state.
        pnlCuerpo.Visible = Not Ajustes.Autorizado
        pnlAutorizar.Visible = Not Ajustes.Autorizado
        Acomodar()
    End Sub

    ''' <summary>
    ''' Pide la autorización en su propia ventana antes de cualquier acción
    ''' sobre los equipos conectados. Devuelve falso si el usuario desiste.
    ''' </summary>
    Private Function Autorizado() As Boolean
        ' Returns at once after consent, so the dialog only appears until the user accepts.
        If Ajustes.Autorizado Then Return True
        Using f As New FrmConsentimiento()
            ' Cancelling returns False and records nothing; Using still disposes the dialog on
            ' that early return.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return False
        End Using
        ' Consent is recorded only after the dialog returns OK.
        Ajustes.Autorizar()
        MostrarAutorizacion()
        Return True
    End Function

    Private Sub chkAutorizar_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutorizar.CheckedChanged
        ' Only checking the box records consent; unchecking does nothing.
        If chkAutorizar.Checked Then
            Try
                Ajustes.Autorizar()
                MostrarAutorizacion()
            Catch ex As Exception
                Informar(ex)
            End Try
        End If
    End Sub

    Private Sub lnkDetalle_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkDetalle.LinkClicked
        ' The result is not needed here: the link only offers the consent dialog.
        Autorizado()
    End Sub

    Private Sub lnkVerDetalle_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkVerDetalle.LinkClicked
        ' Consent is already given here, so the dialog only shows what it covers; its result is not needed.
        Using f As New FrmConsentimiento()
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Trae al frente la pantalla del equipo, si ya está abierta; de lo
    ''' contrario la abre. Devuelve la ventana del equipo, o Nothing si no
    ''' se pudo abrir.
    ''' </summary>
    Private Function AbrirEquipo(eq As Equipo) As FrmEquipo
        ' Returns Nothing when there is no device or consent is refused. Callers check for it
        ' before queuing work with AlVerse.
        If eq Is Nothing OrElse Not Autorizado() Then Return Nothing
        ' Windows are matched by serial, so one device never gets two screen windows from this
        ' form.
        Dim abierta = OwnedForms.OfType(Of FrmEquipo)().FirstOrDefault(Function(v) v.Serie = eq.Serie)
        If abierta IsNot Nothing Then
            ' Restores a minimized window before activating it.
            If abierta.WindowState = FormWindowState.Minimized Then abierta.WindowState = FormWindowState.Normal
            abierta.Activate()
            Return abierta
        End If
        ' Si el equipo es remoto, se cierran antes sus ventanas de archivos abiertas.
        If eq.EsRemoto Then
            ' The list is copied before closing, so closing does not change the sequence being
            ' walked.
            For Each archivos In OwnedForms.OfType(Of FrmArchivos)().
                    Where(Function(a) a.Serie = eq.Serie).ToList()
                archivos.Close()
            Next
        End If
        Try
            Dim ventana As New FrmEquipo(eq)
            ' Show(Me) makes this form the owner, which is what lets the OwnedForms lookups find
            ' the window later.
            ventana.Show(Me)
            Return ventana
        Catch ex As Exception
            ' A failure to build the window is reported, and callers get Nothing.
            Informar(ex)
            Return Nothing
        End Try
    End Function

    Private Sub lnkWeb_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWeb.LinkClicked
        ' Opens the web address in the default browser.
        Process.Start("https://contoso.example")
    End Sub

    ''' <summary>
    ''' Pide confirmación antes de reiniciar la conexión, pues al hacerlo se
    ''' cortan las pantallas abiertas, las grabaciones y las copias en curso.
    ''' Devuelve falso si el usuario desiste. Cuando no hay ventanas de
    ''' equipos abiertas, el reinicio no tiene nada que cortar y no se
    ''' consulta.
    ''' </summary>
    Friend Shared Function ConfirmarReinicio(dueno As IWin32Window) As Boolean
        ' Searches Application.OpenForms, so device and files windows count whoever owns them. It
        ' is Shared so other windows can call it with themselves as owner.
        If Not Application.OpenForms.OfType(Of FrmEquipo)().Any() AndAlso
                Not Application.OpenForms.OfType(Of FrmArchivos)().Any() Then Return True
        Dim texto = "Hay ventanas de equipos abiertas. Al reiniciar la conexión se " &
            "cortarán las pantallas, las grabaciones y las copias de archivos en curso." & Environment.NewLine & Environment.NewLine &
            "Si está grabando, detenga antes la grabación."
        Return Mensajes.Confirmar(dueno, "¿Reiniciar la conexión?", texto, "Reiniciar", True)
    End Function

    Private Sub btnCarpeta_Click(sender As Object, e As EventArgs) Handles btnCarpeta.Click
        Try
            Process.Start(Ajustes.CarpetaArchivos)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Sub btnAyuda_Click(sender As Object, e As EventArgs) Handles btnAyuda.Click
        Using f As New FrmAyuda()
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnAcerca_Click(sender As Object, e As EventArgs) Handles btnAcerca.Click
        Using d As New FrmAcercaDe()
            d.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Informar(ex As Exception)
        ' The full exception, with its stack, goes to the log, while the user sees only the
        ' message.
        Registro.Escribir(ex.ToString())
        ' Clears _estado because the status label now holds the error text instead.
        _estado = ""
        lblEstado.Text = "No se pudo completar."
        Mensajes.Falla(Me, ex.Message)
    End Sub

    ' --- Detalles del diseño ---

    Private _escala As Single = -1

    Private ReadOnly Property Escala As Single
        Get
            ' Computed only once and cached for the life of the form, from the horizontal DPI over
            ' 96. For example, 144 DPI gives 1.5.
            If _escala <= 0 Then
                Using g = Me.CreateGraphics()
                    _escala = g.DpiX / 96.0F
                End Using
                ' A zero or negative reading falls back to 100% scaling, so layouts never multiply
                ' by zero.
                If _escala <= 0 Then _escala = 1.0F
            End If
            Return _escala
        End Get
    End Property

    ''' <summary>
    ''' Client name painted in the header pill. RefrescarCliente updates it.
    ''' </summary>
    Private _cliente As String = ""
    ''' <summary>
    ''' Machine name painted after the client name in the header pill.
    ''' </summary>
    Private _pc As String = ""
    Private _filtro As String = "todos"
    ''' <summary>
    ''' Trimmed search text. It never holds the placeholder text, because txtBuscar_TextChanged
    ''' ignores it.
    ''' </summary>
    Private _busqueda As String = ""
    ''' <summary>
    ''' Built in code rather than by the designer. AcomodarSegmentos shows it only while the remote
    ''' service is active.
    ''' </summary>
    Private ReadOnly _btnFiltroRemoto As New BotonBarra()
    ''' <summary>
    ''' Cards that pass the filter and the search, in display order. AplicarFiltro fills it;
    ''' Acomodar and AltoDeFilas read it.
    ''' </summary>
    Private ReadOnly _visibles As New List(Of TarjetaEquipo)
    ''' <summary>
    ''' Window size when a resize or drag starts; FrmPrincipal_ResizeEnd compares against it.
    ''' </summary>
    Private _tamanoAntes As Size
    ''' <summary>
    ''' Written into the search box itself as a hint. The search handlers compare against it to tell
    ''' the hint from a real search.
    ''' </summary>
    Private Const MarcaBuscador As String = "Buscar por nombre, modelo o serie"

    ''' <summary>Vuelve a leer el nombre del cliente, para pintarlo si cambió.</summary>
    Private Sub RefrescarCliente()
        Dim ahora = Ajustes.Cliente
        ' Repaints only when the name changed. Invalidate(True) also repaints children, including
        ' the header panel that draws the name.
        If ahora = _cliente Then Return
        _cliente = ahora
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' Define la identidad del programa antes de mostrarse: los colores, el
    ''' encabezado, el menú del ícono al lado del reloj y los botones que
    ''' acomoda el diseño.
    ''' </summary>
    Private Sub PrepararVentana()
        BackColor = Dibujo.Fondo
        _ayudaBarra.SetToolTip(btnWifi, "Conectar por IP")
        _ayudaBarra.SetToolTip(btnReiniciar, "Reiniciar conexión")
        _ayudaBarra.SetToolTip(btnConfigurar, "Configurar")
        _ayudaBarra.SetToolTip(btnAyuda, "Ayuda")
        _ayudaBarra.SetToolTip(btnAcerca, "Acerca de")
        _ayudaBarra.SetToolTip(btnCarpeta, "Abrir la carpeta de capturas y reportes")
        ' Read once; the header paints it next to the client name.
        _pc = Environment.MachineName
        _cliente = Ajustes.Cliente
        picFirma.Image = Reducida(Recursos.Imagen("soporte.png"), picFirma.Size)
        ' Shortened path shown in the bottom bar. It is computed once, so a later change of folder
        ' is not reflected here.
        lblCarpeta.Text = CarpetaCorta()
        lblTelefono.Text = "5550-0100"
        Dim version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        ' Shows major, minor and build of the running assembly, with no revision.
        lblVersion.Text = "Versión " & version.Major & "." & version.Minor & "." & version.Build
        lnkWeb.Text = lblTelefono.Text & Environment.NewLine & "contoso.example"
        ' The link covers only the second line: it starts after the phone text plus the newline
        ' and spans the site text. With a 9-character phone line and the two-character Windows
        ' newline it starts at 11.
        lnkWeb.LinkArea = New LinkArea(lblTelefono.Text.Length + Environment.NewLine.Length, "contoso.example".Length)
        lnkWeb.ForeColor = Dibujo.Tinta3
        lnkVerDetalle.BackColor = Dibujo.VerdeFondo
        pnlBuscador.BackColor = Dibujo.Fondo
        pnlSegmentos.BackColor = Dibujo.Fondo
        pnlAutorizado.BackColor = Color.White
        ' These handlers are attached before MostrarMarcador, whose placeholder text fires
        ' TextChanged; the handler ignores that text, so the filter is not run with it.
        AddHandler txtBuscar.TextChanged, AddressOf txtBuscar_TextChanged
        AddHandler txtBuscar.Enter, AddressOf txtBuscar_Enter
        AddHandler txtBuscar.Leave, AddressOf txtBuscar_Leave
        MostrarMarcador()
        ' Label text changes re-run the matching layout, so callers only set the text.
        AddHandler lblVivo.TextChanged, Sub(o, a) AcomodarVivo()
        AddHandler lblEstado.TextChanged, Sub(o, a) AcomodarBarra(pnlBarra.Width)
        btnFiltroTodos.Cuenta = "0"
        btnFiltroUsb.Cuenta = "0"
        btnFiltroWifi.Cuenta = "0"
        _btnFiltroRemoto.Name = "btnFiltroRemoto"
        _btnFiltroRemoto.Text = "Remoto"
        _btnFiltroRemoto.Segmento = True
        _btnFiltroRemoto.Simbolo = Simbolo.Web
        _btnFiltroRemoto.TabStop = False
        _btnFiltroRemoto.Cuenta = "0"
        ' Handler attached in code because this button does not exist in the designer.
        AddHandler _btnFiltroRemoto.Click, Sub(o, a)
                                               _filtro = "remoto"
                                               AplicarFiltro()
                                           End Sub
        pnlSegmentos.Controls.Add(_btnFiltroRemoto)
        ' A static event. Remoto_Cambio therefore checks IsDisposed and the handle before touching
        ' the form.
        AddHandler ServicioRemoto.Cambio, AddressOf Remoto_Cambio
        Dim ayuda As New ToolTip()
        ' Positions count from the right edge: 1 is the rightmost (close) and 4 is the leftmost
        ' (minimize).
        AgregarBoton(ayuda, 4, Simbolo.Minimizar, "Minimizar", Sub() WindowState = FormWindowState.Minimized)
        AgregarBoton(ayuda, 3, Simbolo.Bandeja, "Guardar junto al reloj", AddressOf OcultarJuntoAlReloj)
        _btnMaximizar = AgregarBoton(ayuda, 2, Simbolo.Completa, "Maximizar", AddressOf AlternarMaximizada)
        ' EsCerrar is set on the returned button, which marks it as the close button.
        AgregarBoton(ayuda, 1, Simbolo.Cerrar, "Cerrar", AddressOf Close).EsCerrar = True
        'Arrastrar la ventana cuando se le sujeta la barra de arriba.
        For Each c As Control In New Control() {pnlEncabezado, picIcono, lblTitulo, lblEmpresa}
            AddHandler c.MouseDown, AddressOf Barra_MouseDown
        Next
        'Identidad del programa: ícono al lado del reloj con su menú.
        Dim menuIcono As New ContextMenuStrip() With {
            .Renderer = New MenuClaro(), .Font = New Font("Segoe UI", 10.125F),
            .Padding = New Padding(6), .DropShadowEnabled = True
        }
        menuIcono.Items.Add(MenuClaro.Opcion("Abrir", Simbolo.Pantalla, Dibujo.Azul, Sub(o, a) MostrarVentana()))
        menuIcono.Items.Add(MenuClaro.Opcion("Abrir carpeta de archivos", Simbolo.Carpeta, Dibujo.Azul,
            Sub(o, a) btnCarpeta_Click(o, a)))
        menuIcono.Items.Add(New ToolStripSeparator() With {.AutoSize = False, .Height = 11})
        menuIcono.Items.Add(MenuClaro.Opcion("Salir", Simbolo.Cerrar, Dibujo.Azul, Sub(o, a) Close()))
        ' Keeps the tray menu's width in step with the DPI scale.
        menuIcono.MinimumSize = New Size(CInt(250 * Escala), 0)
        AddHandler menuIcono.Opened, Sub(o, a) MenuClaro.Redondear(menuIcono)
        ' Visible from the start, so the window can be hidden to the tray at any moment and still
        ' be reached.
        _icono = New NotifyIcon() With {.Icon = Icon, .Text = "Soporte Móvil Contoso",
                                        .ContextMenuStrip = menuIcono, .Visible = True}
        AddHandler _icono.DoubleClick, Sub(o, a) MostrarVentana()
    End Sub

    ''' <summary>
    ''' Pone un botón al extremo derecho de la barra, de 46 puntos de ancho
    ''' y del alto de la barra.
    ''' </summary>
    Private Function AgregarBoton(ayuda As ToolTip, posicion As Integer, cual As Simbolo,
                                  texto As String, accion As Action) As BotonIcono
        ' For example, at 100% scaling and position 4, the button starts 184 pixels left of the
        ' header's right edge.
        Dim ancho As Integer = CInt(46 * Escala)
        ' The right anchor keeps the button at the right edge when the header widens. Acomodar
        ' only updates its height.
        Dim b As New BotonIcono() With {.Simbolo = cual, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        b.SetBounds(pnlEncabezado.Width - ancho * posicion, 0, ancho, pnlEncabezado.Height)
        AddHandler b.Click, Sub(o, a) accion.Invoke()
        ayuda.SetToolTip(b, texto)
        pnlEncabezado.Controls.Add(b)
        ' Brought to the front so it draws above the header's designer controls.
        b.BringToFront()
        Return b
    End Function

    ''' <summary>
    ''' La carpeta donde quedan las capturas y reportes, cortada para caber junto al estado.
    ''' </summary>
    Private Function CarpetaCorta() As String
        ' A trailing backslash is removed from both paths so the prefix check and the slicing line
        ' up.
        Dim carpeta As String = Ajustes.CarpetaArchivos.TrimEnd("\"c)
        Dim escritorio As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory).TrimEnd("\"c)
        ' A folder under the desktop is shown relative to it. For example, C:\U\Desktop\Soporte
        ' becomes "Escritorio\Soporte".
        If escritorio <> "" AndAlso carpeta.StartsWith(escritorio, StringComparison.OrdinalIgnoreCase) Then
            Return "Escritorio" & carpeta.Substring(escritorio.Length)
        End If
        Dim partes = carpeta.Split("\"c)
        ' Otherwise the last two segments are kept. For example, D:\Datos\Soporte\Capturas becomes
        ' "Soporte\Capturas". A path with no backslash comes back whole.
        If partes.Length >= 2 Then Return partes(partes.Length - 2) & "\" & partes(partes.Length - 1)
        Return carpeta
    End Function

    ''' <summary>Pinta identidad, marca y contexto en la barra de arriba.</summary>
    Private Sub pnlEncabezado_Paint(sender As Object, e As PaintEventArgs) Handles pnlEncabezado.Paint
        Dim g = e.Graphics
        ' The graphics state is saved so the drawing setup does not leak into later painting on
        ' the same surface.
        Dim mark = g.Save()
        Dibujo.Preparar(g)
        Dibujo.Caja(g, New RectangleF(16, 11, 38, 38), Color.White, Color.White, 9)
        Dim negrita = Dibujo.Fuente(13, 700, "Segoe UI")
        Dim normal = Dibujo.Fuente(13, 400, "Segoe UI")
        ' The separator appears only when both names are present. For example, with no client name
        ' the pill shows just the machine name.
        Dim sep = If(_cliente <> "" AndAlso _pc <> "", "  ·  ", "")
        Dim anchoTexto As Single = Dibujo.Medir(g, _cliente, negrita) + Dibujo.Medir(g, sep, normal) + Dibujo.Medir(g, _pc, normal)
        ' Pill width is the text width plus fixed padding. The icon sits 12 in, the text starts 12
        ' + 18 + 9 = 39 in, and the rest is right padding.
        Dim pastilla As New RectangleF(246, 12, 30 + anchoTexto + 12, 36)
        Dibujo.Caja(g, pastilla, Color.FromArgb(31, 255, 255, 255), Color.FromArgb(51, 255, 255, 255), 8)
        Dibujo.Pintar(g, Simbolo.Edificio, pastilla.X + 12, pastilla.Y + 9, Color.White)
        Dim x As Single = pastilla.X + 12 + 18 + 9
        Dim mitad = pastilla.Y + pastilla.Height / 2
        Dibujo.Poner(g, _cliente, negrita, Color.White, x, mitad, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        ' The second part starts where the bold client name ends, measured with the same font.
        x += Dibujo.Medir(g, _cliente, negrita)
        Dibujo.Poner(g, sep & _pc, normal, Color.FromArgb(217, 255, 255, 255), x, mitad, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        g.Restore(mark)
    End Sub

    ''' <summary>Una línea tenue separa el menú del cuerpo que lo acompaña.</summary>
    Private Sub pnlLateral_Paint(sender As Object, e As PaintEventArgs) Handles pnlLateral.Paint
        Using pen As New Pen(Dibujo.LineaFicha)
            e.Graphics.DrawLine(pen, pnlLateral.Width - 1, 0, pnlLateral.Width - 1, pnlLateral.Height)
            ' Separa la firma y el sitio web del cuerpo de arriba.
            Dim y As Integer = picFirma.Top - CInt(10 * Escala)
            e.Graphics.DrawLine(pen, CInt(12 * Escala), y, pnlLateral.Width - CInt(12 * Escala), y)
        End Using
    End Sub

    ''' <summary>Una línea separa la barra de abajo de las tarjetas, y los datos
    ''' tienen su propio signo: la carpeta.</summary>
    Private Sub pnlBarra_Paint(sender As Object, e As PaintEventArgs) Handles pnlBarra.Paint
        Using pen As New Pen(Dibujo.LineaFicha)
            e.Graphics.DrawLine(pen, 0, 0, pnlBarra.Width, 0)
        End Using
        ' The folder icon is drawn only while the path label is shown; the top line is always
        ' drawn.
        If Not lblCarpeta.Visible Then Return
        Dim g = e.Graphics
        Dim marcada = g.Save()
        Dibujo.Preparar(g)
        ' The label's pixel position is divided by Escala, as the other paint handlers do with
        ' sizes. The icon goes 20 units to the left of the label, centered 8 units above its
        ' middle.
        Dim x = lblCarpeta.Left / Me.Escala - 20
        Dim y = (lblCarpeta.Top + lblCarpeta.Height \ 2) / Me.Escala - 8
        ' A nested save undoes the translate and the 2/3 scale before the outer state is restored.
        Dim s = g.Save()
        g.TranslateTransform(x, y)
        g.ScaleTransform(0.6666667F, 0.6666667F)
        Dibujo.Pintar(g, Simbolo.Carpeta, 0, 0, Dibujo.Tinta3)
        g.Restore(s)
        g.Restore(marcada)
    End Sub

    ''' <summary>Permite mover la ventana desde su barra menos los botones: al
    ''' sujetársela se mueve, con un doble clic se maximiza.</summary>
    Private Sub Barra_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        ' A double click toggles maximize. A single press starts a drag only when not maximized,
        ' because a maximized window must stay in place.
        If e.Clicks = 2 Then
            AlternarMaximizada()
        ElseIf Not _maximizador.Activa Then
            Ventanas.Arrastrar(Me.Handle)
            ' Recorded so FrmPrincipal_ResizeEnd can tell a real size change from a plain move.
            _tamanoAntes = Me.Size
        End If
    End Sub

    Private Sub AlternarMaximizada()
        _maximizador.Alternar()
    End Sub

    ''' <summary>
    ''' Guarda la ventana junto al reloj; el aviso de dónde quedó se muestra
    ''' solo la primera vez.
    ''' </summary>
    Private Sub OcultarJuntoAlReloj()
        ' Hides rather than closes: the form and the tray icon stay alive, and MostrarVentana
        ' brings it back.
        Me.Hide()
        If _avisado Then Return
        _avisado = True
        _icono.ShowBalloonTip(4000, "Soporte Móvil Contoso",
            "Sigue abierto aquí. Doble clic para volver.", ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' La ventana es lisa, sin barra del sistema; se le devuelve el botón
    ''' de minimizar para que el sistema la pueda minimizar.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim p As CreateParams = MyBase.CreateParams
            ' Adds the bit to the style the base class already builds, keeping everything else.
            p.Style = p.Style Or WS_MINIMIZEBOX
            Return p
        End Get
    End Property

    ''' <summary>Pone el borde azul de marca alrededor de la ventana.</summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Drawn on the form surface in the 3-pixel strip that Acomodar leaves free around the
        ' panels.
        ControlPaint.DrawBorder(e.Graphics, ClientRectangle,
                                Dibujo.Azul, MargenBorde, ButtonBorderStyle.Solid,
                                Dibujo.Azul, MargenBorde, ButtonBorderStyle.Solid,
                                Dibujo.Azul, MargenBorde, ButtonBorderStyle.Solid,
                                Dibujo.Azul, MargenBorde, ButtonBorderStyle.Solid)
    End Sub

    ''' <summary>
    ''' Reconoce los bordes de la ventana sin marco y los devuelve al sistema,
    ''' para que se pueda cambiar su tamaño arrastrándolos.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first, so its result stays in place unless the cursor is near an
        ' edge. While maximized, the edges never resize.
        MyBase.WndProc(m)
        If m.Msg <> WM_NCHITTEST OrElse _maximizador.Activa Then Return
        ' LParam packs the screen point: low 16 bits for x, next 16 for y.
        Dim x As Integer = CInt(m.LParam.ToInt64() And &HFFFFL)
        Dim y As Integer = CInt((m.LParam.ToInt64() >> 16) And &HFFFFL)
        ' Each half is a signed 16-bit value. A monitor to the left of or above the primary gives
        ' negative coordinates, so 65526 becomes -10.
        If x > 32767 Then x -= 65536
        If y > 32767 Then y -= 65536
        Dim p = PointToClient(New Point(x, y))
        ' A 6-pixel band along each inner edge acts as the resize grip.
        Const aro As Integer = 6
        Dim izquierda As Boolean = p.X < aro
        Dim derecha As Boolean = p.X >= ClientSize.Width - aro
        Dim arriba As Boolean = p.Y < aro
        Dim abajo As Boolean = p.Y >= ClientSize.Height - aro
        Dim donde As Integer = 0
        If arriba Then
            ' Corners are checked inside the top and bottom cases, so a point in both a vertical
            ' and a horizontal band takes the corner code.
            donde = If(izquierda, 13, If(derecha, 14, 12))
        ElseIf abajo Then
            donde = If(izquierda, 16, If(derecha, 17, 15))
        ElseIf izquierda Then
            donde = 10
        ElseIf derecha Then
            donde = 11
        End If
        ' When the point is in no band the code stays 0, and the base handler's answer is kept.
        If donde <> 0 Then m.Result = New IntPtr(donde)
    End Sub

    ''' <summary>La barra de abajo está siempre a la vista.</summary>
    Private ReadOnly Property AltoAbajo As Integer
        Get
            Return pnlBarra.Height
        End Get
    End Property

    ''' <summary>
    ''' Acomoda la barra de abajo: el estado a la izquierda; a la derecha el
    ''' correo, el teléfono y la versión; en medio, la carpeta.
    ''' </summary>
    Private Sub AcomodarBarra(ancho As Integer)
        ' Laid out from the right: version, then phone to its left, then mail to its left. For
        ' example, at 100% and width 1386 the version starts at 1248, the phone at 1132 and the
        ' mail at 882.
        Dim margen As Integer = CInt(18 * Escala)
        lblVersion.SetBounds(ancho - margen - CInt(120 * Escala), 1, CInt(120 * Escala), pnlBarra.Height)
        lblTelefono.SetBounds(lblVersion.Left - CInt(116 * Escala), 1, CInt(116 * Escala), pnlBarra.Height)
        lblCorreo.SetBounds(lblTelefono.Left - CInt(250 * Escala), 1, CInt(250 * Escala), pnlBarra.Height)
        lblVersion.Visible = True
        lblTelefono.Visible = True
        lblCorreo.Visible = True
        ' The status label is sized to its own text plus 8, so the folder label can start just
        ' after it.
        lblEstado.Width = TextRenderer.MeasureText(lblEstado.Text, lblEstado.Font).Width + CInt(8 * Escala)
        Dim inicio As Integer = lblEstado.Right + CInt(18 * Escala)
        Dim fin As Integer = lblCorreo.Left
        ' The folder label fills the gap between the status and the mail. Math.Max keeps it at
        ' zero width instead of negative when the bar is too narrow.
        lblCarpeta.SetBounds(inicio + CInt(20 * Escala), 1, Math.Max(0, fin - inicio - CInt(24 * Escala)), pnlBarra.Height)

        lblCarpeta.Visible = True
        ' Repaints the bar so the folder icon follows the label's new position.
        pnlBarra.Invalidate()
    End Sub

    ''' <summary>El ancho de ventana que caben las columnas de tarjetas indicadas.</summary>
    Private Function AnchoParaColumnas(cuantas As Integer) As Integer
        ' Width of the side menu, the given number of 574-unit cards and the margins, plus a
        ' scrollbar and the 6-pixel border. At 100%, one column needs 840 pixels plus the
        ' scrollbar width plus 6.
        Return CInt((252 + TarjetaEquipo.Ancho * cuantas + MargenContenido - 14) * Escala) + SystemInformation.VerticalScrollBarWidth + 6
    End Function

    Private Sub FrmPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ancho As Integer = AnchoParaColumnas(1)
        ' The side menu is taller while the consent panel shows, so the minimum height depends on
        ' the consent state.
        Dim cuerpo As Integer = If(Ajustes.Autorizado, CInt(120 * Escala), pnlCuerpo.Height)
        Dim altoMenu As Integer = btnAcerca.Bottom + cuerpo + CInt(112 * Escala)
        Dim minimo As Integer = CInt(292 * Escala)
        ' Minimum height covers the header, the taller of the menu or a 292-unit floor, the bottom
        ' bar and the border.
        MinimumSize = New Size(ancho, pnlEncabezado.Height + Math.Max(altoMenu, minimo) + AltoAbajo + 6)
        Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Starts wide enough for two columns when the screen allows, never narrower than one, and
        ' no taller than the working area.
        ClientSize = New Size(Math.Max(ancho, Math.Min(AnchoParaColumnas(2), area.Width)), Math.Min(ClientSize.Height, area.Height))
        CenterToScreen()
    End Sub

    Private Function Columnas(disponible As Integer) As Integer
        ' Two columns fit once the width holds two 380-unit cards; the result is never more than
        ' two. At 100%, 700 gives 700\380 = 1 column and 800 gives 2.
        If disponible \ CInt(380 * Escala) < 2 Then Return 1
        Return 2
    End Function

    ''' <summary>El alto de las primeras filas de tarjetas visibles.</summary>
    Private Function AltoDeFilas(cuantas As Integer, hasta As Integer) As Single
        Dim total As Single = 0
        Dim fila As Integer = -1
        Dim altoFila As Single = 0
        For i As Integer = 0 To _visibles.Count - 1
            ' Cards fill rows left to right, so index i belongs to row i \ cuantas.
            Dim f As Integer = i \ cuantas
            If f >= hasta Then Exit For
            If f <> fila Then
                ' A row's height is added only when the next row starts or after the loop, because
                ' a row is as tall as its tallest card.
                total += altoFila
                altoFila = 0
                fila = f
            End If
            altoFila = Math.Max(altoFila, TarjetaEquipo.AltoDe(_visibles(i).Equipo) * Escala)
        Next
        ' For example, with two columns and cards of 200, 240 and 180 units, the rows are 240 and
        ' 180. Three rows give 420, and one row gives 240.
        total += altoFila
        Return total
    End Function

    ''' <summary>Ajusta el alto de la ventana a las tarjetas, mientras el usuario no la haya cambiado.</summary>
    Private Sub AjustarAlto()
        ' Only while the user has not sized the window and it is neither maximized nor minimized.
        If Not _tamanoDelUsuario AndAlso WindowState = FormWindowState.Normal Then
            Dim minimo As Integer = CInt(164 * Escala)
            Dim fijo As Integer = pnlEncabezado.Height + CInt(AltoTitulo * Escala) + AltoAbajo + 6
            Dim disponible As Integer = Screen.FromControl(Me).WorkingArea.Height - fijo
            Dim cuantas As Integer = Columnas(pnlLista.Width - CInt(42 * Escala))
            ' Fits up to three rows of cards, but no more than the screen leaves and no less than
            ' the minimum.
            Dim alto As Single = Math.Max(CSng(minimo), Math.Min(AltoDeFilas(cuantas, 3), CSng(disponible)))
            If _vacia IsNot Nothing Then
                ' The placeholder card asks for a fixed 230 units instead of card rows.
                alto = Math.Max(minimo, Math.Min(CInt(TarjetaVacia.Alto * Escala), disponible))
            End If
            ' MinimumSize counts the whole window, so the frame difference is subtracted to get
            ' the lowest client height allowed.
            Dim piso As Integer = MinimumSize.Height - (Me.Height - ClientSize.Height)
            ClientSize = New Size(ClientSize.Width, Math.Max(piso, fijo + CInt(alto)))
            Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
            ' Growing may push the bottom off the screen; the window then moves up, but never
            ' above the working area's top.
            If Me.Bottom > area.Bottom Then
                Me.Top = Math.Max(area.Top, area.Bottom - Me.Height)
            End If
        End If
    End Sub

    Private Sub AcomodarMenu()
        Dim ancho As Integer = pnlLateral.Width - CInt(24 * Escala)
        ' Buttons are 40 units tall on a 42-unit step, leaving a 2-unit gap.
        Dim alto As Integer = CInt(40 * Escala)
        Dim y As Integer = CInt(38 * Escala)
        lblSoporte.SetBounds(CInt(24 * Escala), CInt(16 * Escala), ancho - CInt(12 * Escala), CInt(18 * Escala))
        For Each boton As BotonBarra In New BotonBarra() {btnEquipos, btnCarpeta, btnWifi, btnReiniciar}
            boton.SetBounds(CInt(12 * Escala), y, ancho, alto)
            y += CInt(42 * Escala)
        Next
        lblPrograma.SetBounds(CInt(24 * Escala), y + CInt(10 * Escala), ancho - CInt(12 * Escala), CInt(18 * Escala))
        y += CInt(32 * Escala)
        For Each boton As BotonBarra In New BotonBarra() {btnConfigurar, btnAyuda, btnAcerca}
            boton.SetBounds(CInt(12 * Escala), y, ancho, alto)
            y += CInt(42 * Escala)
        Next
        ' The signature block is anchored 92 units from the bottom of the menu; the consent panels
        ' are stacked just above it.
        Dim firma As Integer = pnlLateral.Height - CInt(92 * Escala)
        picFirma.SetBounds(CInt(18 * Escala), firma, CInt(26 * Escala), CInt(26 * Escala))
        lblFirma.SetBounds(CInt(50 * Escala), firma + CInt(2 * Escala), ancho - CInt(38 * Escala), CInt(18 * Escala))
        lnkWeb.SetBounds(CInt(18 * Escala), firma + CInt(30 * Escala), ancho, CInt(36 * Escala))
        Dim altoAutorizado As Integer = CInt(120 * Escala)
        ' The block above the signature is 120 units when consent has been given, or the designer
        ' height of the consent panel otherwise.
        Dim arriba As Integer = firma - CInt(12 * Escala) - If(Ajustes.Autorizado, altoAutorizado, pnlCuerpo.Height)
        pnlAutorizado.Visible = Ajustes.Autorizado
        pnlCuerpo.Visible = Not Ajustes.Autorizado
        If Ajustes.Autorizado Then
            pnlAutorizado.SetBounds(CInt(12 * Escala), arriba, ancho, altoAutorizado)
            lnkVerDetalle.SetBounds(CInt(12 * Escala), altoAutorizado - CInt(32 * Escala), ancho - CInt(24 * Escala), CInt(20 * Escala))
        Else
            pnlCuerpo.SetBounds(CInt(12 * Escala), arriba, ancho, pnlCuerpo.Height)
        End If
        pnlLateral.Invalidate()
    End Sub

    ''' <summary>Acomoda los botones de filtro y devuelve el ancho que ocupan.</summary>
    Private Function AcomodarSegmentos() As Integer
        Dim x As Integer = CInt(3 * Escala)
        Dim botones As New List(Of BotonBarra) From {btnFiltroTodos, btnFiltroUsb, btnFiltroWifi}
        ' The remote button is shown and placed only while the remote service is active.
        _btnFiltroRemoto.Visible = ServicioRemoto.Actual.Activo
        If ServicioRemoto.Actual.Activo Then botones.Add(_btnFiltroRemoto)
        For Each boton In botones
            Dim ancho As Integer = boton.AnchoSegmento()
            boton.SetBounds(x, CInt(3 * Escala), ancho, CInt(32 * Escala))
            x += ancho + CInt(2 * Escala)
        Next
        ' The returned width sets the segment panel's width in Acomodar, so the rounded background
        ' fits the buttons.
        Return x + CInt(1 * Escala)
    End Function

    Private Sub AcomodarVivo()
        ' The countdown label hugs its text and sits just left of the refresh button, with its dot
        ' to the left of it.
        Dim ancho As Integer = TextRenderer.MeasureText(lblVivo.Text, lblVivo.Font).Width + CInt(8 * Escala)
        lblVivo.SetBounds(btnActualizar.Left - CInt(12 * Escala) - ancho, pnlEncabezado.Bottom + CInt(35 * Escala), ancho, CInt(22 * Escala))
        lblPuntoVivo.SetBounds(lblVivo.Left - CInt(16 * Escala), lblVivo.Top, CInt(16 * Escala), lblVivo.Height)
        ' The summary label is cut to end before the dot; it ellipsizes when too long.
        lblResumen.Width = Math.Max(0, lblPuntoVivo.Left - CInt(8 * Escala) - lblResumen.Left)
    End Sub

    ''' <summary>Acomoda todo el contenido de la ventana a su tamaño actual.</summary>
    Private Sub Acomodar()
        ' Skips layout while minimized, and skips calls that arrive before the designer has built
        ' the controls. Resize lays the window out again on restore.
        If WindowState = FormWindowState.Minimized OrElse pnlLista Is Nothing Then Return
        ' Inner width, leaving the 3-pixel border on both sides.
        Dim ancho As Integer = ClientSize.Width - 6
        Dim altoEncabezado As Integer = CInt(60 * Escala)
        Dim altoBarra As Integer = CInt(36 * Escala)
        pnlEncabezado.SetBounds(MargenBorde, MargenBorde, ancho, altoEncabezado)
        pnlBarra.SetBounds(MargenBorde, ClientSize.Height - altoBarra - MargenBorde, ancho, altoBarra)
        pnlEncabezado.Invalidate()
        AcomodarBarra(ancho)
        Dim lateral As Integer = CInt(AnchoLateral * Escala)
        pnlLateral.SetBounds(MargenBorde, pnlEncabezado.Bottom, lateral, Math.Max(0, pnlBarra.Top - pnlEncabezado.Bottom))
        AcomodarMenu()
        picIcono.SetBounds(CInt(18 * Escala), CInt(13 * Escala), CInt(34 * Escala), CInt(34 * Escala))
        lblTitulo.SetBounds(CInt(64 * Escala), CInt(9 * Escala), CInt(180 * Escala), CInt(21 * Escala))
        lblEmpresa.SetBounds(CInt(64 * Escala), CInt(31 * Escala), CInt(180 * Escala), CInt(18 * Escala))
        For Each boton In pnlEncabezado.Controls.OfType(Of BotonIcono)()
            ' Header buttons keep their X, which the right anchor maintains; only their height
            ' follows the header.
            boton.SetBounds(boton.Left, 0, boton.Width, altoEncabezado)
        Next
        Dim margen As Integer = CInt(MargenContenido * Escala)
        Dim izquierda As Integer = pnlLateral.Right + margen
        Dim derecha As Integer = MargenBorde + ancho - margen
        Dim arriba As Integer = pnlEncabezado.Bottom
        lblSeccion.SetBounds(izquierda, arriba + CInt(14 * Escala), CInt(400 * Escala), CInt(32 * Escala))
        btnActualizar.SetBounds(derecha - btnActualizar.Width, arriba + CInt(26 * Escala), btnActualizar.Width, CInt(38 * Escala))
        Dim anchoListos As Integer = TextRenderer.MeasureText(lblListos.Text, lblListos.Font).Width
        lblListos.SetBounds(izquierda, arriba + CInt(46 * Escala), anchoListos + CInt(2 * Escala), CInt(20 * Escala))
        ' Zero width here; AcomodarVivo gives it the real width once the countdown label is
        ' placed.
        lblResumen.SetBounds(lblListos.Right, arriba + CInt(46 * Escala), 0, CInt(20 * Escala))
        AcomodarVivo()
        Dim filaBuscar As Integer = arriba + CInt(84 * Escala)
        pnlBuscador.SetBounds(izquierda, filaBuscar, CInt(300 * Escala), CInt(36 * Escala))
        ' The segment panel's width comes from AcomodarSegmentos, which also places the filter
        ' buttons.
        pnlSegmentos.SetBounds(pnlBuscador.Right + CInt(16 * Escala), filaBuscar - CInt(1 * Escala), AcomodarSegmentos(), CInt(38 * Escala))
        Dim inicioLista As Integer = filaBuscar + CInt(44 * Escala)
        pnlLista.SetBounds(pnlLateral.Right, inicioLista, Math.Max(0, MargenBorde + ancho - pnlLateral.Right), Math.Max(0, pnlBarra.Top - inicioLista))
        Dim altoVacia As Integer = CInt(TarjetaVacia.Alto * Escala)
        If _vacia IsNot Nothing Then
            ' The placeholder is at least 230 units tall. When that is taller than the list, the
            ' panel scrolls, so the scrollbar width is taken off.
            _vacia.SetBounds(margen, 0, Math.Max(0, pnlLista.Width - margen * 2 - If(pnlLista.Height < altoVacia, SystemInformation.VerticalScrollBarWidth, 0)), Math.Max(pnlLista.Height, altoVacia))
        End If
        If _visibles.Count = 0 Then Return
        ' An AutoScroll panel places children relative to the scrolled origin. Scrolling to the
        ' top while placing cards and restoring the offset afterwards keeps the layout and the
        ' user's scroll position.
        Dim desplazado As Integer = -pnlLista.AutoScrollPosition.Y
        pnlLista.SuspendLayout()
        pnlLista.AutoScrollPosition = Point.Empty
        Dim util As Integer = pnlLista.Width - margen - CInt(14 * Escala)
        Dim cuantas As Integer = Columnas(util)
        ' If all rows (99 stands for all) are taller than the panel, a scrollbar will appear, so
        ' its width is reserved before sizing cards.
        If AltoDeFilas(cuantas, 99) > pnlLista.Height Then
            util -= SystemInformation.VerticalScrollBarWidth
        End If
        ' For example, a usable width of 1000 in two columns gives cards 500 wide. Math.Max keeps
        ' the width at least 1.
        Dim anchoFicha As Integer = Math.Max(1, util \ cuantas)
        Dim y As Integer = 0
        Dim fila As Integer = 0
        Dim altoFila As Integer = 0
        For i As Integer = 0 To _visibles.Count - 1
            Dim f As Integer = i \ cuantas
            If f <> fila Then
                y += altoFila
                altoFila = 0
                fila = f
            End If
            Dim alto As Integer = CInt(TarjetaEquipo.AltoDe(_visibles(i).Equipo) * Escala)
            altoFila = Math.Max(altoFila, alto)
            _visibles(i).Franja = 0
            ' Cards in a row share the row's top, but each keeps its own height.
            _visibles(i).SetBounds(margen + (i Mod cuantas) * anchoFicha, y, anchoFicha, alto)
        Next
        pnlLista.ResumeLayout()
        pnlLista.AutoScrollPosition = New Point(0, desplazado)
    End Sub

    Private Sub FrmPrincipal_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Maximizing also counts as the user's choice, so AjustarAlto stops changing the height
        ' afterwards.
        If _maximizador.Activa Then _tamanoDelUsuario = True
        ' The symbol is left as is while minimized, so it reflects the maximized state on restore.
        If _btnMaximizar IsNot Nothing AndAlso WindowState <> FormWindowState.Minimized Then
            _btnMaximizar.Simbolo = If(_maximizador.Activa, Simbolo.Restaurar, Simbolo.Completa)
        End If
        Acomodar()
        Me.Invalidate()
    End Sub

    Private Sub FrmPrincipal_ResizeBegin(sender As Object, e As EventArgs) Handles MyBase.ResizeBegin
        _tamanoAntes = Size
    End Sub

    Private Sub FrmPrincipal_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        ' Only a real size change counts; a plain drag leaves the automatic height in place.
        If Size <> _tamanoAntes Then _tamanoDelUsuario = True
    End Sub

    Public Sub MostrarVentana()
        ' Show undoes the Hide from OcultarJuntoAlReloj, and a minimized window is also restored.
        MyBase.Show()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    Private Sub FrmPrincipal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Hidden before disposal so the tray icon goes away when the form closes.
        _icono.Visible = False
        _icono.Dispose()
    End Sub

    ''' <summary>Muestra el texto de ayuda del buscador mientras está vacío.</summary>
    Private Sub MostrarMarcador()
        ' The hint is shown only when the box is empty or blank and unfocused, in the muted color.
        If txtBuscar.Text.Trim() = "" AndAlso Not txtBuscar.Focused Then
            txtBuscar.ForeColor = Dibujo.Tinta3
            txtBuscar.Text = MarcaBuscador
        End If
    End Sub

    Private Sub txtBuscar_Enter(sender As Object, e As EventArgs)
        ' Clears the hint on focus so typing starts in an empty box with normal ink.
        If txtBuscar.Text = MarcaBuscador Then
            txtBuscar.Text = ""
            txtBuscar.ForeColor = Dibujo.TintaFuerte
        End If
    End Sub

    Private Sub txtBuscar_Leave(sender As Object, e As EventArgs)
        ' Whitespace alone also brings the hint back.
        If txtBuscar.Text.Trim() = "" Then MostrarMarcador()
    End Sub

    Private Sub txtBuscar_TextChanged(sender As Object, e As EventArgs)
        ' Text equal to the hint is ignored, so setting the hint never changes the search or
        ' reruns the filter.
        If txtBuscar.Text <> MarcaBuscador Then
            txtBuscar.ForeColor = Dibujo.TintaFuerte
            _busqueda = txtBuscar.Text.Trim()
            AplicarFiltro()
        End If
    End Sub

    Private Sub pnlBuscador_Paint(sender As Object, e As PaintEventArgs) Handles pnlBuscador.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dibujo.Preparar(g)
        Dim ancho As Single = pnlBuscador.Width / Escala
        Dim alto As Single = pnlBuscador.Height / Escala
        ' Inset by half a unit so the 1-unit outline falls inside the panel instead of being
        ' clipped.
        Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, ancho - 1.5F, alto - 1.5F), Color.White, Dibujo.BordeBoton, 8)
        Using pen As New Pen(Dibujo.Tinta3, 1.6F)
            ' A magnifier made of a circle and a short handle, vertically centered in the box.
            g.DrawEllipse(pen, 13.0F, alto / 2 - 6.5F, 9.0F, 9.0F)
            g.DrawLine(pen, 21.5F, alto / 2 + 1.5F, 25.0F, alto / 2 + 5.5F)
        End Using
        g.Restore(estado)
    End Sub

    Private Sub pnlSegmentos_Paint(sender As Object, e As PaintEventArgs) Handles pnlSegmentos.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dibujo.Preparar(g)
        Dim ancho As Single = pnlSegmentos.Width / Escala
        Dim alto As Single = pnlSegmentos.Height / Escala
        Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, ancho - 1.5F, alto - 1.5F), Color.FromArgb(238, 242, 244), Color.FromArgb(238, 242, 244), 9)
        g.Restore(estado)
    End Sub

    Private Sub pnlAutorizado_Paint(sender As Object, e As PaintEventArgs) Handles pnlAutorizado.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dibujo.Preparar(g)
        Dim ancho As Single = pnlAutorizado.Width / Escala
        Dim alto As Single = pnlAutorizado.Height / Escala
        Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, ancho - 1.5F, alto - 1.5F), Dibujo.VerdeFondo, Color.FromArgb(199, 227, 205), 10)
        Dibujo.Caja(g, New RectangleF(12, 12, 18, 18), Dibujo.VerdeTinta, Dibujo.VerdeTinta, 4)
        Using pen As New Pen(Color.White, 2)
            g.DrawLines(pen, New PointF() {New PointF(16, 21), New PointF(19, 24), New PointF(26, 17)})
        End Using
        Dibujo.Poner(g, "Soporte autorizado", Dibujo.Fuente(13, 700, "Segoe UI"), Dibujo.VerdeTinta, 36, 21, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Parrafo(g, "El cliente aceptó el soporte en los equipos conectados.", 12.5F, Color.FromArgb(70, 105, 78), 12, 34, ancho - 24, 17)
        g.Restore(estado)
    End Sub

    ''' <summary>Escribe un texto repartido en líneas del ancho dado y devuelve el alto usado.</summary>
    Private Shared Function Parrafo(g As Graphics, texto As String, tamano As Single, tinta As Color,
                                    x As Single, y As Single, ancho As Single, altoLinea As Single) As Single
        Dim usado As Single = 0
        Dim linea As String = ""
        Dim fuente As Font = Dibujo.Fuente(tamano, 400, "Segoe UI")
        ' Greedy wrap: words are added while the line still fits the width. A line is drawn only
        ' when the next word would overflow it.
        For Each palabra As String In texto.Split(" "c)
            If linea = "" Then
                linea = palabra
            Else
                Dim prueba As String = linea & " " & palabra
                If Dibujo.Medir(g, prueba, fuente) > ancho Then
                    ' Each line is centered on the middle of its slot, y plus the lines already
                    ' used plus half a line.
                    Dibujo.Poner(g, linea, fuente, tinta, x, y + usado + altoLinea / 2, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                    usado += altoLinea
                    linea = palabra
                Else
                    linea = prueba
                End If
            End If
        Next
        ' The last partial line is drawn after the loop. An empty text draws nothing and returns
        ' 0.
        If linea <> "" Then
            Dibujo.Poner(g, linea, fuente, tinta, x, y + usado + altoLinea / 2, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            usado += altoLinea
        End If
        Return usado
    End Function

    Private Async Sub FrmPrincipal_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' With the start-hidden preference the window goes to the tray as soon as it appears.
        If Preferencias.Actual.IniciarOculto Then OcultarJuntoAlReloj()
        ' Cleanup runs on the thread pool and is not awaited, so the first refresh does not wait
        ' for it.
        Task.Run(Sub() ServicioLimpieza.Limpiar())
        Await Actualizar()
        ' The countdown starts only after the first refresh has finished.
        ProgramarActualizacion()
    End Sub

    Private Async Sub btnConfigurar_Click(sender As Object, e As EventArgs) Handles btnConfigurar.Click
        Try
            ' The remote session state before the dialog, to detect whether settings switched it.
            Dim antes As Boolean = ServicioRemoto.EnSesion
            Dim aceptado As Boolean
            Using f As New FrmConfigurar()
                aceptado = f.ShowDialog(Me) = DialogResult.OK
            End Using
            ' Accepted settings may have changed the refresh interval, so the countdown is
            ' restarted.
            If aceptado Then ProgramarActualizacion()
            RefrescarCliente()
            ' The remote service may have been turned off; the filter then drops "remoto" and the
            ' button hides.
            AplicarFiltro()
            ' A refresh is needed only if settings were accepted or the remote session flipped.
            If aceptado OrElse antes <> ServicioRemoto.EnSesion Then
                Await Actualizar()
            End If
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub tmrActualizar_Tick(sender As Object, e As EventArgs) Handles tmrActualizar.Tick
        If _ocupado Then Return
        ' For example, with 3 seconds left, three ticks bring it to 0, and the refresh runs on the
        ' third.
        _faltan -= 1
        If _faltan > 0 Then
            MostrarCuenta()
            Return
        End If
        ' No reset is needed here: the Finally block of Actualizar sets _faltan again.
        Await Actualizar()
    End Sub

    ''' <summary>
    ''' Busca los equipos conectados y luego los remotos, y muestra sus fichas.
    ''' </summary>
    Private Async Function Actualizar() As Task
        If _ocupado Then Return
        _ocupado = True
        _estado = ""
        lblEstado.Text = "Verificando equipos..."
        Try
            ' The local search runs on the thread pool so the window stays responsive; work after
            ' the await continues on the UI thread.
            Dim locales As List(Of Equipo) = Await Task.Run(Function() ServicioEquipos.Buscar())
            ' The form may have closed during the search, so nothing is touched once it is
            ' disposed.
            If IsDisposed Then Return
            ' First pass: new local devices together with the previous remote list, shown before
            ' the slower remote query.
            Dim todos As List(Of Equipo) = locales.Concat(_remotos).ToList()
            MostrarFichas(todos)
            MostrarEstado(todos)
            ' Recorded before the remote query, so Remoto_Cambio compares against the session
            ' state this refresh used.
            _conRemoto = ServicioRemoto.EnSesion
            Dim remotos As List(Of Equipo) = Await ServicioRemoto.EquiposAsync()
            If IsDisposed Then Return
            ' Repaints when remotes exist now or existed before, so remote devices that
            ' disappeared are removed too.
            If remotos.Count > 0 OrElse _remotos.Count > 0 Then
                _remotos = remotos
                todos = locales.Concat(_remotos).ToList()
                MostrarFichas(todos)
                MostrarEstado(todos)
            End If
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            ' A failure keeps the current cards and shows the reason in the status label with a
            ' red dot.
            lblEstado.Text = "No se pudo consultar los equipos: " & ex.Message
            lblPunto.ForeColor = Dibujo.Rojo
        Finally
            _ocupado = False
            ' Whatever the outcome, the countdown restarts from the full preference value.
            _faltan = Preferencias.Actual.SegundosActualizar
            MostrarCuenta()
        End Try
    End Function

    Private Async Sub Remoto_Cambio(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        RefrescarCliente()
        ' Only a change of session state triggers a device refresh; other changes only refresh the
        ' client name.
        If ServicioRemoto.EnSesion = _conRemoto Then Return
        Await Actualizar()
    End Sub

    Private Async Sub Ficha_PedirInstalar(sender As Object, e As EventArgs)
        Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
        If eq Is Nothing OrElse Not Autorizado() Then Return
        If eq.EsRemoto Then
            Dim ventana = AbrirEquipo(eq)
            If ventana Is Nothing Then Return
            ' Remote installs run from the device window once it is visible.
            ventana.AlVerse(Sub(v) v.InstalarRemoto())
            Return
        End If
        Try
            Dim apk As String = FrmInstalar.ElegirApk(Me)
            ' Nothing is returned when no package was chosen, and nothing happens then.
            If apk Is Nothing Then Return
            ' Other devices offered alongside: ready, local, and not the device that asked.
            Dim otros As List(Of Equipo) = _fichas.Select(Function(f) f.Equipo).
                Where(Function(x) x IsNot Nothing AndAlso x.Listo AndAlso Not x.EsRemoto AndAlso x.Serie <> eq.Serie).ToList()
            Using dialogo As New FrmInstalar(eq, otros, apk, Nothing)
                dialogo.ShowDialog(Me)
            End Using
            ' Refreshes after the dialog closes, so the cards show the result of the install.
            Await Actualizar()
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub Ficha_PedirWifi(sender As Object, e As EventArgs)
        Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
        If eq Is Nothing OrElse Not Autorizado() Then Return
        ' A device without an IP is taken as not being on a Wi-Fi network.
        If eq.Ip = "" Then
            Mensajes.Aviso(Me, "Sin red Wi-Fi", "El equipo no está conectado a una red Wi-Fi.", Simbolo.Informacion)
            Return
        End If
        Dim texto As String = "El equipo aceptará conexiones de depuración por la red. Úselo solo en redes de confianza: " &
            "seguirá aceptándolas hasta que se reinicie." & Environment.NewLine & Environment.NewLine &
            "Si tiene abierta su pantalla o una copia en curso, se cortará."
        If Not Mensajes.Confirmar(Me, "¿Conectar por Wi-Fi?", texto, "Conectar", False) Then Return
        Try
            _estado = ""
            lblEstado.Text = "Conectando por Wi-Fi..."
            ' The Wi-Fi connection runs off the UI thread. The list is refreshed before the result
            ' is shown, so the new Wi-Fi device is already listed.
            Dim conectado As Boolean = Await Task.Run(Function() ServicioWifi.Activar(eq))
            Await Actualizar()
            If conectado Then
                Mensajes.Exito(Me, "Conectado por Wi-Fi", "Ya puede desconectar el cable.")
            Else
                Mensajes.Aviso(Me, "No se pudo conectar", "Revise que la PC y el equipo estén en la misma red.", Simbolo.Alerta)
            End If
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub Ficha_PedirPreparar(sender As Object, e As EventArgs)
        Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
        If eq Is Nothing OrElse Not Autorizado() Then Return
        Try
            ' The wait cursor is cleared on both the success and the failure path.
            UseWaitCursor = True
            Await Task.Run(Sub() ServicioPreparar.Preparar(eq))
            UseWaitCursor = False
            Mensajes.Exito(Me, "Equipo preparado", "Ya se puede dar soporte remoto sin que el equipo pida permisos.")
        Catch ex As Exception
            UseWaitCursor = False
            Registro.Escribir(ex.ToString())
            ' A failure here is shown as a notice with the service's message, not through
            ' Informar.
            Mensajes.Aviso(Me, "No se pudo preparar el equipo", ex.Message, Simbolo.Informacion)
        End Try
    End Sub

    Private Async Sub Ficha_PedirQuitarWifi(sender As Object, e As EventArgs)
        Dim eq = DirectCast(sender, TarjetaEquipo).Equipo
        If eq Is Nothing Then Return
        Try
            ' A card for a Wi-Fi connection uses its own serial; a cable card uses the serial of
            ' its Wi-Fi twin.
            Dim serie As String = If(eq.EsWifi, eq.Serie, eq.TambienWifi)
            _estado = ""
            lblEstado.Text = "Desconectando Wi-Fi..."
            Await Task.Run(Sub() ServicioWifi.Desconectar(serie))
            Await Actualizar()
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub btnWifi_Click(sender As Object, e As EventArgs) Handles btnWifi.Click
        If Not Autorizado() Then Return
        Try
            Using f As New FrmWifi()
                f.ShowDialog(Me)
            End Using
            Await Actualizar()
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub Ficha_PedirActualizar(sender As Object, e As EventArgs)
        Await Actualizar()
    End Sub

    Private Async Sub btnReiniciar_Click(sender As Object, e As EventArgs) Handles btnReiniciar.Click
        ' Asks only when device or files windows are open; otherwise the reset starts at once.
        If Not ConfirmarReinicio(Me) Then Return
        _estado = ""
        lblEstado.Text = "Reiniciando la conexión..."
        Try
            ' The reset runs off the UI thread and is followed by a fresh device search.
            Await Task.Run(Sub() ServicioAdb.Reiniciar())
            Await Actualizar()
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    Private Async Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Await Actualizar()
    End Sub

End Class
