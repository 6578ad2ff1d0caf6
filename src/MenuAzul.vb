Imports System.Drawing.Drawing2D

''' <summary>
''' Renderer for a dark blue menu. Background, item fill and border are drawn flat, and the image
''' margin is left unpainted so icons sit on the same blue.
''' </summary>
Friend Class MenuAzul
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
    End Sub

    Public Shared Function Opcion(ByVal texto As String, ByVal cual As Simbolo,
                                  ByVal accion As EventHandler) As ToolStripMenuItem
        ' The item icon is a white Simbolo painted into a 20 by 20 bitmap. The 20/24 scale maps 24
        ' drawing units onto those 20 pixels, and ImageScaling None keeps the bitmap at that pixel
        ' size.
        Dim imagen As New Bitmap(20, 20)
        Using g As Graphics = Graphics.FromImage(imagen)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.ScaleTransform(20 / 24!, 20 / 24!)
            Dibujo.Pintar(g, cual, 0, 0, Color.White)
        End Using
        Return New ToolStripMenuItem(texto, imagen, accion) With {
            .Padding = New Padding(0, 6, 0, 6),
            .ImageScaling = ToolStripItemImageScaling.None}
    End Function

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        e.Graphics.Clear(Dibujo.AzulOscuro)
    End Sub

    Protected Overrides Sub OnRenderImageMargin(ByVal e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        Using pluma As New Pen(Dibujo.Azul)
            e.Graphics.DrawRectangle(pluma, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
        End Using
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' The selected item gets the lighter blue and the others the background blue; starting at
        ' x = 1 and being 2 pixels narrower keeps the 1-pixel border visible.
        Using pincel As New SolidBrush(If(e.Item.Selected, Dibujo.Azul, Dibujo.AzulOscuro))
            e.Graphics.FillRectangle(pincel, 1, 0, e.Item.Width - 2, e.Item.Height)
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        ' Disabled items get a muted blue instead of white, and the base renderer then draws the
        ' text in that color.
        e.TextColor = If(e.Item.Enabled, Color.White, Color.FromArgb(143, 182, 198))
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        Using pluma As New Pen(Color.FromArgb(90, 160, 190))
            ' The separator is a line across the middle of the item, inset 10 pixels on each side.
            Dim y As Integer = e.Item.Height \ 2
            e.Graphics.DrawLine(pluma, 10, y, e.Item.Width - 10, y)
        End Using
    End Sub
End Class
