<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmConfigurar
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkPorEquipo As CheckBox
    Friend WithEvents lblPorEquipo As Label
    Friend WithEvents lblActualizar As Label
    Friend WithEvents cboActualizar As ComboBox
    Friend WithEvents lblConservar As Label
    Friend WithEvents lblConservarNota As Label
    Friend WithEvents cboConservar As ComboBox
    Friend WithEvents chkConWindows As CheckBox
    Friend WithEvents chkOculto As CheckBox
    Friend WithEvents btnExportar As BotonBarra
    Friend WithEvents btnImportar As BotonBarra
    Friend WithEvents lstAplicaciones As ListBox
    Friend WithEvents lblNombre As Label
    Friend WithEvents txtNombre As TextBox
    Friend WithEvents lblPaquete As Label
    Friend WithEvents txtPaquete As TextBox
    Friend WithEvents btnAgregar As BotonBarra
    Friend WithEvents btnQuitar As BotonBarra

    Friend WithEvents pnlPie As Panel
    Friend WithEvents btnRestablecer As BotonBarra
    Friend WithEvents btnCancelar As BotonBarra
    Friend WithEvents btnGuardar As Button
    Friend WithEvents lblCliente As Label
    Friend WithEvents txtCliente As TextBox

#Region "Campos y preparación"

    Private _cargando As Boolean
    Private ReadOnly _aplicaciones As List(Of Aplicacion)

    ''' <summary>
    ''' Order matters: OnLoad and the later steps size things with _escala, so MedirEscala runs
    ''' first. LlenarCombos calls Agregar on the _combo fields, so they must already be
    ''' assigned when it runs; here it comes after ConstruirSecciones.
    ''' </summary>
    Private Sub PrepararVentana()
        MedirEscala()
        PrepararLienzo()
        ConstruirSecciones()
        LlenarCombos()
        AcomodarVentana()
        AjustarDibujos()
    End Sub

    ''' <summary>
    ''' Builds the white card surface. The title strip, section bar, footer and all seven pages are
    ''' moved into it, because Controls.Add takes a control away from its previous parent. That lets
    ''' OnLoad clip every one of them with a single rounded Region on _lienzo.
    ''' </summary>
    Private Sub PrepararLienzo()
        _lienzo = New Panel With {.BackColor = Color.White}
        Controls.Add(_lienzo)
        For Each pieza As Control In {pnlTitulo, pnlSecciones, pnlPie}
            _lienzo.Controls.Add(pieza)
        Next
        ' A new page panel must be added here and also in RepartirAlto, or it is neither placed on
        ' the card nor stretched to the footer.
        For Each pag As Panel In {pagGeneral, pagEquipo, pagVideo, pagAudio, pagGrabacion, pagAplicaciones, pagRemoto}
            _lienzo.Controls.Add(pag)
        Next
    End Sub

#End Region

