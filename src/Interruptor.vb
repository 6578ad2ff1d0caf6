Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class Interruptor
    Inherits Control

    ''' <summary>
    ''' Raised only by Alternar. A click toggles the switch and notifies listeners; setting
    ''' Encendido from code changes the look without raising it.
    ''' </summary>
    Public Event Cambiar As EventHandler

    ''' <summary>
    ''' _encendido holds the state that OnPaint draws; _encima is true while the pointer is over the
    ''' control and only changes the color used in the on state.
    ''' </summary>
    Private _encendido, _encima As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Cursor = Cursors.Hand
    End Sub

    <DefaultValue(False)>
    Public Property Encendido As Boolean
        Get
            Return _encendido
        End Get
        Set(ByVal value As Boolean)
            ' Repaints only on a real change, so assigning the current value does no redraw.
            If _encendido <> value Then
                _encendido = value
                Invalidate()
            End If
        End Set
    End Property

    Public Sub Alternar()
        Encendido = Not Encendido
        RaiseEvent Cambiar(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        _encima = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _encima = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left Then Alternar()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(If(Parent Is Nothing, Color.White, Parent.BackColor))
        Dim esc As Single = Dibujo.Preparar(g)
        ' Sizes are divided by the scale from Dibujo.Preparar, so the 16-unit knob and the 3-unit
        ' inset are in those units; a corner radius of h / 2 makes the track a pill.
        Dim w As Single = Width / esc
        Dim h As Single = Height / esc
        Dim fondo As Color = If(_encendido,
                                If(_encima, Dibujo.AzulOscuro, Dibujo.Azul),
                                Color.FromArgb(207, 216, 222))
        Dibujo.Caja(g, New RectangleF(0, 0, w, h), fondo, fondo, h / 2)
        Dim d As Single = 16
        ' With w = 44 the knob sits at x = 25 when on, which leaves 3 units to the right edge, and
        ' at x = 3 when off.
        Dim x As Single = If(_encendido, w - d - 3, 3)
        Using pincel As New SolidBrush(Color.White)
            g.FillEllipse(pincel, x, (h - d) / 2, d, d)
        End Using
    End Sub
End Class
