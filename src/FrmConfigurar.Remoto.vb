Imports System.Drawing.Drawing2D

Partial Public Class FrmConfigurar
    Inherits System.Windows.Forms.Form

    '==============================================================================
    '   Vistas de la ventana: el menú con los módulos a la izquierda y, adentro, la
    '   página que corresponde. Tarjetas de ajustes, interruptores y boletines de
    '   aviso. Parte del diseño del administrador, hecho a mano, sin el diseñador
    '   de formularios.
    '==============================================================================

#Region "Remoto"

    '   Página del modo remoto: el interruptor, el servidor y la clave del cliente,
    '   la lista de los equipos en línea y los pasos para aprobar. Todo lo mueve
    '   ServicioRemoto; aquí solo se pinta. La tarjeta se redibuja con
    '   ServicioRemoto.Cambio.

    '   Altura de la franja de estado, del titular hasta la barra del progreso
    '   y el renglón que anuncia el tiempo restante.
    Private Const AltoEstadoRemoto As Single = 86.0F
    '   Alto de los puntos del aprobador y del indicador de pasos.
    Private Const AltoPasosRemoto As Single = 20.0F

    ' Armado de la página.
    Private Sub ConstruirRemoto()
        ' Clears the page first, so calling this again does not stack a second set of controls.
        Dim pag = Me.pagRemoto
        LimpiarPagina(pag)
        pag.AutoScroll = True
        PonerTitulo(pag, "Modo remoto",
            "Los equipos de su empresa que estén en línea aparecen solos en la lista, junto a los de cable y Wi-Fi.")

        ' El interruptor principal y, si está activo, los datos del acceso.
        Dim tarjeta = NuevaTarjeta(pag)
        Me._tarjetaRemota = tarjeta
        ' Full height holds three rows of 52 plus the server, key and name rows; RefrescarRemoto
        ' shrinks it to a single row when the mode is off.
        tarjeta.Height = Em(208)
        Dim fila = NuevaFila(tarjeta, True, "Activar modo remoto",
            "Si lo apaga, Soporte Móvil sigue funcionando por USB y Wi-Fi local.", Colores.AltoFila)
        Me._interRemoto = New Interruptor()
        PonerInterruptor(fila, Me._interRemoto, Colores.AltoFila)
        ' The switch only forwards to CambiarModoRemoto, which applies the new state and refreshes
        ' the page.
        AddHandler _interRemoto.Cambiar, Sub(o, a) CambiarModoRemoto()

        Me._filaServidorRemota = NuevaFila(tarjeta, False, "Servidor", "Donde está el servidor de soporte remoto.", Colores.AltoFila)
        Me._cajaServidor = New CajaTexto() With {.Limite = 120}
        PonerControl(Me._filaServidorRemota, Me._cajaServidor, Colores.AnchoCampoCambiar, Colores.AltoCampo, Colores.AltoFila)
        '   La dirección del servidor se cambia con el botón.
        Me._btnCambiarServidor = New BotonBarra() With {.Text = "Cambiar", .Borde = True, .SinIcono = True, .TabStop = False}
        ' Placed at the right end of the row, over the same row as the text box; it is shown only
        ' while the fields are locked.
        Me._btnCambiarServidor.SetBounds(Em(550), Em(9), Em(84), Em(34))
        Me._filaServidorRemota.Controls.Add(Me._btnCambiarServidor)
        Me._construidos.Add(Me._btnCambiarServidor)
        AddHandler Me._btnCambiarServidor.Click, Sub(o, a) CambiarServidor()

        Me._filaClaveRemota = NuevaFila(tarjeta, False, "Clave del cliente", "La que le entregó SELBENOR.", Colores.AltoFila)
        Me._cajaClaveRemota = New CajaTexto() With {.Limite = 40}
        PonerControl(Me._filaClaveRemota, Me._cajaClaveRemota, Colores.AnchoCampoCambiar, Colores.AltoCampo, Colores.AltoFila)
        '   Cambiar la clave olvida la aprobación y hay que pedirla otra vez.
        Me._btnCambiarClave = New BotonBarra() With {.Text = "Cambiar", .Borde = True, .SinIcono = True, .TabStop = False}
        Me._btnCambiarClave.SetBounds(Em(550), Em(9), Em(84), Em(34))
        Me._filaClaveRemota.Controls.Add(Me._btnCambiarClave)
        Me._construidos.Add(Me._btnCambiarClave)
        AddHandler Me._btnCambiarClave.Click, Sub(o, a) CambiarClaveCliente()

        Me._filaNombreRemota = NuevaFila(tarjeta, False, "Nombre de esta PC", "Así la ve el administrador en la web.", Colores.AltoFila)
        Me._cajaNombrePcRemota = New CajaTexto() With {.Limite = 40}
        PonerControl(Me._filaNombreRemota, Me._cajaNombrePcRemota, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        '   Estado de la sesión, restante de sesión y detalles
        Me._panelEstadoRemoto = New Panel() With {.BackColor = Colores.Fondo}
        Me._panelEstadoRemoto.SetBounds(Em(24), Em(226), Em(Colores.AnchoTarjeta), Em(AltoEstadoRemoto))
        AddHandler Me._panelEstadoRemoto.Paint, AddressOf PintarEstadoRemoto
        pag.Controls.Add(Me._panelEstadoRemoto)
        Me._construidos.Add(Me._panelEstadoRemoto)

        Me._panelPasosRemoto = New Panel() With {.BackColor = Colores.Fondo}
        Me._panelPasosRemoto.SetBounds(Em(24), Em(308), Em(Colores.AnchoTarjeta), Em(AltoPasosRemoto))
        AddHandler Me._panelPasosRemoto.Paint, AddressOf PintarPasosRemoto
        pag.Controls.Add(Me._panelPasosRemoto)
        Me._construidos.Add(Me._panelPasosRemoto)

        Me._panelDetalleRemoto = New Panel() With {.BackColor = Colores.Fondo}
        Me._panelDetalleRemoto.SetBounds(Em(24), Em(336), Em(Colores.AnchoTarjeta), Em(Colores.AltoFila))
        AddHandler Me._panelDetalleRemoto.Paint,
            Sub(o, a) PintarTarjeta(CType(o, Panel), a)
        pag.Controls.Add(Me._panelDetalleRemoto)
        Me._construidos.Add(Me._panelDetalleRemoto)
        ' The new panel is empty, so the next RefrescarRemoto fills it whatever the situation.
        Me._detalleArmado = ""
        ' Clips the card to rounded corners. The Region is fixed-size, so it must be rebuilt
        ' whenever the height changes, as RefrescarRemoto does.
        Using rr As GraphicsPath = Dibujo.Redondeado(
                New RectangleF(0, 0, Em(Colores.AnchoTarjeta), Em(208)), 10.0F * Me._escala)
            tarjeta.Region = New Region(rr)
        End Using

        ' From here on, any service change repaints the page; the handler checks first whether the
        ' form is still alive.
        AddHandler ServicioRemoto.Cambio, AddressOf RemotoCambio
        ' The first refresh sets visibility and heights and builds the detail card for the current
        ' situation.
        RefrescarRemoto()
    End Sub

    '   Pone la página al día con el estado del servicio.
    Private Sub RefrescarRemoto()
        ' Guard: before ConstruirRemoto has run, the controls do not exist and there is nothing to
        ' update.
        If Me._interRemoto Is Nothing Then Exit Sub

        '   El servidor y la clave solo se pueden cambiar mientras no hay sesión:
        '   en línea o por aprobar quedan fijos y se desbloquean al cerrarla.
        Dim situ = ServicioRemoto.Situacion
        ' Locked in "pendiente", "aprobada" and "sesion". Editable only when not connected or
        ' switched off.
        Dim bloquear = (situ <> "sinconectar" AndAlso situ <> "apagado")

        Me._interRemoto.Encendido = ServicioRemoto.Actual.Activo
        MostrarClienteRemoto()
        ' A box with focus is not overwritten, so text the user is typing survives an incoming
        ' refresh.
        If Not Me._cajaNombrePcRemota.ContainsFocus Then _
            Me._cajaNombrePcRemota.Text = ServicioRemoto.NombreDeEstaPc
        '   Servidor
        If Not Me._cajaServidor.ContainsFocus Then Me._cajaServidor.Text = Preferencias.Actual.Servidor
        Me._cajaServidor.SoloLectura = bloquear
        ' The Cambiar button appears only while locked. In the editable states the box itself is
        ' open for input.
        Me._btnCambiarServidor.Visible = bloquear
        If bloquear Then Me._btnCambiarServidor.Text = "Cambiar"
        Me._filaServidorRemota.Visible = (situ <> "apagado")
        '   Clave
        Me._cajaClaveRemota.SoloLectura = bloquear
        ' While locked, the box shows ServicioRemoto.ClaveVisible. In the editable states its text
        ' is left as typed.
        If bloquear Then Me._cajaClaveRemota.Text = ServicioRemoto.ClaveVisible
        ' Sin registro, la clave enmascarada que quedó no sirve para conectar.
        If Not bloquear AndAlso Me._cajaClaveRemota.Text.StartsWith("•") Then Me._cajaClaveRemota.Text = ""
        Me._btnCambiarClave.Visible = bloquear
        Me._filaClaveRemota.Visible = (situ <> "apagado")
        Me._filaNombreRemota.Visible = (situ <> "apagado")
        '   Alto de la tarjeta
        Dim altoTarjeta = If(situ = "apagado", Colores.AltoFila, 208.0F)
        Me._tarjetaRemota.SetBounds(Em(24), Em(78), Em(Colores.AnchoTarjeta), Em(altoTarjeta))
        Using rr As GraphicsPath = Dibujo.Redondeado(
                    New RectangleF(0, 0, Em(Colores.AnchoTarjeta), Em(altoTarjeta)), 10.0F * Me._escala)
            Dim anterior = Me._tarjetaRemota.Region
            Me._tarjetaRemota.Region = New Region(rr)
            anterior?.Dispose()
        End Using
        Me._tarjetaRemota.Invalidate()
        ' Status and steps are shown while there is a request or a session. Details are shown when
        ' there is something to act on: connecting, signing in or the open session. In "pendiente"
        ' only status and steps appear; in "apagado" none of the three.
        Me._panelEstadoRemoto.Visible = (situ = "pendiente" OrElse situ = "aprobada" OrElse situ = "sesion")
        Me._panelPasosRemoto.Visible = Me._panelEstadoRemoto.Visible
        Me._panelDetalleRemoto.Visible = (situ = "sinconectar" OrElse situ = "aprobada" OrElse situ = "sesion")

        '   El punto verde del botón va con la sesión.
        Me.btnRemoto.Punto = ServicioRemoto.EnSesion
        Me.btnRemoto.Invalidate()

        ' Must run after the visibility and card height are set, since it stacks the panels from
        ' them.
        AcomodarRemoto()

        '   El recuadro de detalles se rehace solo al cambiar la situación, o al
        '   completarse el código; así, con la web tecleando el estado seguido, no
        '   se reconstruye a cada toque ni se pierden las respuestas de las cajas.
        Dim llave = situ & If(ServicioRemoto.FaltaCodigo, "+codigo", "")
        If llave <> Me._detalleArmado Then
            Me._detalleArmado = llave
            ArmarDetalleRemoto()
        End If

        ' Status and steps are repainted on every refresh because their paint handlers read the
        ' live service state.
        Me._panelEstadoRemoto.Invalidate()
        Me._panelPasosRemoto.Invalidate()
    End Sub

    '   La caja del cliente queda de solo lectura mientras el modo remoto está
    '   activo y entonces muestra el cliente de los ajustes.
    Private Sub MostrarClienteRemoto()
        If Me._cajaCliente Is Nothing Then Exit Sub
        ' Uses the same flag as the switch: with the mode active, the box shows Ajustes.Cliente
        ' and cannot be edited.
        Me._cajaCliente.SoloLectura = ServicioRemoto.Actual.Activo
        If ServicioRemoto.Actual.Activo Then _
            Me._cajaCliente.Text = Ajustes.Cliente
    End Sub

    ''' <summary>
    ''' Raised by ServicioRemoto. The form may already be closing or the page not yet built, so in
    ''' those cases the refresh is skipped.
    ''' </summary>
    Private Sub RemotoCambio(sender As Object, e As EventArgs)
        If Me.IsDisposed OrElse Me.Disposing OrElse Me._panelDetalleRemoto Is Nothing Then Exit Sub
        RefrescarRemoto()
    End Sub

    '   Acomoda la franja de estado, los pasos y el recuadro de detalles según lo
    '   visible.
    Private Sub AcomodarRemoto()
        ' Works in unscaled units: the card's top of 78, its height divided by _escala, and a gap
        ' of 10. Example at _escala 1 with the full card: y = 78 + 208 + 10 = 296. Status goes at
        ' 296 (86 tall plus an 8 gap), steps at 390 (20 plus 8), and details at 418. When status
        ' is hidden, details go straight to 296.
        Dim y = 78 + Me._tarjetaRemota.Height / Me._escala + 10
        If Me._panelEstadoRemoto.Visible Then
            Me._panelEstadoRemoto.SetBounds(Em(24), Em(y), Em(Colores.AnchoTarjeta), Em(AltoEstadoRemoto))
            y += 94
            Me._panelPasosRemoto.SetBounds(Em(24), Em(y), Em(Colores.AnchoTarjeta), Em(AltoPasosRemoto))
            y += 28
        End If
        ' Only left and top are set here; the width and height come from AjustarAltoDetalle when
        ' the card is built.
        Me._panelDetalleRemoto.Left = Em(24)
        Me._panelDetalleRemoto.Top = Em(y)
    End Sub

    '   Arma el recuadro de detalles según la situación: conectar esta PC, el
    '   ingreso del técnico o la sesión abierta.
    Private Sub ArmarDetalleRemoto()
        If Me._panelDetalleRemoto Is Nothing Then Exit Sub
        Me._panelDetalleRemoto.SuspendLayout()
        ' Copied to a list first, because removing from Controls while enumerating it would alter
        ' the collection being looped over. Each removed control is disposed, since nothing else
        ' holds it.
        For Each v In Me._panelDetalleRemoto.Controls.Cast(Of Control).ToList()
            Me._panelDetalleRemoto.Controls.Remove(v)
            v.Dispose()
        Next
        ' Cleared so that handlers such as CambiarRecordar find Nothing instead of a disposed
        ' control when the new situation does not rebuild them.
        Me._cajaCorreo = Nothing : Me._cajaContrasena = Nothing
        Me._cajaCelular = Nothing : Me._interRecordarRemoto = Nothing
        Me._btnConectarRemoto = Nothing : Me._btnIngresarRemoto = Nothing
        Me._btnSalirRemoto = Nothing

        Dim situ = ServicioRemoto.Situacion
        Try
            ' "pendiente" and "apagado" build nothing; the card is hidden in those states anyway.
            Select Case situ
                Case "sinconectar"
                    ArmarSinConectar()
                Case "aprobada"
                    ArmarIngreso()
                Case "sesion"
                    ArmarSesion()
            End Select
        Finally
            Me._panelDetalleRemoto.ResumeLayout()
            Me._panelDetalleRemoto.Invalidate()
        End Try
    End Sub

    Private Sub ArmarSinConectar()
        Dim fila = NuevaFila(Me._panelDetalleRemoto, True, "Conectar esta PC", "Se registra y espera la aprobación.", Colores.AltoFila)
        Me._btnConectarRemoto = New BotonBarra() With {.Text = "Conectar", .Principal = True, .SoloIcono = False,
                                                       .SinIcono = True, .Centrado = True, .TabStop = False}
        Me._btnConectarRemoto.SetBounds(Em(334), Em(9), Em(300), Em(34))
        AddHandler Me._btnConectarRemoto.Click, Sub(o, a) ConectarRemoto()
        fila.Controls.Add(Me._btnConectarRemoto)
        Me._construidos.Add(Me._btnConectarRemoto)
        ' A single row, so the card is 52 tall.
        AjustarAltoDetalle(Colores.AltoFila)
    End Sub

    Private Sub ArmarIngreso()
        '   El correo guardado se trae ya puesto; el código del celular solo se
        '   pide cuando falta.
        Dim filaCorreo = NuevaFila(Me._panelDetalleRemoto, True, "Correo", "El de su cuenta de técnico.", Colores.AltoFila)
        Me._cajaCorreo = New CajaTexto() With {.Limite = 80}
        ' An empty saved address leaves the box blank for the technician to type.
        If ServicioRemoto.CorreoGuardado <> "" Then _
            Me._cajaCorreo.Text = ServicioRemoto.CorreoGuardado
        PonerControl(filaCorreo, Me._cajaCorreo, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        Dim filaContrasena = NuevaFila(Me._panelDetalleRemoto, False, "Contraseña", "", Colores.AltoFila)
        Me._cajaContrasena = New CajaTexto() With {.EsContrasena = True, .Limite = 80}
        PonerControl(filaContrasena, Me._cajaContrasena, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)

        ' The six-digit code row exists only while the service asks for it. Because the key
        ' includes "+codigo", a change in this flag rebuilds the card.
        If ServicioRemoto.FaltaCodigo Then
            Dim filaCelular = NuevaFila(Me._panelDetalleRemoto, False, "Código del celular",
                           "Los 6 dígitos de la aplicación de códigos.", Colores.AltoFila)
            Me._cajaCelular = New CajaTexto() With {.Limite = 6}
            PonerControl(filaCelular, Me._cajaCelular, Colores.AnchoCampo, Colores.AltoCampo, Colores.AltoFila)
        End If

        Dim filaRecordar = NuevaFila(Me._panelDetalleRemoto, False, "Recordar la sesión en esta PC",
                       "No se vuelve a pedir el usuario al abrir Soporte Móvil.", Colores.AltoFila)
        ' Unlike the in-session version, this switch has no handler: here the choice is only shown
        ' in the form.
        Me._interRecordarRemoto = New Interruptor() With {.Encendido = ServicioRemoto.Actual.Recordar}
        PonerInterruptor(filaRecordar, Me._interRecordarRemoto, Colores.AltoFila)

        '   Ingresar.
        Dim filaIngresar = NuevaFila(Me._panelDetalleRemoto, False, "Iniciar sesión",
                       "Con su correo y contraseña de técnico.", Colores.AltoFila)
        Me._btnIngresarRemoto = New BotonBarra() With {.Text = "Iniciar sesión", .Principal = True,
                                                       .SinIcono = True, .Centrado = True, .TabStop = False}
        Me._btnIngresarRemoto.SetBounds(Em(334), Em(9), Em(300), Em(34))
        AddHandler Me._btnIngresarRemoto.Click, Sub(o, a) IngresarRemoto()
        filaIngresar.Controls.Add(Me._btnIngresarRemoto)
        Me._construidos.Add(Me._btnIngresarRemoto)

        ' One row each for email, password, remember and sign in gives 4 × 52 = 208. With the code
        ' row it is 5 × 52 = 260.
        AjustarAltoDetalle(Colores.AltoFila * If(ServicioRemoto.FaltaCodigo, 5, 4))
    End Sub

    '   En sesión: el techo con el botón de cerrar la sesión, el parámetro de
    '   recordar, que guarda al cambiar, y la lista de los equipos en línea.
    Private Sub ArmarSesion()
        'Techo: un botón a la derecha.
        Dim techo As New Panel() With {.BackColor = Color.White}
        ' The header spans the whole detail card at 70 tall; PintarSesionRemota draws on it.
        techo.SetBounds(0, 0, Me._panelDetalleRemoto.Width, Em(70))
        AddHandler techo.Paint, AddressOf PintarSesionRemota
        Me._panelDetalleRemoto.Controls.Add(techo)
        Me._construidos.Add(techo)

        '   Cerrar sesión.
        Me._btnSalirRemoto = New BotonBarra() With {.Text = "Cerrar sesión",
                                                    .Borde = True, .Simbolo = Simbolo.Cerrar, .TabStop = False}
        ' Right-aligned: the header width minus a 24 margin minus the button's own 150.
        Me._btnSalirRemoto.SetBounds(techo.Width - Em(24) - Em(150), Em(17), Em(150), Em(36))
        AddHandler Me._btnSalirRemoto.Click, Sub(o, a) CerrarSesionRemota()
        techo.Controls.Add(Me._btnSalirRemoto)
        Me._construidos.Add(Me._btnSalirRemoto)

        '   El parámetro de recordar, justo bajo el techo, guarda al apretarlo.
        Dim filaRecordar = NuevaFila(Me._panelDetalleRemoto, False, "Recordar la sesión en esta PC",
                       "No se vuelve a pedir el usuario al abrir Soporte Móvil.", Colores.AltoFila)
        Me._interRecordarRemoto = New Interruptor() With {.Encendido = ServicioRemoto.Actual.Recordar}
        PonerInterruptor(filaRecordar, Me._interRecordarRemoto, Colores.AltoFila)
        ' In session the switch saves immediately through CambiarRecordar, with no sign-in button
        ' to confirm.
        AddHandler Me._interRecordarRemoto.Cambiar, Sub(o, a) CambiarRecordar()

        '   La lista de los equipos en línea.
        Dim lista As New Panel() With {.BackColor = Color.White}
        ' The list starts at 122, below the header and the remember row. Its 92 of height makes
        ' the card's total 122 + 92 = 214.
        lista.SetBounds(0, Em(122), Me._panelDetalleRemoto.Width, Em(92))
        AddHandler lista.Paint, AddressOf PintarListaRemota
        Me._panelDetalleRemoto.Controls.Add(lista)
        Me._construidos.Add(lista)
        AjustarAltoDetalle(214)
    End Sub

    '   Ajusta la tarjeta del detalle a un alto y su recorte.
    Private Sub AjustarAltoDetalle(alto As Single)
        ' The width is always 652; only the height varies with the situation.
        Dim w = Em(Colores.AnchoTarjeta), h = Em(alto)
        ' Keeps the current top, which AcomodarRemoto set or will set, and changes only the size.
        Me._panelDetalleRemoto.SetBounds(Em(24), Me._panelDetalleRemoto.Top, w, h)
        ' Same rounded clip as the main card, rebuilt for the new height.
        Using rr As GraphicsPath = Dibujo.Redondeado(New RectangleF(0, 0, w, h), 10.0F * Me._escala)
            Me._panelDetalleRemoto.Region = New Region(rr)
        End Using
    End Sub

    ' Prender o apagar el modo remoto.
    Private Sub CambiarModoRemoto()
        ' Applies the switch's new state to the service first, so the refresh reads the new
        ' situation.
        ServicioRemoto.Activar(Me._interRemoto.Encendido)
        RefrescarRemoto()
        ' The service notice is shown only when switching on, and only if there is something to
        ' say.
        If Me._interRemoto.Encendido AndAlso ServicioRemoto.Aviso <> "" Then _
            Mensajes.Aviso(Me, "Modo remoto", ServicioRemoto.Aviso, Simbolo.Informacion)
    End Sub

    ' Cambiar la clave.
    Private Sub CambiarClaveCliente()
        ' Nothing changes when the dialog is declined.
        If Not Mensajes.Confirmar(Me, "Cambiar la clave",
                "Se olvida la aprobación de esta PC y hay que pedirla otra vez. " &
                "¿Seguir?", "Cambiar", True) Then Exit Sub
        ' After the approval is forgotten, the refresh reads the service's new state and reflects
        ' it in the fields and the detail card.
        ServicioRemoto.OlvidarAprobacion()
        RefrescarRemoto()
    End Sub

    ' El parámetro de recordar, de la sesión abierta a lo vivo: guarda al cambiar.
    Private Sub CambiarRecordar()
        ' The switch may have been discarded by a rebuild; in that case it does nothing.
        If Me._interRecordarRemoto Is Nothing Then Exit Sub
        ServicioRemoto.RecordarAhora(Me._interRecordarRemoto.Encendido)
    End Sub

#End Region

End Class
