Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
''' <summary>
''' Renderer for a white menu with a rounded border and a pale-blue highlight on enabled selected
''' items. An item can show a second line, a note stored as a String in its Tag.
''' </summary>
Friend Class MenuClaro
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Top offset, in 96-DPI pixels, for the icon and text of items with a note; it is multiplied
    ''' by DpiX / 96 when drawn.
    ''' </summary>
    Private Const ArribaNota As Integer = 8
    ''' <summary>
    ''' Text color for disabled items.
    ''' </summary>
    Private Shared ReadOnly Apagado As Color = Color.FromArgb(154, 165, 171)
    Private Shared ReadOnly FuenteAtajo As _
        New Font("Segoe UI", 8.625!, FontStyle.Regular, GraphicsUnit.Point)
    Private Shared ReadOnly FuenteNota As _
        New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)

    Public Sub New()
    End Sub

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(
        ByVal ventana As IntPtr, ByVal atributo As Integer,
        ByRef valor As Integer, ByVal tamano As Integer) As Integer
    End Function

    Friend Shared Function AnchoNota(ByVal nota As String) As Integer
        ' A null or empty note needs no width.
        If String.IsNullOrEmpty(nota) Then Return 0
        Return TextRenderer.MeasureText(nota, FuenteNota).Width
    End Function

    ''' <summary>
    ''' Gives every item in the dropdown the widest preferred width. An item with a note needs at
    ''' least 44 plus the note width plus 12, so a note 100 wide needs 156. Call it after the items
    ''' are added.
    ''' </summary>
    Public Shared Sub AjustarAnchos(ByVal menu As ToolStripDropDown)
        Dim ancho As Integer = 0
        For Each opcion As ToolStripItem In menu.Items
            Dim anchoOpcion As Integer = opcion.GetPreferredSize(Size.Empty).Width
            Dim nota As String = TryCast(opcion.Tag, String)
            If Not String.IsNullOrEmpty(nota) Then
                anchoOpcion = Math.Max(anchoOpcion, 44 + AnchoNota(nota) + 12)
            End If
            ancho = Math.Max(ancho, anchoOpcion)
        Next
        ' An empty menu leaves ancho at 0, and no item is resized.
        If ancho <= 0 Then Return
        For Each opcion As ToolStripItem In menu.Items
            ' Separators only take the width and keep their own height.
            If TypeOf opcion Is ToolStripSeparator Then
                opcion.Width = ancho
                Continue For
            End If
            Dim alto As Integer = opcion.GetPreferredSize(Size.Empty).Height
            ' AutoSize is turned off so layout does not recompute the fixed width; the height
            ' stays the preferred one.
            opcion.AutoSize = False
            opcion.Size = New Size(ancho, alto)
        Next
    End Sub

    ''' <summary>
    ''' Works like the blue menu's Opcion but tinted. The icon is painted in tinta, moved 1 pixel in
    ''' and scaled by 15/20, and the text takes the same color; a tinta equal to Dibujo.Rojo keeps
    ''' red text in OnRenderItemText.
    ''' </summary>
    Public Shared Function Opcion(ByVal texto As String, ByVal cual As Simbolo,
                                  ByVal tinta As Color,
                                  ByVal accion As EventHandler) As ToolStripMenuItem
        Dim imagen As New Bitmap(20, 20)
        Using g As Graphics = Graphics.FromImage(imagen)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TranslateTransform(1, 1)
            g.ScaleTransform(15 / 20!, 15 / 20!)
            Dibujo.Pintar(g, cual, 0, 0, tinta)
        End Using
        Return New ToolStripMenuItem(texto, imagen, accion) With {
            .Padding = New Padding(0, 8, 0, 8),
            .ImageScaling = ToolStripItemImageScaling.None,
            .ForeColor = tinta}
    End Function

    Public Shared Sub Redondear(ByVal menu As ToolStripDropDown)
        Dim esquinas As Integer = 2
        ' Sets a DWM window attribute on the menu window. When that call returns zero nothing else
        ' is done; otherwise the window is clipped to a rounded Region of radius 10 built from the
        ' current Width and Height, so the menu must already be sized.
        ' Without dwmapi (Mono) the call throws, and the rounded Region is used instead.
        Try
            If DwmSetWindowAttribute(menu.Handle, 33, esquinas, 4) = 0 Then Return
        Catch ex As Exception
        End Try
        Using trazo As GraphicsPath =
            Dibujo.Redondeado(New RectangleF(0, 0, menu.Width, menu.Height), 10)
            menu.Region = New Region(trazo)
        End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        e.Graphics.Clear(Color.White)
    End Sub

    Protected Overrides Sub OnRenderImageMargin(ByVal e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        ' The graphics state is saved and restored so the antialiasing set here does not carry
        ' over to later drawing of the strip.
        Dim previo As GraphicsState = e.Graphics.Save()
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Subtracting 1 from Width and Height keeps the right and bottom edges of the pen inside
        ' the strip.
        Using trazo As GraphicsPath =
            Dibujo.Redondeado(New RectangleF(0, 0,
                                             e.ToolStrip.Width - 1,
                                             e.ToolStrip.Height - 1), 9)
            Using pluma As New Pen(Dibujo.LineaFicha)
                e.Graphics.DrawPath(pluma, trazo)
            End Using
        End Using
        e.Graphics.Restore(previo)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' Only an enabled selected item gets the rounded pale-blue fill; all other items show the
        ' white background.
        If Not e.Item.Selected OrElse Not e.Item.Enabled Then Return
        Dim previo As GraphicsState = e.Graphics.Save()
        Dim esc As Single = Dibujo.Preparar(e.Graphics)
        ' The item size is divided by the Preparar scale and inset half a unit, with corner radius
        ' 7.
        Dibujo.Caja(e.Graphics,
                    New RectangleF(0.5!, 0.5!,
                                   e.Item.Width / esc - 1, e.Item.Height / esc - 1),
                    Dibujo.AzulClaro, Dibujo.AzulClaro, 7)
        e.Graphics.Restore(previo)
    End Sub

    Protected Overrides Sub OnRenderItemImage(ByVal e As ToolStripItemImageRenderEventArgs)
        If e.Image Is Nothing Then Return
        Dim rect As Rectangle = e.ImageRectangle
        ' Items with a note have their icon moved down to the note offset, which is 8 at 96 DPI
        ' and 12 at 144 DPI, so it lines up with the first text line.
        If TieneNota(e.Item) Then
            Dim esc As Single = If(e.Graphics Is Nothing, 1, e.Graphics.DpiX / 96)
            rect = New Rectangle(rect.X, CInt(ArribaNota * esc), rect.Width, rect.Height)
        End If
        If e.Item.Enabled Then
            e.Graphics.DrawImage(e.Image, rect)
            Return
        End If
        ' The zero rows drop the source color, the alpha row keeps alpha, and the last row adds a
        ' constant. Every pixel of a disabled icon therefore becomes the flat color 183, 192, 197
        ' with its own transparency.
        Dim atenuar As New ColorMatrix(New Single()() _
            {New Single(4) {}, New Single(4) {}, New Single(4) {},
             New Single() {0, 0, 0, 1, 0},
             New Single() {183 / 255!, 192 / 255!, 197 / 255!, 0, 1}})
        Using atributos As New ImageAttributes
            atributos.SetColorMatrix(atenuar)
            e.Graphics.DrawImage(e.Image, rect,
                                 0, 0, e.Image.Width, e.Image.Height,
                                 GraphicsUnit.Pixel, atributos)
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        Dim opcion As ToolStripMenuItem = TryCast(e.Item, ToolStripMenuItem)
        ' Shortcut text is told apart from the item text by comparing it with
        ' ShortcutKeyDisplayString; empty text never counts as a shortcut.
        Dim atajo As Boolean =
            opcion IsNot Nothing AndAlso e.Text <> "" AndAlso
            e.Text = opcion.ShortcutKeyDisplayString
        ' Color precedence: disabled first, then shortcut, then items whose ForeColor is red, then
        ' the strong default.
        If Not e.Item.Enabled Then
            e.TextColor = Apagado
        ElseIf atajo Then
            e.TextColor = Dibujo.Tinta3
        ElseIf e.Item.ForeColor = Dibujo.Rojo Then
            e.TextColor = Dibujo.Rojo
        Else
            e.TextColor = Dibujo.TintaFuerte
        End If
        If atajo Then e.TextFont = FuenteAtajo
        ' Items without a note go to the base renderer; for items with a note this method draws
        ' all of the text itself.
        If Not TieneNota(e.Item) Then
            MyBase.OnRenderItemText(e)
            Return
        End If
        If e.Text = "" Then Return
        Dim esc As Single = If(e.Graphics Is Nothing, 1, e.Graphics.DpiX / 96)
        Dim arriba As Integer = CInt(ArribaNota * esc)
        Dim flags As TextFormatFlags =
            TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
            TextFormatFlags.SingleLine
        Dim altoTexto As Integer =
            TextRenderer.MeasureText(e.Text, e.TextFont).Height
        ' The main text starts at the note offset and is one text line high, instead of being
        ' centered in the taller item.
        Dim rectTexto As New Rectangle(e.TextRectangle.X, arriba,
                                       e.TextRectangle.Width, altoTexto)
        ' The shortcut is drawn right-aligned on the first line and has no note under it.
        If atajo Then
            TextRenderer.DrawText(e.Graphics, e.Text, e.TextFont,
                                  rectTexto, e.TextColor, flags Or
                                  TextFormatFlags.Right)
            Return
        End If
        TextRenderer.DrawText(e.Graphics, e.Text, e.TextFont,
                              rectTexto, e.TextColor, flags)
        ' The note runs to 6 scaled pixels from the item's right edge, and its width is never
        ' negative.
        Dim ancho As Integer = Math.Max(
            0, e.Item.Width - rectTexto.X - CInt(6 * esc))
        ' The note sits directly under the main text, one note line plus 2 pixels high, and is
        ' trimmed with an end ellipsis.
        Dim rectNota As New Rectangle(rectTexto.X, rectTexto.Bottom, ancho,
                                      FuenteNota.Height + 2)
        TextRenderer.DrawText(e.Graphics, CStr(e.Item.Tag), FuenteNota,
                              rectNota, Dibujo.Tinta3, flags)
    End Sub

    ''' <summary>
    ''' Only a non-empty String in Tag counts as a note; any other Tag value is ignored.
    ''' </summary>
    Private Shared Function TieneNota(ByVal item As ToolStripItem) As Boolean
        Dim nota As String = TryCast(item.Tag, String)
        Return nota IsNot Nothing AndAlso nota <> ""
    End Function

    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        Using pluma As New Pen(Dibujo.LineaFicha)
            Dim y As Integer = e.Item.Height \ 2
            ' The separator is a line at mid-height, inset 4 pixels on each side, in the border
            ' color.
            e.Graphics.DrawLine(pluma, 4, y, e.Item.Width - 4, y)
        End Using
    End Sub
End Class
