Imports System.Drawing.Drawing2D

''' <summary>
''' Botón de aspecto translúcido para fondos oscuros, con texto opcional e
''' icono — o sin texto (botón de icono) cuando <see cref="SoloIcono"/> es
''' verdadero.
''' </summary>
Public Class BotonOscuro
    Inherits Button

    Private _simbolo As Simbolo = Simbolo.Camara
    Private _estilo As EstiloOscuro = EstiloOscuro.Herramienta
    Private _soloIcono As Boolean
    Private _activo As Boolean
    Private _encima As Boolean
    ''' <summary>
    ''' Color.Empty means no own background: OnPaint then clears to the parent's colour.
    ''' </summary>
    Private _fondo As Color = Color.Empty
    ''' <summary>
    ''' 0 means the size comes from the style; the setter turns negatives into 0.
    ''' </summary>
    Private _letraFija As Single

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        ' No se selecciona ni entra en el orden del tabulador.
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>El icono a su izquierda.</summary>
    <System.ComponentModel.DefaultValue(Simbolo.Camara)>
    Public Property Simbolo As Simbolo
        Get
            Return _simbolo
        End Get
        Set(ByVal value As Simbolo)
            _simbolo = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(EstiloOscuro.Herramienta)>
    Public Property Estilo As EstiloOscuro
        Get
            Return _estilo
        End Get
        Set(ByVal value As EstiloOscuro)
            _estilo = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Sin letra: el botón es solo el icono.</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property SoloIcono As Boolean
        Get
            Return _soloIcono
        End Get
        Set(ByVal value As Boolean)
            _soloIcono = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Estado de activado (p. ej. opción seleccionada): en el estilo
    ''' Segmento, relleno azul con letra e icono blancos.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property Activo As Boolean
        Get
            Return _activo
        End Get
        Set(ByVal value As Boolean)
            _activo = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Fondo del botón: vacío = el del elemento que lo lleva.</summary>
    Public Property Fondo As Color
        Get
            Return _fondo
        End Get
        Set(ByVal value As Color)
            _fondo = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Letra a tamaño fijo: 0 = según el estilo.</summary>
    Public Property LetraFija As Single
        Get
            Return _letraFija
        End Get
        Set(ByVal value As Single)
            _letraFija = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    ''' <summary>El ancho natural del botón, en píxeles: para ceñirlo a su contenido.</summary>
    Public Function AnchoIdeal() As Integer
        Using g = CreateGraphics()
            Dim esc = Dibujo.Preparar(g)
            ' AnchoContenido works in unscaled units; multiplying by the scale and rounding up
            ' gives whole pixels that do not cut the content. Herramienta with 40 units of text:
            ' 10 + 17 + 9 + 40 + 12 = 88, which is 110 pixels at scale 1.25.
            Return CInt(Math.Ceiling(AnchoContenido(g) * esc))
        End Using
    End Function

    Private Function TamanoLetra() As Single
        ' Letra a tamaño fijo si se fija una; si no, tamaño por estilo.
        If _letraFija > 0 Then Return _letraFija
        ' Enlace 11.5, Grupo and Segmento 13, every other style 12.5.
        Select Case _estilo
            Case EstiloOscuro.Enlace : Return 11.5F
            Case EstiloOscuro.Grupo, EstiloOscuro.Segmento : Return 13.0F
            Case Else : Return 12.5F
        End Select
    End Function

    Private Function PesoLetra() As Integer
        ' Only Enlace uses regular weight; all other styles are semibold.
        Return If(_estilo = EstiloOscuro.Enlace, 400, 600)
    End Function

    Private Function MedirTexto(ByVal g As Graphics, ByVal esc As Single) As Single
        If Text = "" Then Return 0
        ' The font is built at pixel size (size × esc) so GDI measures real pixels; dividing the
        ' width by esc brings it back to the unscaled units of the layout. The Max guards stop a
        ' zero font size or a division by zero.
        Dim f = Dibujo.Fuente(TamanoLetra() * Math.Max(0.1F, esc), PesoLetra(), "Segoe UI")
        ' Same NoPrefix, SingleLine and NoPadding flags as PintarLetra, so the measured width
        ' matches what is drawn; the 4096 bound leaves a single line unconstrained.
        Return System.Windows.Forms.TextRenderer.MeasureText(g, Text, f, New Size(4096, 4096),
                System.Windows.Forms.TextFormatFlags.NoPrefix Or
                System.Windows.Forms.TextFormatFlags.SingleLine Or
                System.Windows.Forms.TextFormatFlags.NoPadding).Width / Math.Max(0.01F, esc)
    End Function

    ' Letra con TextRenderer (GDI) y sin relleno, no con el DrawString de GDI+.
    Private Sub PintarLetra(ByVal g As Graphics, ByVal esc As Single, ByVal tinta As Color,
                            ByVal x As Single, ByVal centro As Single, ByVal ancho As Single,
                            Optional ByVal alineacion As StringAlignment = StringAlignment.Near)
        If Text = "" Then Return
        Dim f = Dibujo.Fuente(TamanoLetra() * Math.Max(0.1F, esc), PesoLetra(), "Segoe UI")
        ' The rectangle is one line tall plus 2 pixels, centred on centro: a 17.3-pixel line gives
        ' 18 + 2 = 20, with its top at centro × esc − 10.
        Dim alto = CInt(Math.Ceiling(Dibujo.AltoLinea(f))) + 2
        ' Positions are multiplied back by esc because TextRenderer draws in device pixels and
        ' does not apply a Graphics scale.
        Dim r As New Rectangle(CInt(Math.Round(x * esc)), CInt(Math.Round(centro * esc)) - alto \ 2,
                               Math.Max(2, CInt(Math.Round(ancho * esc))), alto)
        ' EndEllipsis ends text wider than the rectangle with an ellipsis instead of clipping it
        ' mid-letter.
        Dim tf = System.Windows.Forms.TextFormatFlags.EndEllipsis Or
                 System.Windows.Forms.TextFormatFlags.NoPrefix Or
                 System.Windows.Forms.TextFormatFlags.SingleLine Or
                 System.Windows.Forms.TextFormatFlags.VerticalCenter Or
                 System.Windows.Forms.TextFormatFlags.NoPadding
        Select Case alineacion
            Case StringAlignment.Center : tf = tf Or System.Windows.Forms.TextFormatFlags.HorizontalCenter
            Case StringAlignment.Far : tf = tf Or System.Windows.Forms.TextFormatFlags.Right
            ' Default adds no flag, leaving the text left-aligned.
            Case Else : tf = tf Or System.Windows.Forms.TextFormatFlags.Default
        End Select
        System.Windows.Forms.TextRenderer.DrawText(g, Text, f, r, tinta, tf)
    End Sub

    Private Function TamanoIcono() As Single
        Select Case _estilo
            Case EstiloOscuro.Grupo : Return 16
            Case EstiloOscuro.Segmento : Return 15
            ' Enlace gets no icon: OnPaint returns before drawing one and AnchoContenido leaves it
            ' out.
            Case EstiloOscuro.Enlace : Return 0
            Case Else : Return 17
        End Select
    End Function

    Private Function Separacion() As Single
        ' Gap between the icon and the text.
        Return If(_estilo = EstiloOscuro.Grupo, 8.0F, 9.0F)
    End Function

    Private Function MargenIzquierdo() As Single
        Select Case _estilo
            Case EstiloOscuro.Grupo : Return 13
            Case EstiloOscuro.Herramienta : Return 10
            Case EstiloOscuro.Pildora : Return 12
            Case EstiloOscuro.Contorno : Return 14
            Case Else : Return 12
        End Select
    End Function

    Private Function MargenDerecho() As Single
        Select Case _estilo
            Case EstiloOscuro.Contorno : Return 14
            Case EstiloOscuro.Herramienta, EstiloOscuro.Grupo : Return 12
            ' Only Contorno gets a wider right margin; every other style uses 12.
            Case Else : Return 12
        End Select
    End Function

    Private Function AnchoContenido(ByVal g As Graphics) As Single
        Dim esc = g.DpiX / 96.0F
        Dim t = MedirTexto(g, esc)
        ' El enlace de texto no lleva icono: se mide lo escrito, nada más.
        If _estilo = EstiloOscuro.Enlace Then Return t + 8
        ' Separation and text count only when there is text to show: Herramienta with SoloIcono is
        ' 10 + 17 + 12 = 39 units wide; Grupo with 50 units of text is 13 + 16 + 8 + 50 + 12 = 99.
        Dim s = If(_soloIcono OrElse Text = "", 0.0F, Separacion() + t)
        Return MargenIzquierdo() + TamanoIcono() + s + MargenDerecho()
    End Function

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        _encima = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        _encima = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        ' Background order: Fondo if set, else the parent's colour, else the button's own
        ' BackColor.
        g.Clear(If(_fondo.IsEmpty, If(Parent Is Nothing, BackColor, Parent.BackColor), _fondo))
        Dim esc = Dibujo.Preparar(g), w = Width / esc, h = Height / esc
        ' A half-unit inset keeps the 1-unit pen inside the button so the border is not cut at the
        ' edges; Max(1, …) keeps the rectangle positive on tiny buttons.
        Dim caja = New RectangleF(0.5F, 0.5F, Math.Max(1, w - 1.5F), Math.Max(1, h - 1.5F))
        ' A disabled button does not react to the cursor.
        Dim hover = _encima AndAlso Enabled
        ' Transparent means not painted: the alpha checks below skip any fill or border left at
        ' this default.
        Dim relleno = Color.Transparent, borde = Color.Transparent, tinta = Color.White, tintaIcono = Color.White
        Dim radio As Single = 8
        ' Cada estilo lleva su relleno, borde y tinta, según el reposo, el
        ' cursor o el activo. Contorno y Pildora usan un blanco translúcido.
        Select Case _estilo
            Case EstiloOscuro.Herramienta
                ' Herramienta always has fill and border; the cursor only lightens the fill, and
                ' the icon takes a light blue apart from the text.
                relleno = If(hover, Color.FromArgb(41, 55, 64), Color.FromArgb(35, 48, 57))
                borde = Color.FromArgb(51, 68, 78)
                tinta = Color.FromArgb(240, 246, 249) : tintaIcono = Color.FromArgb(140, 208, 238)
            Case EstiloOscuro.Peligro
                relleno = If(hover, Color.FromArgb(70, 44, 47), Color.FromArgb(55, 38, 41))
                borde = Color.FromArgb(138, 46, 39)
                tinta = Color.FromArgb(255, 190, 185) : tintaIcono = Color.FromArgb(255, 152, 143)
            Case EstiloOscuro.Grupo
                radio = 7
                ' Grupo has no border and no fill at rest; the fill appears only under the cursor.
                If hover Then relleno = Color.FromArgb(35, 48, 57)
                tinta = Color.FromArgb(231, 238, 242) : tintaIcono = Color.FromArgb(178, 196, 205)
            Case EstiloOscuro.Contorno
                ' Contorno shows only a translucent white border at rest, plus a faint white fill
                ' under the cursor.
                borde = Color.FromArgb(90, 255, 255, 255)
                If hover Then relleno = Color.FromArgb(38, 255, 255, 255)
            Case EstiloOscuro.Pildora
                borde = Color.FromArgb(56, 255, 255, 255)
                relleno = If(hover, Color.FromArgb(56, 255, 255, 255), Color.FromArgb(31, 255, 255, 255))
            Case EstiloOscuro.Segmento
                ' Los elementos de un grupo de opciones excluyentes: el activo va
                ' en azul, los demás oscuros.
                radio = 7
                ' An active segment ignores the cursor: it stays Dibujo.Azul with white text and
                ' icon.
                If _activo Then
                    relleno = Dibujo.Azul : tinta = Color.White : tintaIcono = Color.White
                Else
                    If hover Then relleno = Color.FromArgb(30, 40, 45)
                    tinta = Color.FromArgb(178, 196, 205)
                    tintaIcono = Color.FromArgb(178, 196, 205)
                End If
            Case EstiloOscuro.Enlace
                ' Acción de enlace: solo letra, sin borde; un leve relleno al pasar.
                radio = 6
                If hover Then relleno = Color.FromArgb(24, 255, 255, 255)
                tinta = If(hover, Color.FromArgb(190, 232, 250), Color.FromArgb(150, 214, 240))
                tintaIcono = tinta
        End Select
        ' Disabled overrides every style's tint, an active segment's white included.
        If Not Enabled Then tinta = Color.FromArgb(124, 140, 148) : tintaIcono = tinta
        If relleno.A > 0 Then
            ' Fill and border use the same rounded outline, with the radius the style chose.
            Using c As New SolidBrush(relleno), p = Dibujo.Redondeado(caja, radio)
                g.FillPath(c, p)
            End Using
        End If
        If borde.A > 0 Then
            Using ls As New Pen(borde, 1.0F), p = Dibujo.Redondeado(caja, radio)
                g.DrawPath(ls, p)
            End Using
        End If
        Dim tamIcono = TamanoIcono()
        ' With SoloIcono the text is not measured, so only the icon is laid out.
        Dim anchoTexto = If(_soloIcono, 0.0F, MedirTexto(g, esc))
        ' Segmento with a 15-unit icon and 40 units of text: 15 + 9 + 40 = 64; in a 100-unit
        ' button the centring below gives ix = (100 − 64) / 2 = 18.
        Dim anchoContenido = tamIcono + If(anchoTexto > 0, Separacion() + anchoTexto, 0.0F)
        Dim centro = h / 2
        If _estilo = EstiloOscuro.Enlace Then
            ' Enlace: la letra, alineada al margen derecho sin icono ninguno.
            PintarLetra(g, esc, tinta, 0, centro, Math.Max(10, w - 2), StringAlignment.Far)
            Return
        End If
        Dim ix As Single
        If _estilo = EstiloOscuro.Segmento Then
            ' Los segmentos van centrados.
            ix = Math.Max(4, (w - anchoContenido) / 2)
        ElseIf _soloIcono Then
            ' Only the icon is centred, since with SoloIcono no text follows.
            ix = Math.Max(2, (w - tamIcono) / 2)
        Else
            ix = MargenIzquierdo()
        End If
        If tamIcono > 0 Then
            ' The icon's transform is saved and restored so the text after it is placed without
            ' it.
            Dim s = g.Save()
            ' Moves the origin to the icon's top-left and scales by tamIcono / 24, e.g. 17 / 24 ≈
            ' 0.71 for Herramienta.
            g.TranslateTransform(ix, centro - tamIcono / 2.0F) : g.ScaleTransform(tamIcono / 24.0F, tamIcono / 24.0F)
            Dibujo.Pintar(g, _simbolo, 0, 0, tintaIcono)
            g.Restore(s)
        End If
        If anchoTexto > 0 Then
            ' Text starts after the icon and its gap; with no icon it starts at ix.
            Dim tx = ix + If(tamIcono > 0, tamIcono + Separacion(), 0.0F)
            ' The text may use the rest of the button minus 4 units, never under 12; any excess
            ' ends in an ellipsis.
            Dim an = Math.Max(12, w - tx - 4)
            PintarLetra(g, esc, tinta, tx, centro, an)
        End If
    End Sub

End Class
