Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>Lista desplegable propia dibujada a mano: filas claras, caja blanca
''' con borde, y la opción elegida resaltada en azul con su visto. Una ventana
''' pequeña sin decoración; se cierra sola al pulsar fuera o al elegir.</summary>
Friend Class VentanaDesplegable
    Inherits Form

    Private ReadOnly _textos As List(Of String)
    ''' <summary>
    ''' Index of the row painted as chosen; it is fixed for the window's lifetime, and a value
    ''' outside the list highlights no row.
    ''' </summary>
    Private ReadOnly _elegido As Integer
    ''' <summary>
    ''' Row under the mouse, or -1 when there is none; OnMouseMove updates it and OnPaint reads it
    ''' for the hover background.
    ''' </summary>
    Private _encima As Integer = -1
    ''' <summary>
    ''' Only Tamano sets this, so FilaEn works with a scale of 1 until Tamano has been called.
    ''' </summary>
    Private _esc As Single = 1.0F
    Private _listo As Boolean

    ''' <summary>
    ''' Carries the zero-based index of the clicked row.
    ''' </summary>
    Public Event Elegido As EventHandler(Of Integer)

    Public Sub New(textos As List(Of String), elegido As Integer)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.White
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                    ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        _textos = textos
        _elegido = elegido
    End Sub

    ''' <summary>Tamaño (ya escalado) que necesita la lista con los textos dados.</summary>
    Public Function Tamano(escala As Single) As Size
        _esc = escala
        ' Each row is 32 units high, with 4 units of padding above and below; for example, 3 texts
        ' at scale 1.5 give 462 by (8 + 96) × 1.5 = 156 pixels.
        Return New Size(CInt(308 * escala), CInt((8 + _textos.Count * 32) * escala))
    End Function

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle Or &H20000   ' con la sombra nativa
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Color.White)
        Dim esc = Dibujo.Preparar(g)
        ' Dividing by the value that Dibujo.Preparar returns puts w and h in the same unscaled
        ' units as the 32-unit rows.
        Dim w = Me.Width / esc, h = Me.Height / esc
        Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, w - 1.5F, h - 1.5F), Color.White, Colores.Borde2, 8)
        For i = 0 To _textos.Count - 1
            Dim fila As New RectangleF(4, 4 + i * 32, w - 8, 32)
            Dim elegida = (i = _elegido)
            If elegida Then
                Dibujo.Caja(g, fila, Colores.AzulClaro, Colores.AzulClaro, 5)
            ElseIf i = _encima Then
                Dibujo.Caja(g, fila, Colores.Fondo, Colores.Fondo, 5)
            End If
            Dim tinta = If(elegida, Colores.AzulOscuro, Colores.Texto)
            Dim peso = If(elegida, 700, 400)
            ' Subtracting 34 from the row width keeps the text, and its ellipsis, clear of the
            ' check mark drawn next.
            Dibujo.Poner(g, _textos(i), Dibujo.Fuente(13.5F, peso, "Segoe UI"), tinta,
                         fila.X + 10, fila.Y + fila.Height / 2,
                         fila.Width - 34, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            ' El visto del elegido, a la derecha, dentro de la fila.
            If elegida Then
                Dim est = g.Save()
                ' Positions a 15-unit-high area centred on the row, ending 12 units before its
                ' right edge.
                g.TranslateTransform(fila.Right - 12 - 15, fila.Y + fila.Height / 2 - 7.5F)
                g.ScaleTransform(0.625F, 0.625F)
                Dibujo.Pintar(g, Simbolo.Correcto, 0, 0, Colores.AzulOscuro)
                g.Restore(est)
            End If
        Next
    End Sub

    ' ¿En qué fila cae el punto y (en píxeles de la ventana)?; -1 fuera del contenido.
    Private Function FilaEn(y As Integer) As Integer
        ' For example, at scale 1.5, y = 100 gives (66.7 − 4) / 32 = 1.96, so row 1; at scale 1, y
        ' = 2 floors to −1.
        Dim f = CInt(Math.Floor(((y / _esc) - 4) / 32))
        Return If(f < 0 OrElse f >= _textos.Count, -1, f)
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim f = FilaEn(e.Y)
        ' Repaints only when the hovered row changes, not on every mouse move.
        If f <> _encima Then
            _encima = f
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim f = FilaEn(e.Y)
        If f >= 0 Then
            ' The event is raised before Close, so handlers run while the window is still open.
            RaiseEvent Elegido(Me, f)
            Me.Close()
        End If
    End Sub

    ' Igual que un menú contextual: pierde el foco, se cierra sola. Los desenfoques
    ' que lleguen antes de haber estado activa se ignoran.
    Protected Overrides Sub OnDeactivate(e As EventArgs)
        MyBase.OnDeactivate(e)
        If _listo Then Me.Close()
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ' Setting _listo only here keeps OnDeactivate from closing the window before it has ever
        ' been active.
        _listo = True
    End Sub
End Class
