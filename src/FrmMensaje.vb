Imports System.Drawing.Drawing2D

Public Class FrmMensaje
    Private ReadOnly _icono As Simbolo
    Private ReadOnly _delicada As Boolean
    Public Sub New(titulo As String, texto As String, icono As Simbolo, accion As String, conCancelar As Boolean, delicada As Boolean)
        InitializeComponent()
        Me.Icon = Recursos.Icono()
        Me.Text = "Estudio Ejemplo"
        _icono = icono
        _delicada = delicada
        lblTitulo.Text = titulo
        txtTexto.Text = texto
        btnAceptar.Text = accion
        btnCancelar.Visible = conCancelar
        ' Escape presses the cancel button when it is shown; otherwise it presses Aceptar, whose
        ' DialogResult is OK, so Escape then closes the dialog with OK.
        Me.CancelButton = If(conCancelar, btnCancelar, btnAceptar)
    End Sub
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The text is measured 6 px narrower than the box and padded by 6, then held between 40
        ' and 240 px times the DPI factor; at 144 DPI a 400 px measurement gives 360 px plus a
        ' scroll bar, and a 20 px one gives 60.
        Dim f As Single
        Using g = CreateGraphics()
            f = g.DpiX / 96.0F
        End Using
        Dim medido = TextRenderer.MeasureText(txtTexto.Text, txtTexto.Font, New Size(txtTexto.Width - 6, 0), TextFormatFlags.TextBoxControl Or TextFormatFlags.WordBreak)
        Dim maximo As Integer = CInt(240.0F * f)
        Dim nuevoAlto As Integer = Math.Max(CInt(40.0F * f), Math.Min(medido.Height + 6, maximo))
        txtTexto.ScrollBars = If(medido.Height + 6 > maximo, ScrollBars.Vertical, ScrollBars.None)
        ' The buttons and the form shift by the same delta, which keeps the spacing below the
        ' text.
        Dim delta As Integer = nuevoAlto - txtTexto.Height
        txtTexto.Height = nuevoAlto
        btnAceptar.Top += delta
        btnCancelar.Top += delta
        Me.Height += delta
        ' Centring comes after the resize so the final height counts; without an owner the dialog
        ' centres on the screen.
        If Me.StartPosition = FormStartPosition.CenterScreen OrElse Me.Owner Is Nothing Then
            Me.CenterToScreen()
        Else
            Me.CenterToParent()
        End If
    End Sub
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' No AcceptButton is set, so Enter presses the focused button; a delicate message
        ' therefore defaults to Cancel.
        If _delicada Then
            btnCancelar.Focus()
        Else
            btnAceptar.Focus()
        End If
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        Dim estado = g.Save
        Dibujo.Preparar(g)
        Dim fondo = Dibujo.AzulClaro
        Dim tinta = Dibujo.Azul
        ' Alerta uses amber and Correcto green; every other symbol keeps the blue circle.
        If _icono = Simbolo.Alerta Then
            fondo = Color.FromArgb(255, 241, 214)
            tinta = Dibujo.AmbarTinta
        ElseIf _icono = Simbolo.Correcto Then
            fondo = Dibujo.VerdeFondo
            tinta = Dibujo.VerdeTinta
        End If
        Using fondoPincel As New SolidBrush(fondo)
            g.FillEllipse(fondoPincel, 18, 58, 42, 42)
        End Using
        Dibujo.Pintar(g, _icono, 27.0F, 67.0F, tinta)
        ' The border is drawn after restoring, outside Preparar's settings; the -1 keeps its right
        ' and bottom edges visible.
        g.Restore(estado)
        Using lapiz As New Pen(Dibujo.Azul)
            g.DrawRectangle(lapiz, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
        End Using
    End Sub
    Private Sub Encabezado_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlEncabezado.MouseDown, lblVentana.MouseDown
        ' Only a left press on the header or its label starts a window drag.
        If e.Button = MouseButtons.Left Then Ventanas.Arrastrar(Me.Handle)
    End Sub
    Private Sub btnX_Click(sender As Object, e As EventArgs) Handles btnX.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
