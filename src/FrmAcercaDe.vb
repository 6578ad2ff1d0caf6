''' <summary>
''' Ventana "Acerca de" de Soporte Móvil, pintada sobre el diálogo sin bordes
''' de DialogoClaro. Muestra la versión, el programador asignado, los
''' contactos, el nombre del equipo y los componentes de terceros (scrcpy, adb).
''' </summary>
Public Class FrmAcercaDe
    Inherits DialogoClaro

    ''' <summary>
    ''' Logical size of the dialog; the Designer's ClientSize uses the same 464 by 620.
    ''' </summary>
    Private Const Ancho As Single = 464
    Private Const AltoTotal As Single = 620

    Private Const YFilas As Single = 222.0! ' borde superior de la lámina de filas
    ''' <summary>
    ''' Each row plus its 1 px divider steps 49.975 units down the sheet.
    ''' </summary>
    Private Const AltoFila As Single = 48.975! ' alto de cada fila
    Private Const XTexto As Single = 63.0! ' columna del nombre y el valor

    Private Const Programador As String = "Mario Ruiz Castillo"

    Private _componentes As String = "scrcpy (Apache 2.0) · Android Debug Bridge"
    ''' <summary>
    ''' The machine name is read once, when the form is built.
    ''' </summary>
    Private ReadOnly _computadora As String = Environment.MachineName
    ''' <summary>
    ''' The form owns this image; the Disposed handler in the constructor releases it.
    ''' </summary>
    Private ReadOnly _logo As Image = Recursos.Imagen("soporte.png")
    ''' <summary>
    ''' Button widths are measured in Distribuir and read later by Ubicar.
    ''' </summary>
    Private _anchoCopiar, _anchoCerrar As Single
    ''' <summary>
    ''' The link's hit zone in dialog coordinates, set on each paint and empty before the first one.
    ''' </summary>
    Private _zonaWeb As RectangleF

    Public Sub New()
        InitializeComponent()
        Icon = Recursos.Icono()
        Text = "Acerca de - Soporte Móvil Taller Norte"
        AddHandler Disposed, Sub() _logo.Dispose()
    End Sub

    '═══════════════════════════════ CONTENIDOS ════════════════════════════════

    Private Shared Function VersionPrograma() As String
        ' Drops anything after a plus sign, so "1.4.2+abc" shows as "1.4.2"; a version without one
        ' is kept whole.
        Return Application.ProductVersion.Split("+"c)(0)
    End Function

    '═══════════════════════════ MOLDE DEL DIÁLOGO ═════════════════════════════

    Protected Overrides ReadOnly Property AnchoDialogo() As Single
        Get
            Return Ancho
        End Get
    End Property

    Protected Overrides ReadOnly Property YRaya() As Single
        Get
            Return 57.15!
        End Get
    End Property

    Protected Overrides ReadOnly Property AlfaVelo() As Integer
        Get
            Return 219
        End Get
    End Property

    ''' <summary>
    ''' Ubicar places the buttons from the widths stored here, so it relies on this having run
    ''' first.
    ''' </summary>
    Protected Overrides Function Distribuir() As Single
        _anchoCopiar = AnchoDe(btnCopiar)
        _anchoCerrar = AnchoDe(btnCerrar)
        Return AltoTotal
    End Function

    Protected Overrides Sub Ubicar()
        Colocar(btnX, 420, 13.325!, 30, 30)
        ' Both buttons end at x = 444, 20 units from the right edge, with a 10 unit gap between
        ' them; widths of 72 and 137 put Cerrar at 372 and Copiar at 225, the Designer's
        ' positions.
        Dim y = AltoActual - AltoPie + 13
        Colocar(btnCerrar, 444 - _anchoCerrar, y, _anchoCerrar, 38)
        Colocar(btnCopiar, 444 - _anchoCerrar - 10 - _anchoCopiar, y, _anchoCopiar, 38)
    End Sub

    '══════════════════════════════ PINTURA ════════════════════════════════════

    Protected Overrides Sub Pintar(g As Graphics)
        Dibujo.Poner(g, "Acerca de", Dibujo.Fuente(17, 600, "Segoe UI"), Dibujo.TintaFuerte, 20, 28.325!, 380, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        ' Saving and restoring the state keeps the high-quality interpolation to the logo alone.
        Dim s = g.Save()
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.DrawImage(_logo, New RectangleF(200, 71.65!, 64, 64))
        g.Restore(s)

        Dibujo.Poner(g, "Soporte Móvil", Dibujo.Fuente(18, 600, "Segoe UI"), Dibujo.TintaFuerte, 0, 150.7!, Ancho, StringAlignment.Center, StringTrimming.EllipsisCharacter)
        Dibujo.Poner(g, "Soporte y control de equipos Android", Dibujo.Fuente(13.0!, 400, "Segoe UI"), Dibujo.Tinta3, 0, 175.175!, Ancho, StringAlignment.Center, StringTrimming.EllipsisCharacter)

        Dim f = Dibujo.Fuente(12, 600, "Segoe UI")
        Dim etiqueta = "Versión " & VersionPrograma()
        ' The badge width is the label plus 10 units of padding on each side, and its corner
        ' radius of 10.7 is half its height, which gives a pill shape.
        Dim anchoBadge = Dibujo.Medir(g, etiqueta, f) + 20
        Dim badge As New RectangleF((Ancho - anchoBadge) / 2, 190.6!, anchoBadge, 21.4!)
        Dibujo.Caja(g, badge, Dibujo.AzulClaro, Dibujo.AzulClaro, 10.7!)
        Dibujo.Poner(g, etiqueta, f, Dibujo.AzulTinta, badge.X + 10, badge.Y + 10.7!, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)

        ' Lámina de las seis filas, con una raya de 1 px entre filas.
        Dim filas As Integer = 6
        ' Six rows of 48.975, five 1 px dividers and 2 units of border: 293.85 + 5 + 2 = 300.85.
        Dim altoLam = filas * AltoFila + (filas - 1) + 2
        ' The half-unit offsets place the 1 px border on whole pixels.
        Dibujo.Caja(g, New RectangleF(18.5!, 222.5!, 427, altoLam - 1), Color.White, Dibujo.LineaFicha, 12)
        Fila(g, 0, Simbolo.Persona, "Programador asignado", Programador, Dibujo.TintaFuerte)
        Fila(g, 1, Simbolo.Llamada, "Soporte", "5550-0100", Dibujo.TintaFuerte)
        Fila(g, 2, Simbolo.Correo, "Correo", "contacto@tallernorte.example", Dibujo.TintaFuerte)
        Dim yWeb = Fila(g, 3, Simbolo.Web, "Sitio web", "tallernorte.example", Dibujo.Azul)
        ' The zone covers the value text measured in the same font Fila uses, and is 20 units
        ' tall, centred on the value's Y.
        _zonaWeb = New RectangleF(XTexto, yWeb - 10, Dibujo.Medir(g, "tallernorte.example", Dibujo.Fuente(13.0!, 400, "Segoe UI")), 20)
        Fila(g, 4, Simbolo.Pantalla, "Nombre de esta computadora", _computadora, Dibujo.TintaFuerte)
        Fila(g, 5, Simbolo.Paquete, "Componentes de terceros", _componentes, Dibujo.TintaFuerte)

        ' Placed 18.7 below the sheet: 222 + 300.85 + 18.7 = 541.55.
        Dibujo.Poner(g, "© 2026 Taller Norte · Todos los derechos reservados", Dibujo.Fuente(12, 400, "Segoe UI"), Dibujo.Tinta3, 0, YFilas + altoLam + 18.7!, Ancho, StringAlignment.Center, StringTrimming.EllipsisCharacter)
    End Sub

    ' Pinta una fila de la lámina y devuelve la Y de su valor.
    Private Function Fila(g As Graphics, numero As Integer, icono As Simbolo, nombre As String, valor As String, tinta As Color) As Single
        ' Row 3, for example, starts at 223 + 3 × 49.975 = 372.925.
        Dim y = 223 + numero * (AltoFila + 1)
        ' Centres an 18-unit icon in the row: y + 24.4875 - 9.
        PintarIcono(g, icono, 33, y + AltoFila / 2 - 9, 18, Dibujo.Azul)
        Dim anchoTexto As Single = 368
        Dibujo.Poner(g, nombre, Dibujo.Fuente(11.5!, 400, "Segoe UI"), Dibujo.Tinta3, XTexto, y + 14.3375!, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Dim yValor = y + 32.825!
        Dibujo.Poner(g, valor, Dibujo.Fuente(13.0!, 400, "Segoe UI"), tinta, XTexto, yValor, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        ' No divider is drawn under the last row, because the sheet's border closes it.
        If numero < 5 Then
            Using pluma As New Pen(Dibujo.LineaDato)
                g.DrawLine(pluma, 19, y + AltoFila + 0.5!, 445, y + AltoFila + 0.5!)
            End Using
        End If
        Return yValor
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' EnDialogo turns the mouse point into dialog coordinates, the same space as _zonaWeb.
        Cursor = If(_zonaWeb.Contains(EnDialogo(e.Location)), Cursors.Hand, Cursors.Default)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left AndAlso _zonaWeb.Contains(EnDialogo(e.Location)) Then
            Try
                ' A failure to open the site is logged and shown to the user instead of being
                ' thrown.
                Process.Start("https://tallernorte.example")
            Catch ex As Exception
                Registro.Escribir(ex.ToString())
                Mensajes.Falla(Me, ex.Message)
            End Try
        End If
    End Sub

    Private Sub btnCopiar_Click(sender As Object, e As EventArgs) Handles btnCopiar.Click
        Try
            Clipboard.SetText(String.Join(Environment.NewLine, New String() {
                "Soporte Móvil " & VersionPrograma(),
                "Cliente: " & Ajustes.Cliente,
                "Programador asignado: " & Programador,
                "Computadora: " & _computadora & " · " & DatosPc.NombreWindows(),
                "Componentes: " & _componentes}))
            ' The new caption changes the button's measured width, and Recomponer runs so that the
            ' layout is worked out again.
            btnCopiar.Text = "Copiado"
            Recomponer()
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            Mensajes.Falla(Me, ex.Message)
        End Try
    End Sub

    '════════════════════════ COMPONENTES (LECTURA DIFERIDA) ═══════════════════

    Private Async Sub FrmAcercaDe_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The scrcpy version is read on a worker thread once the dialog is visible; the Await
        ' resumes on the UI thread, and an empty result leaves the default text in place.
        Dim scrcpy = Await Task.Run(Function() DatosPc.VersionScrcpy())
        ' The dialog may have been closed while the read ran, so nothing is updated once it is
        ' disposed.
        If Not IsDisposed AndAlso scrcpy <> "" Then
            _componentes = "scrcpy " & scrcpy & " (Apache 2.0) · Android Debug Bridge"
            Invalidate()
        End If
    End Sub

End Class
