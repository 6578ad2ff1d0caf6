Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' Panel whose background is a rounded rectangle filled with Relleno and outlined with Linea; the
''' area outside the corners shows the parent's BackColor.
''' </summary>
Public Class PanelOscuro
    Inherits Panel

    Private _relleno As Color = Color.FromArgb(27, 36, 41)
    Private _linea As Color = Color.FromArgb(47, 61, 69)
    Private _radio As Single = 10

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.FromArgb(27, 36, 41)
    End Sub

    ''' <summary>
    ''' These setters repaint at once, with no check for an unchanged value.
    ''' </summary>
    Public Property Relleno As Color
        Get
            Return _relleno
        End Get
        Set(ByVal value As Color)
            _relleno = value
            Invalidate()
        End Set
    End Property

    Public Property Linea As Color
        Get
            Return _linea
        End Get
        Set(ByVal value As Color)
            _linea = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(10.0!)>
    Public Property Radio As Single
        Get
            Return _radio
        End Get
        Set(ByVal value As Single)
            _radio = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim previo As GraphicsState = g.Save()
        g.Clear(If(Parent Is Nothing, BackColor, Parent.BackColor))
        Dim esc As Single = Dibujo.Preparar(g)
        ' Sizes are in the units left by Dibujo.Preparar. The half-unit offset and the 1.5
        ' reduction keep the 1-pixel outline inside the panel, and the minimum of 1 avoids zero or
        ' negative sizes on tiny panels.
        Dim rect As New RectangleF(0.5!, 0.5!,
                                   Math.Max(1.0!, Width / esc - 1.5!),
                                   Math.Max(1.0!, Height / esc - 1.5!))
        ' The radius is capped at half the shorter side, so Radio 10 on a panel 12 high gives 5.25
        ' and the arcs meet without overlapping; doble is the arc diameter, never below 2.
        Dim radio As Single = Math.Min(_radio, Math.Min(rect.Width, rect.Height) / 2)
        Dim doble As Single = Math.Max(1.0!, radio) * 2

        Using trazo As New GraphicsPath
            ' Four quarter arcs run clockwise from the top-left, and CloseFigure joins the last
            ' arc to the first.
            trazo.AddArc(rect.X, rect.Y, doble, doble, 180, 90)
            trazo.AddArc(rect.Right - doble, rect.Y, doble, doble, 270, 90)
            trazo.AddArc(rect.Right - doble, rect.Bottom - doble, doble, doble, 0, 90)
            trazo.AddArc(rect.X, rect.Bottom - doble, doble, doble, 90, 90)
            trazo.CloseFigure()

            Using pincel As New SolidBrush(_relleno)
                g.FillPath(pincel, trazo)
            End Using

            Using pluma As New Pen(_linea, 1)
                g.DrawPath(pluma, trazo)
            End Using
        End Using
        g.Restore(previo)
    End Sub
End Class