#Region "Tamaño, recorte y dibujado"

    ''' <summary>
    ''' Sizes the form, places the card and builds the backdrop. The form's bounds cover both the
    ''' owner's area and the card, and OnPaint fills everything outside the rounded card with the
    ''' composed _fondo image.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MedirEscala()

        Dim duenio = Owner
        ' If the owner is visible and not minimized, the card is centred on the owner's bounds;
        ' otherwise it is centred on the working area of the monitor under the mouse pointer.
        Dim zona As Rectangle =
            If(duenio IsNot Nothing AndAlso duenio.Visible AndAlso duenio.WindowState <> FormWindowState.Minimized,
               duenio.Bounds,
               Screen.FromPoint(Cursor.Position).WorkingArea)

        ' This is the working area of the monitor holding zona. It bounds both the card height and
        ' its position.
        Dim area = Screen.FromRectangle(zona).WorkingArea
        Dim margen = CInt(8 * _escala)
        Dim ancho = CInt(AnchoTarjetaVentana * _escala)
        ' Only the height shrinks to fit; the width never does. At scale 1.5 the height would be
        ' 1140, but on a 1040 px working area it is capped at 1040 - 2*12 = 1016.
        Dim alto = Math.Min(CInt(AltoTarjetaVentana * _escala), area.Height - margen * 2)
        ' Integer division truncates toward zero. With zona.X = 0, zona.Width = 800 and ancho =
        ' 1125, x = -325 \ 2 = -162; the clamp below then raises it to area.Left + margen.
        Dim x = zona.X + (zona.Width - ancho) \ 2
        Dim y = zona.Y + (zona.Height - alto) \ 2
        ' Min is applied before Max, so when the card is wider than the working area the left (or
        ' top) margin wins and the card spills past the right (or bottom) edge.
        x = Math.Max(area.Left + margen, Math.Min(x, area.Right - margen - ancho))
        y = Math.Max(area.Top + margen, Math.Min(y, area.Bottom - margen - alto))

        ' pantalla is the card in screen coordinates. total is the form's screen rectangle, and
        ' _tarjeta is the card relative to the form's top-left. Example: zona at (100,100) and
        ' pantalla at (50,80) make total start at (50,80), so _tarjeta starts at (0,0).
        Dim pantalla = New Rectangle(x, y, ancho, alto)
        Dim total = Rectangle.Union(zona, pantalla)
        Bounds = total
        _tarjeta = New Rectangle(pantalla.X - total.X, pantalla.Y - total.Y, ancho, alto)

        ' The owner is repainted immediately, just before the capture of total, so the capture
        ' reflects its current state.
        If duenio IsNot Nothing AndAlso duenio.Visible AndAlso Not duenio.WindowState = FormWindowState.Minimized Then
            duenio.Refresh()
        End If

        ' Any earlier backdrop is released before a new one replaces it, so the form keeps only
        ' one composed bitmap.
        _fondo?.Dispose()
        Using captura = DialogoClaro.Capturar(total)
            ' velo is the owner area expressed in the form's coordinates, the same frame as
            ' _tarjeta. The logical width and alto / _escala are passed so that Componer receives
            ' the card size before scaling.
            Dim velo = New Rectangle(zona.X - total.X, zona.Y - total.Y, zona.Width, zona.Height)
            _fondo = DialogoClaro.Componer(captura, velo, _tarjeta, _escala, AnchoTarjetaVentana, alto / _escala, 0.0F, -1000.0F, 199)
        End Using

        ' alto here may already be clamped, so the card and the heights set by RepartirAlto follow
        ' the clamped value rather than the logical height.
        _lienzo.SetBounds(_tarjeta.X, _tarjeta.Y, ancho, alto)
        RepartirAlto(alto)
        ' The corner radius scales with _escala. The Region keeps its own copy of the shape, so
        ' disposing the path afterwards does not affect the clip.
        Using ruta = Dibujo.Redondeado(New RectangleF(0, 0, ancho, alto), 14 * _escala)
            _lienzo.Region = New Region(ruta)
        End Using

        ' The base call comes last, so Load handlers see the final bounds, layout and backdrop.
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' The footer is pinned to the bottom of the card, and the section bar and every page stretch
    ''' from their own Top down to the footer. Example: alto 950 with a 70 px footer puts the footer
    ''' at 880, and a page whose Top is 90 gets a height of 790.
    ''' </summary>
    Private Sub RepartirAlto(alto As Integer)
        pnlPie.Top = alto - pnlPie.Height
        pnlSecciones.Height = pnlPie.Top - pnlSecciones.Top
        For Each pag As Panel In {pagGeneral, pagEquipo, pagVideo, pagAudio, pagGrabacion, pagAplicaciones, pagRemoto}
            pag.Height = pnlPie.Top - pag.Top
        Next
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Until OnLoad has built _fondo, only the base painting shows. The bitmap is drawn at its
        ' pixel size from the form's origin, the same frame used when composing it.
        If _fondo IsNot Nothing Then
            e.Graphics.DrawImageUnscaled(_fondo, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' ServicioRemoto.Cambio is referenced through the type, not an instance. A handler left
    ''' attached would keep pointing at this form after it closes. The backdrop bitmap is released
    ''' here as well.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        RemoveHandler ServicioRemoto.Cambio, AddressOf RemotoCambio
        _fondo?.Dispose()
        _fondo = Nothing
    End Sub

#End Region

#Region "Llenado de combos"

    ''' <summary>
    ''' Every entry is "value|text" split on the pipe, and Agregar receives the visible text first
    ''' and the stored value second. For example, "60|1 minuto" shows "1 minuto" and stores "60".
    ''' Items appear in array order.
    ''' </summary>
    Private Sub LlenarCombos()
        Dim separador As Char() = {"|"c}

        ' The values are seconds; "0" stands for the manual-only choice.
        Dim intervalos As String() = {
            "10|10 segundos", "15|15 segundos", "20|20 segundos", "30|30 segundos",
            "45|45 segundos", "60|1 minuto", "120|2 minutos", "300|5 minutos",
            "600|10 minutos", "900|15 minutos", "0|Solo manual"}
        For Each pieza In intervalos
            Dim p = pieza.Split(separador)
            _comboActualizar.Agregar(p(1), p(0))
        Next

        ' The values are days; "0" is the "Nunca" choice.
        Dim conservar As String() = {"0|Nunca", "30|Después de 30 días", "90|Después de 90 días"}
        For Each pieza In conservar
            Dim p = pieza.Split(separador)
            _comboConservar.Agregar(p(1), p(0))
        Next

        ' Profile entries have four fields. The stored value rejoins the first three, so
        ' "1024|8|30|Equilibrado" shows "Equilibrado" and stores "1024|8|30". Those numbers match
        ' values offered by the resolution, bitrate and frame-rate lists.
        Dim perfiles As String() = {
            "1024|8|30|Equilibrado", "800|2|15|Equipo o PC lenta", "1920|16|60|Alta calidad"}
        For Each pieza In perfiles
            Dim p = pieza.Split(separador)
            _comboPerfil.Agregar(p(3), p(0) & "|" & p(1) & "|" & p(2))
        Next
        ' "Personalizado" is always the last item and stores an empty value.
        _comboPerfil.Agregar("Personalizado", "")

        ' The value "0" is the device's own resolution choice; the others are pixel sizes.
        Dim resoluciones As String() = {
            "0|La del equipo", "800|800 px", "1024|1024 px", "1280|1280 px", "1920|1920 px"}
        For Each pieza In resoluciones
            Dim p = pieza.Split(separador)
            _comboResolucion.Agregar(p(1), p(0))
        Next

        Dim bitrates As String() = {"2|2 Mbps", "4|4 Mbps", "8|8 Mbps", "16|16 Mbps"}
        For Each pieza In bitrates
            Dim p = pieza.Split(separador)
            _comboBitrate.Agregar(p(1), p(0))
        Next

        Dim cuadros As String() = {"15|15", "30|30", "60|60"}
        For Each pieza In cuadros
            Dim p = pieza.Split(separador)
            _comboCuadros.Agregar(p(1), p(0))
        Next

        Dim videoCodec As String() = {"h264|H.264", "h265|H.265", "av1|AV1"}
        For Each pieza In videoCodec
            Dim p = pieza.Split(separador)
            _comboVideoCodec.Agregar(p(1), p(0))
        Next

        Dim audioOrigen As String() = {"output|Sonido del equipo", "mic|Micrófono"}
        For Each pieza In audioOrigen
            Dim p = pieza.Split(separador)
            _comboAudioOrigen.Agregar(p(1), p(0))
        Next

        Dim audioCodec As String() = {"opus|Opus", "aac|AAC", "flac|FLAC", "raw|Sin comprimir"}
        For Each pieza In audioCodec
            Dim p = pieza.Split(separador)
            _comboAudioCodec.Agregar(p(1), p(0))
        Next

        Dim audioBitrate As String() = {"64|64 kbps", "128|128 kbps", "256|256 kbps"}
        For Each pieza In audioBitrate
            Dim p = pieza.Split(separador)
            _comboAudioBitrate.Agregar(p(1), p(0))
        Next

        Dim formatos As String() = {"mp4|MP4", "mkv|MKV"}
        For Each pieza In formatos
            Dim p = pieza.Split(separador)
            _comboFormato.Agregar(p(1), p(0))
        Next
    End Sub

