''' <summary>
''' Tarjeta informativa de estado vacío que se muestra en el área de
''' dispositivos cuando no hay ningún equipo conectado.
''' </summary>
Public Class TarjetaVacia
    Inherits Control

    ''' <summary>
    ''' Logical height the card is laid out for: the white box runs from 10 to Alto - 10 and the
    ''' bottom row ends at 200, so the host has to give the control this height times the drawing
    ''' scale.
    ''' </summary>
    Public Const Alto As Integer = 230

    ''' <summary>
    ''' Raised from OnMouseClick when a left click lands on the IP button zone (PedirConectar) or on
    ''' the help text zone (PedirAyuda).
    ''' </summary>
    Public Event PedirConectar As EventHandler
    Public Event PedirAyuda As EventHandler

    ''' <summary>
    ''' Hit zones in control pixels, rebuilt on every paint; they stay empty until the first paint,
    ''' so clicks before then match nothing.
    ''' </summary>
    Private _zonaConectar, _zonaAyuda As RectangleF
    Private _titulo As String = "No hay equipos conectados"
    Private _texto As String = "Conecte un equipo Android con el cable USB para comenzar."

    ''' <summary>Cambia los textos que se muestran en la tarjeta.</summary>
    Public Sub FijarTextos(titulo As String, texto As String)
        _titulo = titulo
        _texto = texto
        Invalidate()
    End Sub

    Public Sub New()
        ' ResizeRedraw makes a resize repaint the whole card, so the centring and the hit zones
        ' are worked out again at the new width.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
                 Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Dibujo.Fondo)
        Dim esc = Dibujo.Preparar(g)
        ' Drawing works in logical units: the pixel width is divided by the scale from
        ' Dibujo.Preparar, so 960 px at a scale of 1.5 gives an = 640.
        Dim an = Width / esc

        ' The content width is capped at 640 and centred; at an = 800 this gives anchoCaja = 640 and
        ' x = 80.
        Dim anchoCaja = Math.Min(an - 1, 640.0F)
        Dim x = (an - anchoCaja) / 2

        ' Cajita en blanco del área de dispositivos.
        Dim caja As New RectangleF(x + 0.5F, 10, anchoCaja - 1, Alto - 20)
        Dibujo.Caja(g, caja, Color.White, Dibujo.LineaFicha, 12)

        ' Cuadrado del icono del teléfono.
        Dibujo.Caja(g, New RectangleF(an / 2 - 28, 26, 56, 56), Dibujo.NeutroFondo, Dibujo.NeutroFondo, 12)
        ' The translate and scale are undone by Restore, so only the phone glyph is enlarged 1.5
        ' times.
        Dim est = g.Save()
        g.TranslateTransform(an / 2 - 18, 36)
        g.ScaleTransform(1.5F, 1.5F)
        Dibujo.Pintar(g, Simbolo.Telefono, 0, 0, Color.FromArgb(138, 145, 151))
        g.Restore(est)

        ' Texto central.
        Dibujo.Escribir(g, _titulo, 18, FontStyle.Bold, Dibujo.TintaFuerte, New RectangleF(x, 88, anchoCaja, 28), StringAlignment.Center)
        Dibujo.Escribir(g, _texto, 13.5F, FontStyle.Regular, Dibujo.Tinta2, New RectangleF(x, 118, anchoCaja, 20), StringAlignment.Center)

        ' Fila inferior con la ayuda y el botón de conexión por IP.
        Using pen As New Pen(Dibujo.LineaDato)
            g.DrawLine(pen, x, 156, x + anchoCaja, 156)
        End Using
        Dim zonaAyuda As New RectangleF(x + 14, 166, 210, 34)
        Dibujo.Pintar(g, Simbolo.Pregunta, zonaAyuda.X, 171, Dibujo.Azul)
        Dibujo.Escribir(g, "¿No aparece su equipo?", 13.5F, FontStyle.Bold, Dibujo.Azul, New RectangleF(zonaAyuda.X + 30, zonaAyuda.Y, zonaAyuda.Width - 30, zonaAyuda.Height), StringAlignment.Near)
        ' The button is right-aligned 14 units inside the box; when anchoCaja drops below 398 it
        ' starts to overlap the help zone, which spans x + 14 to x + 224.
        Dim boton As New RectangleF(x + anchoCaja - 174, 166, 160, 34)
        Dibujo.Caja(g, boton, Dibujo.Azul, Dibujo.Azul, 8)
        Dibujo.Escribir(g, "+  Conectar por IP", 13.5F, FontStyle.Bold, Color.White, boton, StringAlignment.Center)

        'Elementos cliqueables
        _zonaAyuda = New RectangleF(zonaAyuda.X * esc, zonaAyuda.Y * esc, zonaAyuda.Width * esc, zonaAyuda.Height * esc)
        _zonaConectar = New RectangleF(boton.X * esc, boton.Y * esc, boton.Width * esc, boton.Height * esc)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left Then
            ' The button is tested first, so a click where the two zones overlap counts as a
            ' connect request.
            If _zonaConectar.Contains(e.X, e.Y) Then
                RaiseEvent PedirConectar(Me, EventArgs.Empty)
            ElseIf _zonaAyuda.Contains(e.X, e.Y) Then
                RaiseEvent PedirAyuda(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Cursor = If(_zonaConectar.Contains(e.X, e.Y) OrElse _zonaAyuda.Contains(e.X, e.Y), Cursors.Hand, Cursors.Default)
    End Sub

End Class
