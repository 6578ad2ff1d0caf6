Partial Public Class FrmConfigurar
    Inherits System.Windows.Forms.Form

    Private _detalleArmado As String = ""
    ''' <summary>
    ''' The screen scale that MedirEscala measures and Em multiplies logical units by. At 1.0 the
    ''' card corner radius in AjustarDibujos stays at 10 units.
    ''' </summary>
    Private _escala As Single = 1.0F
    ''' <summary>
    ''' Controls that must outlive a page rebuild. LimpiarPagina only detaches these, while it
    ''' disposes every other child. The list and the custom Guardar button are added here as they
    ''' are created.
    ''' </summary>
    Private _construidos As New List(Of Control)()
    Private _ayudaCajas As New ToolTip()
    Private _carpeta As String = ""

    ' Página de grabación: formato de video, el audio, la apertura del archivo
    ' al terminar y la copia de la captura al portapapeles.
    Private Sub ConstruirGrabacion()
        ' The page is emptied first, so calling this again replaces the rows instead of stacking a
        ' second copy under the first.
        Dim pagina = pagGrabacion
        LimpiarPagina(pagina)
        PonerTitulo(pagina, "Grabación", "Grabaciones de video y capturas de pantalla.")

        Dim tarjeta = NuevaTarjeta(pagina)
        tarjeta.Height = Em(208)

        _comboFormato = New Desplegable()
        ' Only the first row of a card passes True to NuevaFila; every later row passes False. The
        ' combo is asked for 300 by 34 units.
        PonerControl(NuevaFila(tarjeta, True, "Formato de video", "", Colores.AltoFila),
                     _comboFormato, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        Dim filaAudio = NuevaFila(tarjeta, False, "Incluir audio en el video", "", Colores.AltoFila)
        ' A new toggle is created on every build and the field is rebound to it, so code that
        ' reads _interGrabarAudio always sees the control now on the page.
        _interGrabarAudio = New Interruptor()
        PonerInterruptor(filaAudio, _interGrabarAudio, Colores.AltoFila)

        Dim filaMostrar = NuevaFila(tarjeta, False, "Mostrar el archivo al terminar", "", Colores.AltoFila)
        _interMostrar = New Interruptor()
        PonerInterruptor(filaMostrar, _interMostrar, Colores.AltoFila)

        Dim filaPortapapeles = NuevaFila(tarjeta, False, "Copiar la captura al portapapeles", "", Colores.AltoFila)
        _interPortapapeles = New Interruptor()
        PonerInterruptor(filaPortapapeles, _interPortapapeles, Colores.AltoFila)
    End Sub

    ' Página de aplicaciones: el catálogo de aplicaciones que maneja el programa.
    Private Sub ConstruirAplicaciones()
        Dim pagina = pagAplicaciones
        LimpiarPagina(pagina)
        PonerTitulo(pagina, "Aplicaciones", _
                    "Aplicaciones del cliente que se manejan desde Soporte Móvil.")

        ' A new list is made on each build and registered in _construidos, so a later LimpiarPagina
        ' detaches it without disposing it; the list of an earlier build is disposed here.
        If _listaApps IsNot Nothing Then
            _construidos.Remove(_listaApps)
            _listaApps.Dispose()
        End If
        _listaApps = New ListaAplicaciones()
        _listaApps.SetBounds(Em(24), Em(78), Em(Colores.AnchoTarjeta), Em(196))
        pagina.Controls.Add(_listaApps)
        _construidos.Add(_listaApps)
        ' Picking an entry in the list runs MostrarAppElegida. btnRestablecer_Click calls the same
        ' method after a reset.
        AddHandler _listaApps.Elegida, _
            Sub(o As Object, a As EventArgs) MostrarAppElegida()

        ' Formulario debajo de la lista: nombre, paquete y los botones de cada
        ' aplicación.
        Dim tarjeta = NuevaTarjeta(pagina)
        ' The list spans 78 to 78+196=274, so starting the card at 288 leaves a 14-unit gap.
        tarjeta.Top = Em(288)
        tarjeta.Height = Em(104)

        _cajaNombre = New CajaTexto()
        PonerControl(NuevaFila(tarjeta, True, "Nombre", "", Colores.AltoFila),
                     _cajaNombre, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        _cajaPaquete = New CajaTexto()
        PonerControl(NuevaFila(tarjeta, False, "Paquete", "Por ejemplo com.empresa.app", Colores.AltoFila),
                     _cajaPaquete, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        ' The card ends at 288+104=392, and 406 keeps the same 14-unit gap before the buttons.
        Dim yBotones As Single = 406
        _btnAgregarApp = NuevoBoton(pagina, "Agregar o cambiar", Simbolo.Lapiz, 24, yBotones)
        ' SetBounds overrides the position given to NuevoBoton and sets an explicit 180 width.
        ' Quitar starts at 214, which is 24+180 plus a 10-unit gap.
        _btnAgregarApp.SetBounds(Em(24), Em(yBotones), Em(180), Em(36))
        AddHandler _btnAgregarApp.Click, _
            Sub(o As Object, a As EventArgs) AgregarAplicacion()
        _btnQuitarApp = NuevoBoton(pagina, "Quitar", Simbolo.Basura, 24, yBotones)
        _btnQuitarApp.SetBounds(Em(214), Em(yBotones), Em(104), Em(36))
        AddHandler _btnQuitarApp.Click, _
            Sub(o As Object, a As EventArgs) QuitarAplicacion()
        ' Starts disabled. Nothing in this method enables it.
        _btnQuitarApp.Enabled = False
    End Sub

#Region "Estructura"

    ' Vacía una página. Los controles que están en _construidos se quitan sin
    ' desecharse; el resto se desecha.
    Private Sub LimpiarPagina(ByVal pagina As Panel)
        ' ToList takes a snapshot first, because removing controls while walking the live Controls
        ' collection would change it mid-loop.
        For Each c As Control In pagina.Controls.Cast(Of Control)().ToList()
            pagina.Controls.Remove(c)
            If Not _construidos.Contains(c) Then c.Dispose()
        Next

        ' Drops disposed entries so _construidos keeps no dead references.
        _construidos.RemoveAll(Function(c) c.IsDisposed)
    End Sub

    ' Acomoda la ventana: barra de título, viñetas, páginas y pie.
    Private Sub AcomodarVentana()
        pnlTitulo.SetBounds(0, 0, Em(AnchoTarjetaVentana), Em(56))
        picIcono.SetBounds(Em(21), Em(15), Em(26), Em(26))
        lblTitulo.Text = "Configurar"
        lblTitulo.ForeColor = Color.White
        lblTitulo.SetBounds(Em(64), Em(8), Em(420), Em(22))
        lblTitulo.Font = Letra(16, 600)
        lblSubtitulo.Text = "Soporte Móvil · Ejemplo Soluciones"
        ' Alpha 217 of 255 makes the subtitle white at about 85% opacity. The version label below
        ' uses 230, about 90%.
        lblSubtitulo.ForeColor = Color.FromArgb(217, 255, 255, 255)
        lblSubtitulo.SetBounds(Em(64), Em(30), Em(420), Em(18))
        lblSubtitulo.Font = Letra(12, 400)
        btnCerrar.SetBounds(Em(856), Em(12), Em(32), Em(32))
        lblVersion.SetBounds(Em(696), Em(19), Em(150), Em(18))
        lblVersion.Font = Letra(12.5F, 400)
        lblVersion.ForeColor = Color.FromArgb(230, 255, 255, 255)

        ' The sidebar sits under the 56-unit title bar and is 524 units tall. The pages use the
        ' same band, and the footer starts at 56+524=580.
        pnlSecciones.SetBounds(0, Em(56), Em(200), Em(524))
        btnGeneral.Simbolo = Simbolo.Ajustes
        btnEquipo.Simbolo = Simbolo.Telefono
        btnVideo.Simbolo = Simbolo.Pantalla
        btnAudio.Simbolo = Simbolo.VolumenSubir
        btnGrabacion.Simbolo = Simbolo.Disco
        btnAplicaciones.Simbolo = Simbolo.Lista
        ' Buttons are stacked in pnlSecciones.Controls order, not in the order set above. Each is
        ' 38 tall on a 42 step, so the tops fall at 14, 56, 98 and so on with a 4-unit gap.
        Dim arriba As Integer = 14
        For Each b As BotonBarra In pnlSecciones.Controls.OfType(Of BotonBarra)()
            b.SetBounds(Em(8), Em(arriba), Em(184), Em(38))
            arriba += 42
        Next

        For Each pagina As Panel In {pagGeneral, pagEquipo, pagVideo, pagAudio, _
                                     pagGrabacion, pagAplicaciones, pagRemoto}
            ' Every page gets the same rectangle, so only Visible, set in VerSeccion, decides
            ' which one shows.
            pagina.SetBounds(Em(200), Em(56), Em(700), Em(524))
            pagina.BackColor = Colores.Fondo
        Next

        ' El pie, con "Guardar" a la derecha y "Cancelar" a la izquierda.
        pnlPie.SetBounds(0, Em(580), Em(AnchoTarjetaVentana), Em(60))
        ' The designer's button is hidden and replaced by a BotonBarra. The Nothing check makes
        ' sure repeated layout calls never add a second button or a second Click handler.
        btnGuardar.Visible = False
        If _botonGuardar Is Nothing Then
            _botonGuardar = New BotonBarra() With {.Text = "Guardar", .Principal = True, .TabStop = False}
            AddHandler _botonGuardar.Click, _
                Sub(o As Object, a As EventArgs) Guardar()
            pnlPie.Controls.Add(_botonGuardar)
            _construidos.Add(_botonGuardar)
        End If
        _botonGuardar.SinIcono = True
        _botonGuardar.Centrado = True
        ' Guardar spans 776 to 880. Cancelar spans 666 to 766, leaving a 10-unit gap between them.
        _botonGuardar.SetBounds(Em(776), Em(12), Em(104), Em(36))
        btnCancelar.Text = "Cancelar"
        btnCancelar.SinIcono = True
        btnCancelar.Centrado = True
        btnCancelar.SetBounds(Em(666), Em(12), Em(100), Em(36))

        btnRestablecer.SetBounds(Em(20), Em(12), Em(200), Em(36))
        btnRestablecer.Text = "Restablecer valores"
        btnRestablecer.Simbolo = Simbolo.Actualizar
        btnRestablecer.Borde = True
    End Sub

    ' Vuelve a hacer la región redondeada de las tarjetas con su tamaño actual.
    Private Sub AjustarDibujos()
        For Each pagina As Panel In {pagGeneral, pagEquipo, pagVideo, pagAudio, _
                                    pagGrabacion, pagAplicaciones, pagRemoto}
            For Each tarjeta As Panel In pagina.Controls.OfType(Of Panel)()
                ' Only panels that hold a child panel are treated as cards; other panels keep
                ' their region.
                If tarjeta.Controls.OfType(Of Panel)().Any() Then
                    ' A Region does not follow a resize, so it is rebuilt from the current size.
                    ' The 10-unit radius is multiplied by _escala, and the path is disposed once
                    ' the Region has been built from it.
                    Using redondo = Dibujo.Redondeado(New RectangleF(0, 0, tarjeta.Width, tarjeta.Height), 10.0! * _escala)
                        tarjeta.Region = New Region(redondo)
                    End Using
                    tarjeta.Invalidate()
                End If
            Next
        Next
    End Sub

    ' Pinta una tarjeta blanca redondeada con su orilla.
    Private Sub PintarTarjeta(ByVal tarjeta As Panel, ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing with the page color fills the corners outside the rounded box.
        g.Clear(Colores.Fondo)
        Dim estado = g.Save()
        ' Preparar returns the scale now applied to g. Dividing the pixel size by it gives drawing
        ' units, and the 0.5 offset and 1.5 trim keep the border inside the control. For example,
        ' 400 px at s=2 gives a box 198.5 wide.
        Dim s As Single = Dibujo.Preparar(g)
        Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, _
                                      tarjeta.Width / s - 1.5F, _
                                      tarjeta.Height / s - 1.5F), _
                    Color.White, Colores.Borde, 10.0!)
        ' Restoring the saved state keeps the transform from leaking into later painting of this
        ' Graphics.
        g.Restore(estado)
    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
        Icon = Recursos.Icono()
        Text = "Configurar - Soporte Móvil Ejemplo Soluciones"
        ' Keeps only the text before any '+', so "1.4.0+abc" shows as "Versión 1.4.0".
        lblVersion.Text = "Versión " & Application.ProductVersion.Split("+"c)(0)

        ' The catalog is loaded before the window is prepared. Preferences, the client key, the
        ' remote state and the startup toggle are filled in afterward, and the General section is
        ' shown last.
        _aplicaciones = ServicioEquipos.Catalogo()
        PrepararVentana()
        picIcono.Image = FrmPrincipal.Reducida(Recursos.Imagen("soporte.png"), picIcono.Size)

        MostrarPreferencias(Preferencias.Actual)
        _cajaCliente.Text = Ajustes.Cliente
        MostrarClienteRemoto()
        _interConWindows.Encendido = ServicioInicio.ConWindows

        MostrarAplicaciones()
        VerSeccion(btnGeneral)
    End Sub

    ' Cada viñeta abre su página y cubre el resto con un clic.
    Private Sub Seccion_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnGeneral.Click, btnEquipo.Click, btnVideo.Click, btnAudio.Click, _
                btnGrabacion.Click, btnAplicaciones.Click, btnRemoto.Click
        ' The Handles list holds only sidebar buttons, so this cast holds for every sender.
        VerSeccion(DirectCast(sender, Button))
    End Sub

    ' Muestra la página de la viñeta escogida y oculta el resto, iluminando
    ' solo el renglón al que se dio clic. El nombre de la viñeta (por ejemplo
    ' btnGeneral) indica el nombre de la página, así no hay una tabla que
    ' mantener al hilo.
    Private Sub VerSeccion(ByVal elegido As Button)
        For Each b As BotonBarra In pnlSecciones.Controls.OfType(Of BotonBarra)()
            Dim ver As Boolean = Object.ReferenceEquals(b, elegido)
            b.Activo = ver
            ' The page name comes from the button name: "btnGeneral".Substring(3) gives "General",
            ' which maps to "pagGeneral" inside _lienzo. When no control has that name, Controls
            ' returns Nothing and only Activo changes.
            Dim pagina = _lienzo.Controls("pag" & b.Name.Substring(3))
            If pagina IsNot Nothing Then pagina.Visible = ver
        Next

        ' The remote page reloads its state only when it is opened and after its detail panel
        ' exists.
        If Object.ReferenceEquals(elegido, btnRemoto) AndAlso _panelDetalleRemoto IsNot Nothing Then RefrescarRemoto()
    End Sub

    Private Sub pnlTitulo_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlTitulo.Paint
        Dim g = e.Graphics
        Dim estado = g.Save()
        Dibujo.Preparar(g)
        ' Draws a 36-unit white rounded square behind the icon. The icon sits at (21,15) with size
        ' 26, which is inset 5 units on each side.
        Dibujo.Caja(g, New RectangleF(16, 10, 36, 36), Color.White, Color.White, 8)
        g.Restore(estado)
    End Sub

    Private Sub pnlSecciones_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlSecciones.Paint
        Using lapizBarra As New Pen(Dibujo.LineaFicha)
            ' Width-1 puts the divider on the last visible pixel column.
            e.Graphics.DrawLine(lapizBarra, pnlSecciones.Width - 1, 0, pnlSecciones.Width - 1, pnlSecciones.Height)
        End Using
    End Sub

    Private Sub pnlPie_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlPie.Paint
        Using lapizBarra As New Pen(Dibujo.LineaFicha)
            e.Graphics.DrawLine(lapizBarra, 0, 0, pnlPie.Width, 0)
        End Using
    End Sub

    Private Sub btnRestablecer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRestablecer.Click
        ' A fresh Preferencias is shown instead of Preferencias.Actual, so the defaults appear in
        ' the controls.
        MostrarPreferencias(New Preferencias())
        ' The startup toggle is read from ServicioInicio rather than from the object passed to
        ' MostrarPreferencias, so it is cleared separately.
        _interConWindows.Encendido = False
        MostrarAppElegida()
    End Sub

    Private Sub btnGuardar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGuardar.Click
        Guardar()
    End Sub

    ' Registra la falla completa y muestra un mensaje general.
    Private Sub Informar(ByVal ex As Exception)
        ' The log gets the full exception text with its stack trace, while the user sees only
        ' Message.
        Registro.Escribir(ex.ToString())
        Mensajes.Falla(Me, ex.Message)
    End Sub

    Private Sub Barra_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) _
        Handles pnlTitulo.MouseDown, picIcono.MouseDown, lblTitulo.MouseDown, _
                lblSubtitulo.MouseDown, lblVersion.MouseDown
        ' Only the left button starts a window drag.
        If e.Button = MouseButtons.Left Then Ventanas.Arrastrar(Handle)
    End Sub

    Private Sub btnCerrar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCerrar.Click
        Close()
    End Sub

#Region "Servidor y sesión remota"

    ' El botón junto a la dirección del servidor cambia de estado al pulsarse:
    ' "Cambiar" habilita la caja para escribir; "Probar" verifica en vivo que
    ' el servidor responda antes de guardarlo.
    Private Async Sub CambiarServidor()
        ' The first click only unlocks the box and relabels the button. The second click
        ' validates, tests and saves.
        If _cajaServidor.SoloLectura Then
            _cajaServidor.SoloLectura = False
            _cajaServidor.Enfocar()
            _btnCambiarServidor.Text = "Probar"
            Return
        End If
        Dim direccion = _cajaServidor.Text.Trim()
        ' The quick check runs first. A non-empty result stops the method before any network test.
        Dim falla = ServicioRemoto.RevisarServidor(direccion)
        If falla <> "" Then
            Mensajes.Aviso(Me, "Servidor", falla, Simbolo.Informacion)
            Return
        End If
        ' The button is disabled during the await so a second test cannot start.
        _btnCambiarServidor.Enabled = False
        Try
            Dim problema As String = Await ServicioRemoto.ProbarServidorAsync(direccion)
            If problema <> "" Then
                Mensajes.Aviso(Me, "No se cambió el servidor", problema & " Se deja la dirección anterior.", Simbolo.Informacion)
                ' A failed probe restores the saved address and locks the box again.
                _cajaServidor.Text = Preferencias.Actual.Servidor
                _cajaServidor.SoloLectura = True
                _btnCambiarServidor.Text = "Cambiar"
                Return
            End If
            ' A passing probe saves the address at once, without waiting for Guardar.
            Preferencias.Actual.Servidor = direccion
            Preferencias.Actual.Guardar()
            _cajaServidor.Text = direccion
            _cajaServidor.SoloLectura = True
            _btnCambiarServidor.Text = "Cambiar"
        Catch ex As Exception
            Informar(ex)
        Finally
            ' The Finally block re-enables the button on every path, including the Return inside
            ' the Try.
            If _btnCambiarServidor IsNot Nothing Then _btnCambiarServidor.Enabled = True
        End Try
    End Sub

    Private Async Sub ConectarRemoto()
        Dim clave As String = _cajaClaveRemota.Text.Trim()
        If clave = "" Then
            Mensajes.Aviso(Me, "Falta la clave", "Escriba la clave del cliente que le entregó Ejemplo Soluciones.", Simbolo.Informacion)
            Return
        End If
        ' Se registra en el servidor escrito en la caja, que queda guardado.
        Dim falla = ServicioRemoto.RevisarServidor(_cajaServidor.Text)
        If falla <> "" Then Mensajes.Aviso(Me, "Servidor", falla, Simbolo.Informacion) : Return
        Preferencias.Actual.Servidor = _cajaServidor.Text.Trim()
        Preferencias.Actual.Guardar()
        Dim equipo As String = _cajaNombrePcRemota.Text.Trim()
        ' An empty computer name falls back to Environment.MachineName.
        If equipo = "" Then equipo = Environment.MachineName
        If _btnConectarRemoto IsNot Nothing Then _btnConectarRemoto.Enabled = False
        Try
            Await ServicioRemoto.RegistrarAsync(clave, equipo)
        Catch ex As FalloRemoto
            ' A FalloRemoto is shown as a plain notice. Any other exception goes through Informar,
            ' which also logs it.
            Mensajes.Aviso(Me, "No se pudo conectar", ex.Message, Simbolo.Informacion)
        Catch ex As Exception
            Informar(ex)
        Finally
            If _btnConectarRemoto IsNot Nothing Then _btnConectarRemoto.Enabled = True
            ' The remote panel is refreshed in Finally so it reflects the outcome, success or not.
            RefrescarRemoto()
        End Try
    End Sub

    Private Async Sub IngresarRemoto()
        ' Each box may be Nothing, and then its value is read as an empty string.
        Dim correo As String = If(_cajaCorreo Is Nothing, "", _cajaCorreo.Text.Trim())
        Dim contrasena As String = If(_cajaContrasena Is Nothing, "", _cajaContrasena.Text)
        Dim celular As String = If(_cajaCelular Is Nothing, "", _cajaCelular.Text.Trim())
        If correo = "" OrElse contrasena = "" Then
            Mensajes.Aviso(Me, "Faltan datos", "Escriba su correo y su contraseña.", Simbolo.Informacion)
            Return
        End If
        ' The code is required only while ServicioRemoto.FaltaCodigo is true. Only its length of 6
        ' is checked, not whether it is all digits.
        If ServicioRemoto.FaltaCodigo AndAlso celular.Length <> 6 Then
            Mensajes.Aviso(Me, "Falta el código", "Escriba los 6 dígitos de la aplicación de códigos de su celular.", Simbolo.Informacion)
            Return
        End If
        If _btnIngresarRemoto IsNot Nothing Then _btnIngresarRemoto.Enabled = False
        Try
            Dim listo As Boolean = Await ServicioRemoto.IngresarAsync(correo, contrasena, celular, _interRecordarRemoto.Encendido)
            ' A False result means sign-in is not finished. The notice text comes from
            ' ServicioRemoto.Aviso.
            If Not listo Then Mensajes.Aviso(Me, "Código del celular", ServicioRemoto.Aviso, Simbolo.Informacion)
        Catch ex As FalloRemoto
            Mensajes.Aviso(Me, "No se pudo iniciar sesión", ex.Message, Simbolo.Informacion)
        Catch ex As Exception
            Informar(ex)
        Finally
            If _btnIngresarRemoto IsNot Nothing Then _btnIngresarRemoto.Enabled = True
            RefrescarRemoto()
            ' After the refresh, the email and password are written back while a code is still
            ' needed, so the next attempt only needs the code.
            If ServicioRemoto.FaltaCodigo Then
                _cajaCorreo.Text = correo
                _cajaContrasena.Text = contrasena
            End If
        End Try
    End Sub

    Private Async Sub CerrarSesionRemota()
        Try
            Await ServicioRemoto.SalirAsync()
        Catch ex As Exception
            ' Sign-out errors are only logged; the user gets no message.
            Registro.Escribir(ex.ToString())
        Finally
            RefrescarRemoto()
        End Try
    End Sub

#End Region

End Class
