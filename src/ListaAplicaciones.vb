Imports System.Drawing.Drawing2D

''' <summary>
''' Two-column list of names and packages under a fixed header, drawn from entry _desde downward.
''' Hover and selection are tracked by entry index, and a click on a row raises Elegida.
''' </summary>
Public Class ListaAplicaciones
    Inherits Control

    ''' <summary>
    ''' Row and header heights are in the units left by Dibujo.Preparar; the mouse code multiplies
    ''' them by Escala to compare them with pixel positions.
    ''' </summary>
    Private Const FilaAlto As Single = 40
    Private Const AltoCabecera As Single = 34

    Public Event Elegida As EventHandler

    ''' <summary>
    ''' Parallel lists: each index of _paquetes belongs to the same index of _nombres.
    ''' </summary>
    Private ReadOnly _nombres As New List(Of String)
    Private ReadOnly _paquetes As New List(Of String)
    ''' <summary>
    ''' _indice is the selected entry or -1, _desde is the first entry shown, and _encima is the
    ''' hovered entry or -1.
    ''' </summary>
    Private _indice As Integer = -1
    Private _desde As Integer = 0
    Private _encima As Integer = -1
    Private _mono As Font

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.White
        Cursor = Cursors.Hand
    End Sub

    Public ReadOnly Property Indice As Integer
        Get
            Return _indice
        End Get
    End Property

    ''' <summary>
    ''' Copies both lists and scrolls back to the top. The package list needs at least as many
    ''' entries as the name list, because painting reads _paquetes at the same index. An elegida at
    ''' or beyond the name count becomes -1; smaller values are kept as given.
    ''' </summary>
    Public Sub Fijar(ByVal nombres As List(Of String), ByVal paquetes As List(Of String),
                     ByVal elegida As Integer)
        _nombres.Clear()
        _paquetes.Clear()
        _nombres.AddRange(nombres)
        _paquetes.AddRange(paquetes)
        _indice = If(elegida < _nombres.Count, elegida, -1)
        _desde = 0
        Invalidate()
    End Sub

    ''' <summary>
    ''' Sets the selection from code without a range check and without raising Elegida.
    ''' </summary>
    Public Sub Elegir(ByVal indice As Integer)
        _indice = indice
        Invalidate()
    End Sub

    Private Function Escala() As Single
        ' A new Graphics is created on each call to read Colores.Escala, so hit testing and row
        ' counts follow the current DPI.
        Using g As Graphics = CreateGraphics()
            Return Colores.Escala(g)
        End Using
    End Function

    Private Function Mono() As Font
        If _mono Is Nothing Then _mono = New Font("Consolas", 9.75!)
        Return _mono
    End Function

    ''' <summary>
    ''' Maps a pixel y to an entry, or -1 above the rows or past the last entry. At scale 1, y = 120
    ''' gives floor((120 - 34) / 40) = 2, which is entry _desde + 2.
    ''' </summary>
    Private Function FilaDe(ByVal y As Integer) As Integer
        Dim esc As Single = Escala()
        If y < AltoCabecera * esc Then Return -1
        Dim fila As Integer = CInt(Math.Floor((y - AltoCabecera * esc) / (FilaAlto * esc)))
        If fila < 0 Then Return -1
        Dim indice As Integer = _desde + fila
        If indice >= _nombres.Count Then Return -1
        Return indice
    End Function

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim fila As Integer = FilaDe(e.Y)
        ' Repaints only when the hovered row changes.
        If fila = _encima Then Return
        _encima = fila
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _encima = -1
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim fila As Integer = FilaDe(e.Y)
        ' Clicks on the header or on empty space below the rows are ignored.
        If fila < 0 Then Return
        _indice = fila
        Invalidate()
        RaiseEvent Elegida(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Dim visibles As Integer = FilasVisibles()
        If _nombres.Count <= visibles Then Return
        ' Each wheel event moves one row, up for a positive Delta. _desde stays between 0 and the
        ' entry count minus the visible rows, so 10 entries with 6 visible allow 0 to 4.
        _desde = Math.Max(0, Math.Min(_nombres.Count - visibles, _desde - Math.Sign(e.Delta)))
        Invalidate()
    End Sub

    Private Function FilasVisibles() As Integer
        Dim esc As Single = Escala()
        ' Counts whole rows under the header, at least 1; at scale 1 a height of 274 gives (274 -
        ' 34) / 40 = 6. CInt rounds, so a row that only partly fits can still count.
        Return Math.Max(1, CInt((Height / esc - AltoCabecera) / FilaAlto))
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(If(Parent Is Nothing, Color.White, Parent.BackColor))
        Dim esc As Single = Dibujo.Preparar(g)
        Dim w As Single = Width / esc
        Dim h As Single = Height / esc
        ' The rounded outline is filled white first, and the header and rows are then clipped to
        ' it so they leave the corners uncovered.
        Dim trazo As GraphicsPath = Dibujo.Redondeado(New RectangleF(0.5!, 0.5!,
                                                                     w - 1.5!, h - 1.5!), 10)

        Using trazo
            Using pincel As New SolidBrush(Color.White)
                g.FillPath(pincel, trazo)
            End Using

            Dim previo As GraphicsState = g.Save()
            g.SetClip(trazo)

            Using pincel As New SolidBrush(Colores.Cabecera)
                g.FillRectangle(pincel, 1, 1, w - 2, AltoCabecera - 1)
            End Using
            Using pluma As New Pen(Colores.Linea)
                g.DrawLine(pluma, 1, AltoCabecera, w - 1, AltoCabecera)
            End Using

            ' Column titles sit at x = 18 and x = 334, where 334 is 18 + 292 + 24, the name column
            ' width plus a gap.
            Dibujo.Espaciado(g, "NOMBRE",
                             Dibujo.Fuente(12, 700), Colores.Texto3, 18, 17, 0.6!)
            Dibujo.Espaciado(g, "PAQUETE",
                             Dibujo.Fuente(12, 700), Colores.Texto3, 334, 17, 0.6!)

            For fila As Integer = 0 To FilasVisibles() - 1
                Dim indice As Integer = _desde + fila
                If indice >= _nombres.Count Then Exit For
                Dim y As Single = AltoCabecera + fila * FilaAlto
                Dim rect As New RectangleF(1, y, w - 2, FilaAlto)
                ' The selected row gets a pale-blue fill and a 3-unit blue bar on the left; the
                ' hover fill is used only when the row is not selected.
                If indice = _indice Then
                    Using pincel As New SolidBrush(Colores.AzulClaro)
                        g.FillRectangle(pincel, rect)
                    End Using
                    Using pincel As New SolidBrush(Colores.Azul)
                        g.FillRectangle(pincel, 1, y, 3, FilaAlto)
                    End Using
                ElseIf indice = _encima Then
                    Using pincel As New SolidBrush(Colores.Fondo)
                        g.FillRectangle(pincel, rect)
                    End Using
                End If
                ' y + 20 is the middle of the 40-unit row. The package width w - 352 makes the
                ' package column end 18 units from the right edge.
                Dibujo.Poner(g, _nombres(indice), Dibujo.Fuente(13.5!, 400),
                             If(indice = _indice, Colores.AzulOscuro, Colores.Texto),
                             18, y + 20, 292, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                Dibujo.Poner(g, _paquetes(indice), Mono(), Colores.Texto2,
                             334, y + 20, w - 36 - 292 - 24, StringAlignment.Near,
                             StringTrimming.EllipsisCharacter)
                Using pluma As New Pen(Colores.Linea)
                    g.DrawLine(pluma, 18, y + FilaAlto, w - 18, y + FilaAlto)
                End Using
            Next

            ' Clipping is removed before the border is drawn, so the outline shows in full over
            ' the row fills.
            g.Restore(previo)
            Using pluma As New Pen(Colores.Borde)
                g.DrawPath(pluma, trazo)
            End Using
        End Using
    End Sub
End Class
