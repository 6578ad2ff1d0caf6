''' <summary>
''' White card panel. The area outside the rounded corners is cleared to the parent's BackColor, or
''' to Dibujo.Fondo without a parent, and Dibujo.Caja paints the card white with Dibujo.Borde and
''' radius 10.
''' </summary>
Public Class PanelTarjeta
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.White
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim previo As Drawing2D.GraphicsState = g.Save()
        g.Clear(If(Parent Is Nothing, Dibujo.Fondo, Parent.BackColor))
        Dim esc As Single = Dibujo.Preparar(g)
        Dim rect As New RectangleF(0.5!, 0.5!, Width / esc - 1.5!, Height / esc - 1.5!)
        Dibujo.Caja(g, rect, Color.White, Dibujo.Borde, 10)
        g.Restore(previo)
    End Sub
End Class
