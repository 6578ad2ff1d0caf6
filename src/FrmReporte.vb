''' <summary>
''' El pedido del reporte de error: cliente, caso, aplicación y una nota. Sobre la marca, como
''' el resto de los diálogos.
''' </summary>
''' <remarks>
''' La aplicación sale de la lista de Configurar › Aplicaciones. Sin catálogo a mano, queda
''' un campo libre.
''' </remarks>
Public Class FrmReporte : Inherits DialogoClaro

    ''' <summary>
    ''' The subtitle and notice text are painted by Pintar. Incluye also sizes the notice in
    ''' Distribuir at a width of 400, so changing its wording moves the footer.
    ''' </summary>
    Private Const Subtitulo As String = "Se arma un ZIP para enviarlo a Grupo Ejemplo."
    Private Const Incluye As String = "Incluye una captura de la pantalla, los registros y los datos del equipo. No incluye la base de datos ni se envía solo."
    Private Const SinCatalogo As String = "No hay aplicaciones en Configurar › Aplicaciones"

    Private ReadOnly _titulo As String
    Private ReadOnly _aplicaciones As New List(Of String)
    Private _menu As ContextMenuStrip
    Private _anchoCancelar As Single
    Private _anchoGenerar As Single
    ''' <summary>
    ''' These vertical offsets are written only by Distribuir and read by Ubicar and Pintar, so
    ''' those two depend on Distribuir having run first.
    ''' </summary>
    Private _yFila As Single, _yAplicacion As Single, _yDescripcion As Single, _yAviso As Single

    Public ReadOnly Property Caso() As DatosCaso
        Get
            ' Each read builds a fresh DatosCaso from the current field text, trimmed. A field
            ' left blank yields an empty string, not Nothing.
            Return New DatosCaso With {
                .Cliente = txtCliente.Text.Trim(),
                .Caso = txtCaso.Text.Trim(),
                .Descripcion = txtDescripcion.Text.Trim(),
                .Aplicacion = cboAplicacion.Text.Trim()}
        End Get
    End Property

    Public Sub New(modelo As String, cliente As String, aplicacion As String)
        InitializeComponent()
        Icon = Recursos.Icono()

        _titulo = "Reporte de error · " & modelo
        Text = _titulo
        btnCancelar.Fondo = FondoPie
        btnGenerar.Fondo = FondoPie

        txtCliente.Text = cliente
        ' Proposes a case number from local time to the minute: "SDN-", eight date digits, a
        ' hyphen, then four hour-minute digits. Dialogs opened within the same minute get the same
        ' number.
        txtCaso.Text = "SDN-" & Date.Now.ToString("yyyyMMdd-HHmm")
        cboAplicacion.Text = aplicacion

        ' Las aplicaciones salen del catálogo de Configurar › Aplicaciones.
        Try
            For Each app In ServicioEquipos.Catalogo()
                ' Empty names are skipped and duplicates are dropped case-insensitively, so the
                ' first spelling of a name wins.
                If app.Nombre <> "" AndAlso Not _aplicaciones.Contains(app.Nombre, StringComparer.OrdinalIgnoreCase) Then _
                    _aplicaciones.Add(app.Nombre)
            Next
        Catch ex As Exception
            ' If the catalog fails, the error is only logged. The list stays empty and the field
            ' remains free text with no suggestions.
            Registro.Escribir(ex.ToString())
        End Try
        Dim caja = TryCast(cboAplicacion.Caja, TextBox)
        ' Autocomplete is attached only when the inner box is a TextBox and at least one name was
        ' loaded.
        If caja IsNot Nothing AndAlso _aplicaciones.Count > 0 Then
            Dim sug As New AutoCompleteStringCollection()
            sug.AddRange(_aplicaciones.ToArray())
            caja.AutoCompleteCustomSource = sug
            caja.AutoCompleteSource = AutoCompleteSource.CustomSource
            caja.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        End If

        ' The menu is rebuilt on every drop-down and is not held in components, so the last one is
        ' disposed here with the form.
        AddHandler Me.Disposed, Sub(o, a) _menu?.Dispose()
    End Sub

    Protected Overrides Function Distribuir() As Single
        _anchoCancelar = AnchoDe(btnCancelar)
        _anchoGenerar = AnchoDe(btnGenerar)

        ' Worked trace: the client/case row sits at 92.05, the application at 168.9, the
        ' description at 269.875 and the notice at 409.025. The notice height plus 16 and the
        ' footer height are then added.
        Dim y = 92.05!
        _yFila = y
        y += 76.85!
        _yAplicacion = y
        y += 100.975!
        _yDescripcion = y
        y += 139.15!
        _yAviso = y
        y += AltoAviso(Incluye, 400) + 16.0!
        Return y + AltoPie
    End Function

    Protected Overrides Sub Ubicar()
        Const forro = CampoTexto.Anillo
        ' forro widens each field by 3 on every side. For txtCliente this gives x 17, y 113.9, 200 by
        ' 44, which matches the designer values.
        Colocar(txtCliente, 20.0! - forro, _yFila + 24.85! - forro, 194.0! + forro * 2, 38.0! + forro * 2)
        Colocar(txtCaso, 226.0! - forro, _yFila + 24.85! - forro, 194.0! + forro * 2, 38.0! + forro * 2)
        Colocar(cboAplicacion, 20.0! - forro, _yAplicacion + 24.85! - forro, 400.0! + forro * 2, 38.0! + forro * 2)
        Colocar(txtDescripcion, 20.0! - forro, _yDescripcion + 24.85! - forro, 400.0! + forro * 2, 100.3! + forro * 2)
        Colocar(btnGenerar, 420.0! - _anchoGenerar, AltoActual - AltoPie + 13.0!, _anchoGenerar, 38.0!)
        ' Cancel sits 10 to the left of Generar, and Generar's right edge is held at 420.
        Colocar(btnCancelar, 420.0! - _anchoGenerar - 10.0! - _anchoCancelar, AltoActual - AltoPie + 13.0!, _anchoCancelar, 38.0!)
        Colocar(btnX, AnchoDialogo - 44.0!, 10.0!, 30.0!, 30.0!)
    End Sub

    Protected Overrides Sub Pintar(g As Graphics)
        PintarCabeza(g, Simbolo.Octagono, Dibujo.AzulClaro, Dibujo.Azul, _titulo, Subtitulo)

        PintarEtiqueta(g, "Cliente", 20.0!, _yFila, 194.0!)
        PintarEtiqueta(g, "Número de caso", 226.0!, _yFila, 194.0!)
        PintarEtiqueta(g, "Aplicación o tema del soporte", 20.0!, _yAplicacion, 0.0!)
        ' The help line sits below the label (18.85), a 6 gap, the 38-high field and another 6,
        ' which is _yAplicacion + 68.85.
        PintarAyuda(g, "Sale del catálogo de Configurar › Aplicaciones.", 20.0!, _yAplicacion + 18.85! + 6.0! + 38.0! + 6.0!, 0.0!)
        PintarEtiqueta(g, "¿Qué estaba haciendo cuando falló?", 20.0!, _yDescripcion, 0.0!)

        PintarAviso(g, TipoAviso.Azul, 20.0!, _yAviso, 400.0!, Incluye, Nothing)
    End Sub

    Private Sub cboAplicacion_Desplegar(sender As Object, e As EventArgs) Handles cboAplicacion.Desplegar
        cboAplicacion.Caja.Focus()
        _menu?.Dispose()
        _menu = New ContextMenuStrip With {.Renderer = New MenuClaro(), .Font = New Font("Segoe UI", 10.125!),
                                           .Padding = New Padding(6), .ShowImageMargin = False, .DropShadowEnabled = True}
        Dim elegido As ToolStripItem = Nothing
        For Each nombre In _aplicaciones
            Dim item As New ToolStripMenuItem(nombre) With {.Padding = New Padding(0, 6, 0, 6)}
            ' Each item's handler captures its own loop name, so clicking it writes that name into
            ' the field.
            AddHandler item.Click, Sub(o, a) Elegir(nombre)
            _menu.Items.Add(item)
            ' The entry matching the current text, ignoring case, is selected once the menu is
            ' showing.
            If String.Equals(nombre, cboAplicacion.Text.Trim(), StringComparison.OrdinalIgnoreCase) Then elegido = item
        Next
        If _aplicaciones.Count = 0 Then _menu.Items.Add(New ToolStripMenuItem(SinCatalogo) With {.Enabled = False})
        AddHandler _menu.Opened, Sub(o, a) MenuClaro.Redondear(DirectCast(o, ToolStripDropDown))

        ' The menu is narrowed by 2r and shown r in from the left, so it lines up with the inner
        ' edge of the field inside its widened bounds.
        Dim r = CInt(CampoTexto.Anillo * Escala)
        _menu.MinimumSize = New Size(cboAplicacion.Width - r * 2, 0)
        _menu.Show(cboAplicacion, New Point(r, cboAplicacion.Height - r + CInt(4.0! * Escala)))
        elegido?.Select()
    End Sub

    Private Sub Elegir(nombre As String)
        cboAplicacion.Text = nombre
        cboAplicacion.Enfocar()
    End Sub

    Private Sub btnGenerar_Click(sender As Object, e As EventArgs) Handles btnGenerar.Click
        ' Only the client is required. Case, application and description may be empty, and setting
        ' DialogResult to OK closes the dialog.
        If txtCliente.Text.Trim() = "" Then
            Mensajes.Aviso(Me, "Falta el cliente", "Escriba el nombre del cliente.", Simbolo.Informacion)
            txtCliente.Enfocar()
            Return
        End If
        DialogResult = DialogResult.OK
    End Sub

    Private Sub FrmReporte_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Focus goes to the first thing still missing: the client if blank, otherwise the
        ' description.
        If txtCliente.Text.Trim() = "" Then txtCliente.Enfocar() Else txtDescripcion.Enfocar()
    End Sub

    Private Sub btnX_Click(sender As Object, e As EventArgs) Handles btnX.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
