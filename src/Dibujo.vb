Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Supplies the shared colour palette, cached fonts and drawing routines that the custom-painted
''' controls use. Painting starts with Preparar, which scales the Graphics so that callers work in
''' 96-dpi world units. Text is then drawn with TextRenderer, which does not follow that scale, so
''' Escribir and Poner map their box to device pixels through EnPantalla and enlarge the font with
''' FuenteEscalada by the same DpiX/96 factor. MedirNitido measures with the enlarged font and
''' divides the result back down, so measured widths match painted ones. The two font caches are
''' module-wide dictionaries whose Font objects are handed out shared and never removed. Caja and
''' Pintar draw shapes in the same world units from paths built by Redondeado.
''' </summary>
Friend Module Dibujo

    ''' <summary>
    ''' Base palette read by every painted control; each ReadOnly value is created once, when the
    ''' module is first used.
    ''' </summary>
    Public ReadOnly Azul As Color = Color.FromArgb(0, 124, 176)
    Public ReadOnly AzulOscuro As Color = Color.FromArgb(0, 101, 143)
    Public ReadOnly AzulClaro As Color = Color.FromArgb(225, 241, 248)
    Public ReadOnly Borde As Color = Color.FromArgb(204, 227, 238)
    Public ReadOnly Fondo As Color = Color.FromArgb(245, 247, 248)
    Public ReadOnly Letra As Color = Color.FromArgb(34, 34, 34)
    Public ReadOnly Gris As Color = Color.FromArgb(102, 102, 102)
    Public ReadOnly Rojo As Color = Color.FromArgb(179, 38, 30)

    ''' <summary>
    ''' Darker inks (TintaFuerte, Tinta2 and Tinta3, each lighter than the last) followed by three
    ''' pale greys for thin lines and borders.
    ''' </summary>
    Public ReadOnly AzulTinta As Color = Color.FromArgb(0, 95, 135)
    Public ReadOnly TintaFuerte As Color = Color.FromArgb(31, 42, 48)
    Public ReadOnly Tinta2 As Color = Color.FromArgb(85, 99, 107)
    Public ReadOnly Tinta3 As Color = Color.FromArgb(133, 146, 154)
    Public ReadOnly LineaFicha As Color = Color.FromArgb(225, 231, 235)
    Public ReadOnly LineaDato As Color = Color.FromArgb(237, 241, 243)
    Public ReadOnly BordeBoton As Color = Color.FromArgb(207, 216, 222)

    ''' <summary>
    ''' Each status hue is a dark tinta paired with a light fondo of the same hue; NeutroFondo is a
    ''' grey fondo with no matching tinta.
    ''' </summary>
    Public ReadOnly VerdeTinta As Color = Color.FromArgb(27, 127, 51)
    Public ReadOnly VerdeFondo As Color = Color.FromArgb(227, 243, 231)
    Public ReadOnly AmbarTinta As Color = Color.FromArgb(154, 91, 0)
    Public ReadOnly AmbarFondo As Color = Color.FromArgb(253, 241, 220)
    Public ReadOnly NeutroFondo As Color = Color.FromArgb(236, 238, 239)

    ' Cache de fuentes por tamano y estilo.
    Private ReadOnly _fuentesEscaladas As New System.Collections.Generic.Dictionary(Of String, Font)
    ''' <summary>
    ''' Unscaled fonts made by Fuente, keyed by resolved family, pixel size and style;
    ''' _fuentesEscaladas beside it holds their DPI-enlarged copies. Entries are never evicted and
    ''' every caller gets the same Font object, so nothing returned by Fuente or FuenteEscalada may
    ''' be disposed by a caller.
    ''' </summary>
    Private ReadOnly _fuentes As New System.Collections.Generic.Dictionary(Of String, Font)
    ' Formato que fuerza anchos de medida que coinciden con el pintado incluso en
    ' espacios de arrastre de final de linea.
    Private ReadOnly _tipografico As StringFormat = CrearTipografico()

    ' Alinea las unidades de la pagina con los pixeles en PPP de escala
    ' (96 = 100 %, 120 = 125 %, ...) y activa el antialias; el texto usa su
    ' propio renderizado ClearType nitido. Devuelve el factor de escala.
    Public Function Preparar(ByVal g As Graphics) As Single
        ' This is the same factor EscalaDe recomputes later: at 120 dpi s is 1.25, so a 100-unit
        ' box drawn afterwards covers 125 device pixels.
        Dim s As Single = g.DpiX / 96.0F
        ' ScaleTransform composes with whatever transform g already has, so calling Preparar twice
        ' on one Graphics scales by s squared. The text helpers scale rectangles by reading the
        ' matrix but scale fonts by DpiX/96, so the two agree only while the matrix scale is
        ' exactly that ratio.
        g.ScaleTransform(s, s)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        Return s
    End Function

    ' Rectangulo con las esquinas redondeadas, con el radio recibido en pixeles.
    Public Function Redondeado(ByVal r As RectangleF, ByVal radio As Single) As GraphicsPath
        ' d is the corner diameter. With r = (0, 0, 100, 40) and radio 8, d is 16 and the four
        ' 90-degree arcs sit in 16x16 squares at (0,0), (84,0), (84,24) and (0,24), traced
        ' clockwise from the top-left.
        Dim d As Single = radio * 2.0F
        Dim p As New GraphicsPath()
        ' AddArc joins each new arc to the previous point with a straight segment, so the arcs
        ' alone produce the top, right and bottom edges. radio must be at most half the shorter
        ' side, or the corner squares overlap.
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        ' CloseFigure adds the left edge from the last arc back to the first. The caller owns the
        ' returned path and must dispose it, as Caja and Pintar do with Using.
        p.CloseFigure()
        Return p
    End Function

    ''' <summary>
    ''' The shape is filled first and stroked second, so the 1-unit outline, which is centred on the
    ''' path, lies over the fill instead of being half covered by it. Both calls use one path, so
    ''' the edge and the fill line up exactly.
    ''' </summary>
    Public Sub Caja(ByVal g As Graphics, ByVal r As RectangleF, ByVal relleno As Color, ByVal linea As Color, ByVal radio As Single)
        Using p As GraphicsPath = Redondeado(r, radio)
            Using brocha As New SolidBrush(relleno)
                Using boli As New Pen(linea)
                    g.FillPath(brocha, p)
                    g.DrawPath(boli, p)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This gives the same ratio as Preparar, but a DpiX of zero or below falls back to 1, so
    ''' MedirNitido never divides by zero and FuenteEscalada never receives a non-positive factor.
    ''' </summary>
    Private Function EscalaDe(ByVal g As Graphics) As Single
        Dim s As Single = g.DpiX / 96.0F
        Return If(s <= 0, 1.0F, s)
    End Function

    ' Fuente escalada a la resolucion fisica, para medir y pintar igual.
    Public Function FuenteEscalada(ByVal f As Font, ByVal esc As Single) As Font
        ' The key looks like "Segoe UI|13|1|1.25" (name, size, numeric style, factor). It is
        ' formatted with the invariant culture, so a comma decimal separator in the user's locale
        ' cannot make equal fonts miss the cache.
        If esc <= 0 Then esc = 1.0F
        Dim clave As String = f.Name & "|" & f.Size.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & CInt(f.Style).ToString(Globalization.CultureInfo.InvariantCulture) & "|" & esc.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim r As Font = Nothing
        If Not _fuentesEscaladas.TryGetValue(clave, r) Then
            ' The source size is multiplied as if it were in pixels, which holds for fonts made by
            ' Fuente. A 13 px font at factor 1.25 becomes a 16.25 px font, which TextRenderer
            ' draws directly onto device pixels.
            r = New Font(f.FontFamily, f.Size * esc, f.Style, GraphicsUnit.Pixel)
            _fuentesEscaladas(clave) = r
        End If
        Return r
    End Function

    ' Formato de TextRenderer para texto de una linea, sin relleno ni prefijo.
    Private Function ModoDeTexto(ByVal alineacion As StringAlignment, ByVal recortar As Boolean) As TextFormatFlags
        ' NoPrefix prints an ampersand literally instead of underlining the next letter. NoPadding
        ' drops the margin GDI adds at each side, so text starts exactly at the box edge.
        ' MedirNitido measures with the same NoPrefix, SingleLine and NoPadding flags, so measured
        ' widths match what is drawn.
        Dim m As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
        Select Case alineacion
            Case StringAlignment.Center : m = m Or TextFormatFlags.HorizontalCenter
            Case StringAlignment.Far : m = m Or TextFormatFlags.Right
            ' TextFormatFlags.Default is zero, so Near leaves the flags unchanged, which means
            ' left alignment.
            Case Else : m = m Or TextFormatFlags.Default
        End Select
        ' EndEllipsis replaces the part that does not fit with an ellipsis instead of cutting a
        ' glyph in half.
        If recortar Then m = m Or TextFormatFlags.EndEllipsis
        Return m
    End Function

    ' Ancho fisico real del texto, alineado con TextRenderer.
    Public Function MedirNitido(ByVal g As Graphics, ByVal texto As String, ByVal f As Font) As Single
        Dim esc As Single = EscalaDe(g)
        ' The text is measured in device pixels with the enlarged font, then divided back to world
        ' units: a word 50 px wide at factor 1.25 returns 40. The width comes back in whole device
        ' pixels, so results step in units of 1/esc (0.8 at 125%).
        Dim fuente As Font = FuenteEscalada(f, esc)
        Dim s As Size = TextRenderer.MeasureText(g, texto, fuente, New Size(4096, 4096), TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        ' Mono deja fuera los espacios del final, que GDI cuenta: se miden entre dos letras.
        Dim espacios As Integer = texto.Length - texto.TrimEnd(" "c).Length
        If espacios > 0 AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then _
            s.Width += TextRenderer.MeasureText(g, "x" & New String(" "c, espacios) & "x", fuente).Width - TextRenderer.MeasureText(g, "xx", fuente).Width
        Return s.Width / esc
    End Function

    ' Zona del mundo -> rectangulo entero de pantalla, para TextRenderer.
    Private Function EnPantalla(ByVal g As Graphics, ByVal zona As RectangleF) As Rectangle
        ' Only two opposite corners are mapped. This is enough for scaling and translation, and
        ' the Min and Max below keep the rectangle valid if the transform flips an axis, but the
        ' result is a true axis-aligned box only when the transform has no rotation or shear.
        Dim p As PointF() = New PointF() {New PointF(zona.Left, zona.Top), New PointF(zona.Right, zona.Bottom)}
        Using transformacion = g.Transform
            transformacion.TransformPoints(p)
        End Using
        ' CInt rounds halves to even. A world box (10, 20, 100, 16) at scale 1.25 maps to corners
        ' (12.5, 25) and (137.5, 45), which gives x 12, a right edge of 138 and a 126 x 20
        ' rectangle.
        Dim x As Integer = CInt(Math.Min(p(0).X, p(1).X))
        Dim y As Integer = CInt(Math.Min(p(0).Y, p(1).Y))
        Dim e As Integer = CInt(Math.Max(p(0).X, p(1).X))
        Dim b As Integer = CInt(Math.Max(p(0).Y, p(1).Y))
        ' A zero or negative extent is raised to 1 pixel, so TextRenderer always receives a
        ' non-empty box.
        Return New Rectangle(x, y, Math.Max(1, e - x), Math.Max(1, b - y))
    End Function

    ' TextRenderer pinta en pixeles de pantalla; en Mono sigue la transformacion del Graphics,
    ' asi que se quita mientras pinta, como hace GDI en Windows.
    Private Sub EnPixeles(ByVal g As Graphics, ByVal texto As String, ByVal f As Font, ByVal r As Rectangle, ByVal tinta As Color, ByVal modo As TextFormatFlags)
        Dim transformacion As Matrix = g.Transform
        g.ResetTransform()
        TextRenderer.DrawText(g, texto, f, r, tinta, modo)
        g.Transform = transformacion
        transformacion.Dispose()
    End Sub

    ' Texto fisicamente nitido de una sola linea, centrado en vertical en el rectangulo.
    Public Sub Escribir(ByVal g As Graphics, ByVal texto As String, ByVal tamano As Single, ByVal estilo As FontStyle, ByVal tinta As Color, ByVal r As RectangleF, Optional ByVal alineacion As StringAlignment = StringAlignment.Near)
        Dim esc As Single = EscalaDe(g)
        ' Only an estilo of exactly Bold gives weight 700. Any other value, including Bold
        ' combined with Italic, is drawn at regular weight with no other style.
        Dim f As Font = Fuente(tamano, If(estilo = FontStyle.Bold, 700, 400))
        ' Near and Center boxes get 2 extra units on the right, so a glyph that overhangs its
        ' nominal width is not clipped or ellipsized; for Center this shifts the text 1 unit to
        ' the right. Far keeps the right edge exact because the text is anchored there.
        Dim holgura As Single = If(alineacion = StringAlignment.Far, 0.0F, 2.0F)
        ' recortar is passed as True, so text that does not fit the box is always ellipsized.
        EnPixeles(g, texto, FuenteEscalada(f, esc), EnPantalla(g, New RectangleF(r.X, r.Y, r.Width + holgura, r.Height)), tinta, ModoDeTexto(alineacion, True))
    End Sub

    ' Formato cuyas medidas coinciden exactamente con el dibujo del texto:
    ' copiado de GenericTypographic para conservar justo esas opciones,
    ' incluido el contado del espacio final que GDI+ quita por omision.
    Private Function CrearTipografico() As StringFormat
        Dim f As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
        ' MeasureTrailingSpaces makes "ab " measure wider than "ab", and NoWrap keeps the string
        ' on one line however narrow the layout box is.
        f.FormatFlags = f.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
        Return f
    End Function

    Public Function Fuente(ByVal tamano As Single, Optional ByVal peso As Integer = 400, Optional ByVal familia As String = "Segoe UI") As Font
        ' FontStyle has no semibold, so weight 600 with Segoe UI switches to the separate Semibold
        ' family. Every weight below 700 uses the Regular style, and 600 changes the family only
        ' when familia is Segoe UI.
        Dim fam As String = If(peso = 600 AndAlso familia = "Segoe UI", "Segoe UI Semibold", familia)
        Dim est As FontStyle = If(peso >= 700, FontStyle.Bold, FontStyle.Regular)
        ' The key uses the resolved family, so weights 600 and 400 in Segoe UI are cached as
        ' different fonts, while 500 and 400 share one entry.
        Dim clave As String = fam & "|" & tamano.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & CInt(est).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim f As Font = Nothing
        If Not _fuentes.TryGetValue(clave, f) Then
            ' tamano is in pixels, not points: Fuente(13) has a 13 px em size at any dpi and is
            ' enlarged only when passed through FuenteEscalada.
            f = New Font(fam, tamano, est, GraphicsUnit.Pixel)
            _fuentes(clave) = f
        End If
        Return f
    End Function

    ' Interlineado simple de una fuente, en pixeles, tal como la pinta GDI+.
    Public Function AltoLinea(ByVal f As Font) As Single
        ' Line spacing and em height are both in the family's design units, so their ratio times
        ' the size gives pixels. For example, a family whose line spacing is 1.33 em gives about
        ' 16 for a 12 px font. This assumes f.Size is in pixels, as it is for fonts made by
        ' Fuente.
        Return f.Size * f.FontFamily.GetLineSpacing(f.Style) / f.FontFamily.GetEmHeight(f.Style)
    End Function

    Public Function Medir(ByVal g As Graphics, ByVal texto As String, ByVal f As Font) As Single
        ' Returns exactly what MedirNitido returns: the width of one line in world units, rounded
        ' to device pixels.
        Return MedirNitido(g, texto, f)
    End Function

    Public Sub Poner(ByVal g As Graphics, ByVal texto As String, ByVal f As Font, ByVal tinta As Color, ByVal x As Single, ByVal centro As Single, Optional ByVal ancho As Single = 0, Optional ByVal alineacion As StringAlignment = StringAlignment.Near, Optional ByVal recorte As StringTrimming = StringTrimming.EllipsisCharacter)
        Dim esc As Single = EscalaDe(g)
        ' The box height is the line height plus 2, centred on centro. VerticalCenter then centres
        ' the glyphs inside the box, so centro is the vertical middle of the text, not its top.
        Dim alto As Single = AltoLinea(f) + 2.0F
        ' Con ancho dado el recorte pone puntos suspensivos; sin el, deja que
        ' el texto completo se pinte y se salga si no cabe en la linea.
        Dim cajaAncho As Single = If(ancho > 0, ancho + If(alineacion <> StringAlignment.Far, 2.0F, 0.0F), 4000.0F)
        ' With ancho 120 and Near alignment the box is 122 wide and ellipsizes. With ancho 0 the
        ' box is 4000 wide and never ellipsizes, and Center or Far then align inside that box
        ' starting at x, so they only make sense with a positive ancho. Any recorte other than
        ' None turns on the ellipsis; the different StringTrimming kinds are not told apart.
        EnPixeles(g, texto, FuenteEscalada(f, esc), EnPantalla(g, New RectangleF(x, centro - alto / 2.0F, cajaAncho, alto)), tinta, ModoDeTexto(alineacion, ancho > 0 AndAlso recorte <> StringTrimming.None))
    End Sub

    ' Espaciado alineado en pantalla: TextRenderer no admite letter-spacing,
    ' asi que se pinta letra a letra sobre la cuadricula fisica.
    Public Sub Espaciado(ByVal g As Graphics, ByVal texto As String, ByVal f As Font, ByVal tinta As Color, ByVal x As Single, ByVal centro As Single, ByVal espacio As Single)
        ' Each character is drawn by Poner with no width, so it is never ellipsized. The cursor
        ' advances by that character's own measured width plus espacio: for "AB" with widths 8 and
        ' 9 and espacio 1.5, A starts at x and B at x + 9.5.
        Dim cursor As Single = x
        ' Characters are measured one at a time, so kerning between pairs is lost, and the line
        ' can come out slightly wider than the same text drawn by Poner.
        For Each letra As Char In texto
            Dim s As String = letra.ToString()
            Poner(g, s, f, tinta, cursor, centro)
            cursor += MedirNitido(g, s, f) + espacio
        Next
    End Sub

    ''' <summary>
    ''' Adds the same per-letter width plus espacio that Espaciado advances by, so the result equals
    ''' the distance its cursor travels, including the espacio after the last letter. The "AB"
    ''' example gives 8 + 1.5 + 9 + 1.5 = 20; empty text returns 0.
    ''' </summary>
    Public Function MedirEspaciado(ByVal g As Graphics, ByVal texto As String, ByVal f As Font, ByVal espacio As Single) As Single
        Dim total As Single = 0
        For Each letra As Char In texto
            total += MedirNitido(g, letra.ToString(), f) + espacio
        Next
        Return total
    End Function

    ''' <summary>
    ''' Draws one line icon with its top-left corner at (x, y) in the current world units. Shapes
    ''' fit roughly a 24-unit square and the pen is 2 units wide; both are scaled by whatever
    ''' transform g already carries.
    ''' </summary>
    Public Sub Pintar(ByVal g As Graphics, ByVal cual As Simbolo, ByVal x As Single, ByVal y As Single, ByVal tinta As Color)
        ' Saving the state here lets the TranslateTransform below be undone at the end, so the
        ' caller's transform is left as it was.
        Dim estado As GraphicsState = g.Save()
        g.TranslateTransform(x, y)
        Using boli As New Pen(tinta, 2.0F)
            Using brocha As New SolidBrush(tinta)
                ' The joins and caps are set before the Select, so every shape shares round
                ' corners and round stroke ends.
                boli.LineJoin = LineJoin.Round
                boli.StartCap = LineCap.Round
                boli.EndCap = LineCap.Round
                ' A Simbolo value with no matching Case draws nothing, but the pen and brush are
                ' still created and the state is still restored.
                Select Case cual
                    Case Simbolo.Telefono
                        Using r As GraphicsPath = Redondeado(New RectangleF(6, 2, 12, 20), 2)
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawLine(boli, 11, 18, 13, 18)
                    Case Simbolo.Pantalla
                        Using r As GraphicsPath = Redondeado(New RectangleF(2, 4, 20, 13), 2)
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawLine(boli, 8, 21, 16, 21)
                        g.DrawLine(boli, 12, 17, 12, 21)
                    Case Simbolo.Camara
                        g.DrawPolygon(boli, New PointF() {New PointF(3, 7), New PointF(7, 7), New PointF(9, 4), New PointF(15, 4), New PointF(17, 7), New PointF(21, 7), New PointF(21, 20), New PointF(3, 20)})
                        g.DrawEllipse(boli, 8.5F, 9.5F, 7, 7)
                    Case Simbolo.Video
                        Using r As GraphicsPath = Redondeado(New RectangleF(2, 6, 13, 12), 2)
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawPolygon(boli, New PointF() {New PointF(15, 10), New PointF(22, 7), New PointF(22, 17), New PointF(15, 14)})
                    Case Simbolo.Reporte
                        g.DrawPolygon(boli, New PointF() {New PointF(5, 2), New PointF(14, 2), New PointF(19, 7), New PointF(19, 22), New PointF(5, 22)})
                        g.DrawLine(boli, 12, 9, 12, 14)
                        g.FillEllipse(brocha, 10.8F, 16.5F, 2.6F, 2.6F)
                    Case Simbolo.Actualizar
                        ' Two 140-degree arcs on one circle, centred at (12, 12) with radius 8,
                        ' leave 40-degree gaps on the right and left. The arrowheads below sit at
                        ' the arc ends at 340 degrees, about (19.5, 9.3), and 160 degrees, about
                        ' (4.5, 14.7).
                        g.DrawArc(boli, 4, 4, 16, 16, 200, 140)
                        g.DrawArc(boli, 4, 4, 16, 16, 20, 140)
                        g.DrawLines(boli, New PointF() {New PointF(20, 4), New PointF(19.5F, 9.5F), New PointF(14, 9)})
                        g.DrawLines(boli, New PointF() {New PointF(4, 20), New PointF(4.5F, 14.5F), New PointF(10, 15)})
                    Case Simbolo.Detener
                        g.FillRectangle(brocha, 6, 6, 12, 12)
                    Case Simbolo.Registro
                        g.DrawPolygon(boli, New PointF() {New PointF(5, 2), New PointF(14, 2), New PointF(19, 7), New PointF(19, 22), New PointF(5, 22)})
                        g.DrawLine(boli, 9, 11, 15, 11)
                        g.DrawLine(boli, 9, 15, 15, 15)
                        g.DrawLine(boli, 9, 19, 13, 19)
                    Case Simbolo.Encendido
                        ' The arc starts at 300 degrees and sweeps 300, ending at 240. Because y
                        ' points down, this leaves a 60-degree gap centred on the top (270
                        ' degrees), where the vertical stroke from y 2 to 11 passes.
                        g.DrawArc(boli, 4, 5, 16, 16, 300, 300)
                        g.DrawLine(boli, 12, 2, 12, 11)
                    Case Simbolo.Completa
                        g.DrawLines(boli, New PointF() {New PointF(4, 9), New PointF(4, 4), New PointF(9, 4)})
                        g.DrawLines(boli, New PointF() {New PointF(15, 4), New PointF(20, 4), New PointF(20, 9)})
                        g.DrawLines(boli, New PointF() {New PointF(20, 15), New PointF(20, 20), New PointF(15, 20)})
                        g.DrawLines(boli, New PointF() {New PointF(9, 20), New PointF(4, 20), New PointF(4, 15)})
                    Case Simbolo.Reducir
                        ' These are the same four corner brackets as Completa, but turned inward,
                        ' with their corners at 9 and 15 instead of 4 and 20.
                        g.DrawLines(boli, New PointF() {New PointF(9, 4), New PointF(9, 9), New PointF(4, 9)})
                        g.DrawLines(boli, New PointF() {New PointF(20, 9), New PointF(15, 9), New PointF(15, 4)})
                        g.DrawLines(boli, New PointF() {New PointF(15, 20), New PointF(15, 15), New PointF(20, 15)})
                        g.DrawLines(boli, New PointF() {New PointF(4, 15), New PointF(9, 15), New PointF(9, 20)})
                    Case Simbolo.Minimizar
                        g.DrawLine(boli, 5, 12, 19, 12)
                    Case Simbolo.Mas
                        ' Three 3-unit dots, each centred at x 12, at y 5, 12 and 19.
                        g.FillEllipse(brocha, 10.5F, 3.5F, 3, 3)
                        g.FillEllipse(brocha, 10.5F, 10.5F, 3, 3)
                        g.FillEllipse(brocha, 10.5F, 17.5F, 3, 3)
                    Case Simbolo.VolumenSubir
                        g.DrawPolygon(boli, New PointF() {New PointF(3, 9), New PointF(7, 9), New PointF(12, 4), New PointF(12, 20), New PointF(7, 15), New PointF(3, 15)})
                        g.DrawLine(boli, 15, 12, 21, 12)
                        ' VolumenBajar below reuses this speaker outline and horizontal stroke;
                        ' only this vertical stroke at x 18 turns the minus into a plus.
                        g.DrawLine(boli, 18, 9, 18, 15)
                    Case Simbolo.VolumenBajar
                        g.DrawPolygon(boli, New PointF() {New PointF(3, 9), New PointF(7, 9), New PointF(12, 4), New PointF(12, 20), New PointF(7, 15), New PointF(3, 15)})
                        g.DrawLine(boli, 15, 12, 21, 12)
                    Case Simbolo.Enviar
                        g.DrawLine(boli, 12, 3, 12, 15)
                        g.DrawLines(boli, New PointF() {New PointF(7, 8), New PointF(12, 3), New PointF(17, 8)})
                        g.DrawLines(boli, New PointF() {New PointF(4, 16), New PointF(4, 21), New PointF(20, 21), New PointF(20, 16)})
                    Case Simbolo.Traer
                        g.DrawLine(boli, 12, 3, 12, 15)
                        g.DrawLines(boli, New PointF() {New PointF(7, 10), New PointF(12, 15), New PointF(17, 10)})
                        g.DrawLines(boli, New PointF() {New PointF(4, 16), New PointF(4, 21), New PointF(20, 21), New PointF(20, 16)})
                    Case Simbolo.Atras
                        g.DrawLines(boli, New PointF() {New PointF(15, 5), New PointF(8, 12), New PointF(15, 19)})
                    Case Simbolo.Inicio
                        g.DrawEllipse(boli, 5, 5, 14, 14)
                    Case Simbolo.Recientes
                        g.DrawLine(boli, 5, 7, 19, 7)
                        g.DrawLine(boli, 5, 12, 19, 12)
                        g.DrawLine(boli, 5, 17, 19, 17)
                    Case Simbolo.Ubicacion
                        Using r As New GraphicsPath()
                            ' The arc lies on a circle centred at (12, 9.5) with radius 7. It runs
                            ' from 135 degrees and sweeps 270, ending at 45 degrees, which is
                            ' (16.95, 14.45). The line starts from that exact point and goes to
                            ' the tip at (12, 21), and CloseFigure returns to the arc start at
                            ' about (7.05, 14.45).
                            r.AddArc(5, 2.5F, 14, 14, 135, 270)
                            r.AddLine(16.95F, 14.45F, 12, 21)
                            r.CloseFigure()
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawEllipse(boli, 9.5F, 7, 5, 5)
                    Case Simbolo.Carpeta
                        g.DrawPolygon(boli, New PointF() {New PointF(3, 5), New PointF(9, 5), New PointF(11, 8), New PointF(21, 8), New PointF(21, 19), New PointF(3, 19)})
                    ' Archivo and Documento share the folded-corner outline and the fold crease;
                    ' only Documento adds the two text lines.
                    Case Simbolo.Archivo, Simbolo.Documento
                        g.DrawPolygon(boli, New PointF() {New PointF(4, 2), New PointF(14, 2), New PointF(20, 8), New PointF(20, 22), New PointF(4, 22)})
                        g.DrawLines(boli, New PointF() {New PointF(14, 2), New PointF(14, 8), New PointF(20, 8)})
                        If cual = Simbolo.Documento Then
                            g.DrawLine(boli, 8, 13, 16, 13)
                            g.DrawLine(boli, 8, 17, 13, 17)
                        End If
                    Case Simbolo.Subir
                        g.DrawLine(boli, 12, 4, 12, 20)
                        g.DrawLines(boli, New PointF() {New PointF(6, 10), New PointF(12, 4), New PointF(18, 10)})
                    Case Simbolo.Copiar
                        g.DrawRectangle(boli, 9, 9, 11, 12)
                        g.DrawLines(boli, New PointF() {New PointF(5, 15), New PointF(4, 15), New PointF(4, 3), New PointF(15, 3), New PointF(15, 5)})
                    Case Simbolo.Cortar
                        g.DrawEllipse(boli, 3, 15, 6, 6)
                        g.DrawEllipse(boli, 15, 15, 6, 6)
                        g.DrawLine(boli, 8, 16, 18, 3)
                        g.DrawLine(boli, 16, 16, 6, 3)
                    Case Simbolo.Pegar
                        g.DrawRectangle(boli, 5, 5, 14, 16)
                        g.DrawRectangle(boli, 9, 3, 6, 4)
                    Case Simbolo.Lapiz
                        g.DrawPolygon(boli, New PointF() {New PointF(4, 20), New PointF(5, 15), New PointF(16, 4), New PointF(20, 8), New PointF(9, 19)})
                    Case Simbolo.Informacion
                        g.DrawEllipse(boli, 3, 3, 18, 18)
                        g.DrawLine(boli, 12, 11, 12, 16)
                        g.FillEllipse(brocha, 10.7F, 6.2F, 2.6F, 2.6F)
                    Case Simbolo.Basura
                        g.DrawLine(boli, 4, 7, 20, 7)
                        g.DrawLines(boli, New PointF() {New PointF(9, 7), New PointF(9, 4), New PointF(15, 4), New PointF(15, 7)})
                        g.DrawLines(boli, New PointF() {New PointF(6, 7), New PointF(7, 20), New PointF(17, 20), New PointF(18, 7)})
                    Case Simbolo.Bandeja
                        g.DrawLine(boli, 12, 4, 12, 14)
                        g.DrawLines(boli, New PointF() {New PointF(8, 10), New PointF(12, 14), New PointF(16, 10)})
                        g.DrawLines(boli, New PointF() {New PointF(4, 15), New PointF(4, 20), New PointF(20, 20), New PointF(20, 15)})
                    Case Simbolo.Persona
                        g.DrawEllipse(boli, 8, 3, 8, 8)
                        ' Upper half of an ellipse centred at (12, 20), since angles run clockwise
                        ' with y pointing down; the line at y 20 closes it into shoulders.
                        g.DrawArc(boli, 4, 13, 16, 14, 180, 180)
                        g.DrawLine(boli, 4, 20, 20, 20)
                    Case Simbolo.Llamada
                        g.DrawBezier(boli, 5, 4, 3, 12, 12, 21, 20, 19)
                        g.DrawLines(boli, New PointF() {New PointF(5, 4), New PointF(9, 4), New PointF(10, 9), New PointF(8, 10)})
                        g.DrawLines(boli, New PointF() {New PointF(20, 19), New PointF(20, 15), New PointF(15, 14), New PointF(14, 16)})
                    Case Simbolo.Correo
                        g.DrawRectangle(boli, 3, 5, 18, 14)
                        g.DrawLines(boli, New PointF() {New PointF(3, 6), New PointF(12, 13), New PointF(21, 6)})
                    Case Simbolo.Web
                        g.DrawEllipse(boli, 3, 3, 18, 18)
                        g.DrawEllipse(boli, 8, 3, 8, 18)
                        g.DrawLine(boli, 3, 12, 21, 12)
                    Case Simbolo.Componente
                        g.DrawRectangle(boli, 4, 4, 7, 7)
                        g.DrawRectangle(boli, 13, 4, 7, 7)
                        g.DrawRectangle(boli, 4, 13, 7, 7)
                        g.DrawRectangle(boli, 13, 13, 7, 7)
                    Case Simbolo.Enchufe
                        g.DrawLine(boli, 9, 3, 9, 8)
                        g.DrawLine(boli, 15, 3, 15, 8)
                        g.DrawLine(boli, 6, 8, 18, 8)
                        ' The sweep from 0 to 180 degrees is the lower half of a circle centred at
                        ' (12, 8) with radius 6. It ends at y 14, where the cable stroke begins.
                        g.DrawArc(boli, 6, 2, 12, 12, 0, 180)
                        g.DrawLine(boli, 12, 14, 12, 21)
                    Case Simbolo.Alerta
                        g.DrawPolygon(boli, New PointF() {New PointF(12, 3), New PointF(22, 20), New PointF(2, 20)})
                        g.DrawLine(boli, 12, 9, 12, 14)
                        g.FillEllipse(brocha, 10.8F, 15.8F, 2.4F, 2.4F)
                    Case Simbolo.Correcto
                        g.DrawLines(boli, New PointF() {New PointF(5, 12), New PointF(10, 17), New PointF(19, 7)})
                    Case Simbolo.Wifi
                        ' All three arcs and the dot share the centre (12, 19): -2 + 14, 3 + 9 and
                        ' 7.5 + 4.5 all give 12, and 10.8 + 1.2 gives the dot's centre. Each arc
                        ' spans 225 to 315 degrees, the quarter directly above that centre.
                        g.DrawArc(boli, -2, 5, 28, 28, 225, 90)
                        g.DrawArc(boli, 3, 10, 18, 18, 225, 90)
                        g.DrawArc(boli, 7.5F, 14.5F, 9, 9, 225, 90)
                        g.FillEllipse(brocha, 10.8F, 17.8F, 2.4F, 2.4F)
                    Case Simbolo.Ajustes
                        g.DrawLine(boli, 4, 7, 20, 7)
                        g.DrawLine(boli, 4, 17, 20, 17)
                        ' Filled 6-unit knobs are centred on each line, at x 16 on the upper line
                        ' and x 8 on the lower one.
                        g.FillEllipse(brocha, 13, 4, 6, 6)
                        g.FillEllipse(brocha, 5, 14, 6, 6)
                    Case Simbolo.Pregunta
                        g.DrawEllipse(boli, 3, 3, 18, 18)
                        g.DrawBezier(boli, 9, 10, 9, 6, 16, 6, 15, 10)
                        g.DrawBezier(boli, 15, 10, 14.5F, 12, 12, 12, 12, 14)
                        g.FillEllipse(brocha, 10.8F, 16, 2.4F, 2.4F)
                    Case Simbolo.Cerrar
                        g.DrawLine(boli, 6, 6, 18, 18)
                        g.DrawLine(boli, 18, 6, 6, 18)
                    Case Simbolo.Arriba
                        g.DrawLines(boli, New PointF() {New PointF(6, 15), New PointF(12, 9), New PointF(18, 15)})
                    Case Simbolo.Derecha
                        g.DrawLines(boli, New PointF() {New PointF(9, 6), New PointF(15, 12), New PointF(9, 18)})
                    Case Simbolo.Imagen
                        Using r As GraphicsPath = Redondeado(New RectangleF(3, 3, 18, 18), 2)
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawEllipse(boli, 7, 7, 4, 4)
                        g.DrawLines(boli, New PointF() {New PointF(21, 15), New PointF(16, 10), New PointF(5, 21)})
                    Case Simbolo.CarpetaMas
                        g.DrawPolygon(boli, New PointF() {New PointF(3, 5), New PointF(9, 5), New PointF(11, 7), New PointF(21, 7), New PointF(21, 19), New PointF(3, 19)})
                        g.DrawLine(boli, 12, 10, 12, 16)
                        g.DrawLine(boli, 9, 13, 15, 13)
                    Case Simbolo.Usb
                        g.DrawLine(boli, 12, 2, 12, 17)
                        g.DrawLines(boli, New PointF() {New PointF(9.5F, 4.5F), New PointF(12, 2), New PointF(14.5F, 4.5F)})
                        g.DrawEllipse(boli, 9.8F, 17.3F, 4.4F, 4.4F)
                        g.DrawLines(boli, New PointF() {New PointF(12, 14), New PointF(7, 11), New PointF(7, 8.5F)})
                        g.DrawLines(boli, New PointF() {New PointF(12, 12), New PointF(17, 9), New PointF(17, 6.5F)})
                        g.DrawRectangle(boli, 15.6F, 4.2F, 2.8F, 2.4F)
                        g.DrawEllipse(boli, 5.8F, 6.2F, 2.4F, 2.4F)
                    Case Simbolo.Cuadro
                        g.DrawRectangle(boli, 5, 5, 14, 14)
                    Case Simbolo.Restaurar
                        g.DrawRectangle(boli, 5, 8, 11, 11)
                        g.DrawLines(boli, New PointF() {New PointF(8, 8), New PointF(8, 5), New PointF(19, 5), New PointF(19, 16), New PointF(16, 16)})
                    Case Simbolo.Paquete
                        g.DrawPolygon(boli, New PointF() {New PointF(21, 8), New PointF(12, 3), New PointF(3, 8), New PointF(12, 13)})
                        g.DrawLines(boli, New PointF() {New PointF(3, 8), New PointF(3, 16), New PointF(12, 21), New PointF(21, 16), New PointF(21, 8)})
                        g.DrawLine(boli, 12, 13, 12, 21)
                    Case Simbolo.Flecha
                        g.DrawLine(boli, 5, 12, 19, 12)
                        g.DrawLines(boli, New PointF() {New PointF(13, 6), New PointF(19, 12), New PointF(13, 18)})
                    Case Simbolo.Abajo
                        g.DrawLines(boli, New PointF() {New PointF(6, 9), New PointF(12, 15), New PointF(18, 9)})
                    Case Simbolo.Octagono
                        g.DrawPolygon(boli, New PointF() {New PointF(8, 2), New PointF(16, 2), New PointF(22, 8), New PointF(22, 16), New PointF(16, 22), New PointF(8, 22), New PointF(2, 16), New PointF(2, 8)})
                        g.DrawLine(boli, 12, 8, 12, 13)
                        g.FillEllipse(brocha, 10.8F, 14.8F, 2.4F, 2.4F)
                    Case Simbolo.Escudo
                        Using r As New GraphicsPath()
                            ' The outline runs from the bottom point (12, 22) up the right side,
                            ' over the peak at (12, 2) and down the left side. The two Beziers
                            ' mirror each other about x 12, so the shield is symmetric.
                            r.AddBezier(12, 22, 12, 22, 20, 18, 20, 12)
                            r.AddLine(20, 12, 20, 5)
                            r.AddLine(20, 5, 12, 2)
                            r.AddLine(12, 2, 4, 5)
                            r.AddLine(4, 5, 4, 12)
                            r.AddBezier(4, 12, 4, 18, 12, 22, 12, 22)
                            r.CloseFigure()
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawLines(boli, New PointF() {New PointF(9, 12), New PointF(11, 14), New PointF(15, 10)})
                    Case Simbolo.CarpetaRedonda
                        Using r As New GraphicsPath()
                            ' Each corner is a 4-unit arc square with radius 2, and each line
                            ' starts exactly where the previous arc ends; for example, the first
                            ' arc ends at (5, 5). Because of this, AddArc adds no extra connecting
                            ' segments.
                            r.AddArc(3, 5, 4, 4, 180, 90)
                            r.AddLine(5, 5, 9, 5)
                            r.AddLine(9, 5, 11, 7)
                            r.AddLine(11, 7, 19, 7)
                            r.AddArc(17, 7, 4, 4, 270, 90)
                            r.AddLine(21, 9, 21, 17)
                            r.AddArc(17, 15, 4, 4, 0, 90)
                            r.AddLine(19, 19, 5, 19)
                            r.AddArc(3, 15, 4, 4, 90, 90)
                            r.CloseFigure()
                            g.DrawPath(boli, r)
                        End Using
                    Case Simbolo.Hoja
                        Using r As New GraphicsPath()
                            r.AddLine(14, 2, 6, 2)
                            ' The sweeps are negative because the outline runs leftward from the
                            ' fold at (14, 2), down the left side and across the bottom, so its
                            ' corners are traced counter-clockwise. CloseFigure's diagonal from
                            ' (20, 8) back to (14, 2) forms the folded corner.
                            r.AddArc(4, 2, 4, 4, 270, -90)
                            r.AddLine(4, 4, 4, 20)
                            r.AddArc(4, 18, 4, 4, 180, -90)
                            r.AddLine(6, 22, 18, 22)
                            r.AddArc(16, 18, 4, 4, 90, -90)
                            r.AddLine(20, 20, 20, 8)
                            r.CloseFigure()
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawLines(boli, New PointF() {New PointF(14, 2), New PointF(14, 8), New PointF(20, 8)})
                        g.DrawLine(boli, 8, 13, 16, 13)
                        g.DrawLine(boli, 8, 17, 13, 17)
                    Case Simbolo.Lista
                        g.DrawLine(boli, 9, 6, 20, 6)
                        g.DrawLine(boli, 9, 12, 20, 12)
                        g.DrawLine(boli, 9, 18, 20, 18)
                        g.FillEllipse(brocha, 3.0F, 5.0F, 2.0F, 2.0F)
                        g.FillEllipse(brocha, 3.0F, 11.0F, 2.0F, 2.0F)
                        g.FillEllipse(brocha, 3.0F, 17.0F, 2.0F, 2.0F)
                    Case Simbolo.AtrasSolido
                        ' Filled with the brush instead of stroked, so this arrow has no pen width
                        ' and no rounded caps.
                        g.FillPolygon(brocha, New PointF() {New PointF(17, 4.5F), New PointF(5, 12), New PointF(17, 19.5F)})
                    Case Simbolo.Mano
                        g.DrawLine(boli, 8.5F, 11, 8.5F, 6)
                        g.DrawLine(boli, 11.5F, 11, 11.5F, 4)
                        g.DrawLine(boli, 14.5F, 11, 14.5F, 6)
                        ' The palm path is never closed, so it stays an open stroke that ends at
                        ' (17, 11) below the right finger.
                        Using r As New GraphicsPath()
                            r.AddLine(8.5F, 11, 6.5F, 13)
                            r.AddBezier(6.5F, 13, 5, 15, 9, 21, 12, 21)
                            r.AddBezier(12, 21, 16, 21, 18, 18, 18, 14)
                            r.AddLine(18, 14, 17, 11)
                            g.DrawPath(boli, r)
                        End Using
                    Case Simbolo.Ojo
                        Using r As New GraphicsPath()
                            ' Four Beziers, two for each lid; the duplicated control points at (2,
                            ' 12) and (22, 12) make the lids meet in sharp corners.
                            r.AddBezier(2, 12, 2, 12, 6, 5, 12, 5)
                            r.AddBezier(12, 5, 18, 5, 22, 12, 22, 12)
                            r.AddBezier(22, 12, 22, 12, 18, 19, 12, 19)
                            r.AddBezier(12, 19, 6, 19, 2, 12, 2, 12)
                            r.CloseFigure()
                            g.DrawPath(boli, r)
                        End Using
                        g.DrawEllipse(boli, 9.0F, 9.0F, 6.0F, 6.0F)
                    Case Simbolo.Edificio
                        g.DrawPolygon(boli, New PointF() {New PointF(6, 21), New PointF(6, 4), New PointF(16, 4), New PointF(16, 21)})
                        g.DrawLine(boli, 2, 21, 22, 21)
                        g.DrawLines(boli, New PointF() {New PointF(16, 10), New PointF(19, 10), New PointF(19, 21)})
                        g.DrawLine(boli, 9, 8, 13, 8)
                        g.DrawLine(boli, 9, 12, 13, 12)
                        g.DrawLine(boli, 9, 16, 13, 16)
                    Case Simbolo.Disco
                        g.DrawEllipse(boli, 4.0F, 4.0F, 16.0F, 16.0F)
                        g.DrawEllipse(boli, 9.0F, 9.0F, 6.0F, 6.0F)
                End Select
            End Using
        End Using
        ' Restoring after the Using blocks return g to the saved transform, so repeated calls at
        ' different (x, y) do not add up their translations.
        g.Restore(estado)
    End Sub

End Module