#End Region

#Region "La tarjeta Remoto"


    Private _interRemoto As Interruptor
    Private _tarjetaRemota As Panel
    Private _filaServidorRemota As Panel
    Private _cajaServidor As CajaTexto
    Private _btnCambiarServidor As BotonBarra
    Private _filaClaveRemota As Panel
    Private _cajaClaveRemota As CajaTexto
    Private _btnCambiarClave As BotonBarra
    Private _filaNombreRemota As Panel
    Private _cajaNombrePcRemota As CajaTexto
    Private _panelEstadoRemoto As Panel
    Private _panelPasosRemoto As Panel
    Private _panelDetalleRemoto As Panel
    Private _cajaCorreo As CajaTexto
    Private _cajaContrasena As CajaTexto
    Private _cajaCelular As CajaTexto
    Private _interRecordarRemoto As Interruptor
    Private _btnConectarRemoto As BotonBarra
    Private _btnIngresarRemoto As BotonBarra
    Private _btnSalirRemoto As BotonBarra

#End Region

#Region "Tamaño de la ventana"

    ''' <summary>
    ''' These are logical card dimensions, multiplied by _escala in OnLoad. The height may be
    ''' reduced to fit the screen; the width is not.
    ''' </summary>
    Private Const AnchoTarjetaVentana As Single = 900
    Private Const AltoTarjetaVentana As Single = 760

#End Region

#Region "Lienzo y tarjeta"

    ''' <summary>
    ''' _lienzo is the clipped card panel holding all visible controls. _fondo is the composed
    ''' backdrop, owned by this form and disposed on reload and on close. _tarjeta is the card's
    ''' rectangle in form coordinates.
    ''' </summary>
    Private _lienzo As Panel
    Private _fondo As Bitmap
    Private _tarjeta As Rectangle

    Private _cajaCliente As CajaTexto

#End Region

#Region "Controles de las páginas"

    Private _cajaCarpeta As CajaTexto
    Private _btnCambiarCarpeta As BotonBarra
    Private _comboActualizar As Desplegable
    Private _comboConservar As Desplegable

    Private _comboPerfil As Desplegable
    Private _comboResolucion As Desplegable
    Private _comboBitrate As Desplegable
    Private _comboCuadros As Desplegable
    Private _comboVideoCodec As Desplegable
    Private _comboAudioOrigen As Desplegable
    Private _comboAudioCodec As Desplegable
    Private _comboAudioBitrate As Desplegable
    Private _comboFormato As Desplegable

    Private _interPorEquipo As Interruptor
    Private _interConWindows As Interruptor
    Private _interOculto As Interruptor
    Private _interDespierto As Interruptor
    Private _interToques As Interruptor
    Private _interApagar As Interruptor
    Private _interApagarAlCerrar As Interruptor
    Private _interSoloVer As Interruptor
    Private _interEscuchar As Interruptor
    Private _interGrabarAudio As Interruptor
    Private _interMostrar As Interruptor
    Private _interPortapapeles As Interruptor

#End Region

#Region "Pagina Aplicaciones"

    Private _listaApps As ListaAplicaciones
    Private _cajaNombre As CajaTexto
    Private _cajaPaquete As CajaTexto
    Private _btnAgregarApp As BotonBarra
    Private _btnQuitarApp As BotonBarra
    Private _btnExportar2 As BotonBarra
    Private _btnImportar2 As BotonBarra

#End Region

#Region "Barra de botones"

    Private _botonGuardar As BotonBarra

#End Region

End Class
