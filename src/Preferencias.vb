Imports System.ComponentModel

''' <summary>
''' Preferencias de la interfaz y de los controles. Son datos simples (no el formulario en
''' sí) y se guardan en un archivo "clave=valor", legible y editable a mano.
''' </summary>
Public Class Preferencias

    ' Captura de pantalla en vivo
    Public Property Resolucion As Integer = 1024
    ''' <summary>
    ''' Each initializer is the value a key keeps when Leer finds it missing or unreadable, so
    ''' changing one changes the default for every file that lacks that key.
    ''' </summary>
    Public Property VideoMbps As Integer = 8
    Public Property Cuadros As Integer = 30
    Public Property VideoCodec As String = "h264"
    ' Audio
    Public Property EscucharAudio As Boolean
    Public Property AudioOrigen As String = "output"
    Public Property AudioCodec As String = "opus"
    Public Property AudioKbps As Integer = 128
    Public Property FormatoVideo As String = "mp4"
    Public Property GrabarAudio As Boolean
    ' Al detener la grabación
    Public Property MostrarAlTerminar As Boolean = True
    Public Property CapturaAlPortapapeles As Boolean = True
    ' Conexión
    Public Property MantenerDespierto As Boolean = True
    Public Property MostrarToques As Boolean
    Public Property ApagarPantalla As Boolean
    Public Property ApagarAlCerrar As Boolean
    Public Property SoloVer As Boolean
    ' Almacenar
    Public Property CarpetaDestino As String = ""
    ''' <summary>
    ''' When True, Ajustes.CarpetaDe nests files in a subfolder named from the device's model and
    ''' serial number.
    ''' </summary>
    Public Property CarpetaPorEquipo As Boolean = True
    Public Property SegundosActualizar As Integer = 30
    ' Aplicación
    Public Property IniciarOculto As Boolean
    ' Historial
    Public Property DiasConservar As Integer
    ' Servidor de la cuenta en la nube
    Public Property Servidor As String = "control.sistemas-ejemplo.example"

    Private Shared ReadOnly Property Archivo As String
        Get
            Return IO.Path.Combine(Ajustes.CarpetaDatos, "preferencias.txt")
        End Get
    End Property

    ''' <summary>
    ''' Shared cache behind Actual; it stays Nothing until the first read of Actual or a call to
    ''' Guardar.
    ''' </summary>
    Private Shared _actual As Preferencias
    ''' <summary>Las preferencias en uso (se leen del disco al acceder por primera vez).</summary>
    Public Shared ReadOnly Property Actual As Preferencias
        Get
            ' The file is read only once; later hand edits on disk are not seen by this process
            ' until Guardar replaces the instance.
            If _actual Is Nothing Then _actual = Leer(Archivo)
            Return _actual
        End Get
    End Property

    ''' <summary>Lee los ajustes de un archivo; los que no estén o sean ilegibles toman su valor por defecto.</summary>
    Public Shared Function Leer(ruta As String) As Preferencias
        Dim resultado As New Preferencias
        ' A missing file is not an error: every property keeps its initializer.
        If Not IO.File.Exists(ruta) Then Return resultado
        For Each linea In IO.File.ReadAllLines(ruta)
            Dim separador = linea.IndexOf("="c)
            ' IndexOf returns -1 for a line without "=" and 0 for one starting with it, so blank
            ' lines and keys with no name are skipped. Example: "Cuadros=60" gives separador 7,
            ' key "Cuadros", value "60".
            If separador < 1 Then Continue For
            ' The key must match a public instance property name exactly: lookup is case-sensitive
            ' and nothing is trimmed, so "cuadros=60" or "Cuadros =60" is ignored without a log
            ' entry, as are unknown keys and the shared Actual.
            Dim propiedad = GetType(Preferencias).GetProperty(linea.Substring(0, separador), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If propiedad IsNot Nothing Then
                Try
                    ' The value is everything after the first "=", so "Servidor=a=b" yields "a=b".
                    ' ChangeType parses with the current culture, and Boolean accepts True or
                    ' False in any letter case. When a key appears twice, the later line wins.
                    propiedad.SetValue(resultado, Convert.ChangeType(linea.Substring(separador + 1), propiedad.PropertyType))
                Catch ex As Exception
                    ' A value that cannot convert, such as "Cuadros=treinta", leaves the default
                    ' in place, and the whole line goes to Registro.Escribir instead of stopping
                    ' the read.
                    Registro.Escribir("Preferencia no válida: " & linea)
                End Try
            End If
        Next
        Return resultado
    End Function

    Public Sub Escribir(ruta As String)
        ' Every public instance property is written as Name=value, so a newly added property is
        ' saved and read back with no extra code, as long as Convert.ChangeType can turn its text
        ' back into its type.
        IO.File.WriteAllLines(ruta,
                              GetType(Preferencias).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).
                              Select(Function(x) x.Name & "=" & Convert.ToString(x.GetValue(Me))).ToArray(),
                              System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>Guarda estas preferencias y se convierten en las actuales.</summary>
    Public Sub Guardar()
        ' Writing comes first so that if it throws, Actual keeps the previous instance instead of
        ' one that was never saved.
        Escribir(Archivo)
        ' From here on this object is shared: changes to its properties are seen through Actual at
        ' once, but reach the file only on the next Guardar.
        _actual = Me
    End Sub

End Class

''' <summary>
''' Every property setter calls Invalidate so the button repaints at once; OnPaint picks one look in
''' the order Segmento, Principal, Borde, Activo, then plain hover, so when several flags are set
''' the earlier one wins.
''' </summary>
Public Class BotonBarra : Inherits Button

    ' Botón de la barra lateral o de una tira inferior: ícono a la izquierda y, a la derecha,
    ' el texto y, opcionalmente, una cuenta encerrada en una pill. Dibujado con GDI+.

    Private _simbolo As Simbolo = Simbolo.Informacion
    Private _soloIcono As Boolean
    Private _encima, _activo As Boolean
    Private _cuenta As String = ""
    Private _borde, _principal, _compacto, _segmento, _sinIcono, _centrado, _punto As Boolean

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint hands all drawing to OnPaint and skips the standard
        ' button look, and OptimizedDoubleBuffer avoids flicker on the frequent Invalidate calls.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Cursor = Cursors.Hand
    End Sub

    Public Property Simbolo As Simbolo
        Get
            Return _simbolo
        End Get
        Set(value As Simbolo)
            _simbolo = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property SoloIcono As Boolean
        Get
            Return _soloIcono
        End Get
        Set(value As Boolean)
            _soloIcono = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property Activo As Boolean
        Get
            Return _activo
        End Get
        Set(value As Boolean)
            _activo = value
            Cursor = If(value, Cursors.Default, Cursors.Hand)
            Invalidate()
        End Set
    End Property

    <DefaultValue("")>
    Public Property Cuenta As String
        Get
            Return _cuenta
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the comparisons with "" in OnPaint and
            ' AnchoSegmento never meet a null.
            _cuenta = If(value, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>Acción secundaria: borde fino sobre fondo blanco.</summary>
    <DefaultValue(False)>
    Public Property Borde As Boolean
        Get
            Return _borde
        End Get
        Set(value As Boolean)
            _borde = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Acción de color Principal: fondo azul sólido y texto blanco.</summary>
    <DefaultValue(False)>
    Public Property Principal As Boolean
        Get
            Return _principal
        End Get
        Set(value As Boolean)
            _principal = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Variante compacta: omite la barrita azul del estado activo y deja el texto un
    ''' poco más chico, para una botonera corrida.</summary>
    <DefaultValue(False)>
    Public Property Compacto As Boolean
        Get
            Return _compacto
        End Get
        Set(value As Boolean)
            _compacto = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Modo segmento: ícono reducido y texto en negrita en un renglón, con la cuenta
    ''' detrás del texto.</summary>
    <DefaultValue(False)>
    Public Property Segmento As Boolean
        Get
            Return _segmento
        End Get
        Set(value As Boolean)
            _segmento = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Omite el ícono y deja el texto en su lugar.</summary>
    <DefaultValue(False)>
    Public Property SinIcono As Boolean
        Get
            Return _sinIcono
        End Get
        Set(value As Boolean)
            _sinIcono = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Centra el texto en el ancho del botón cuando no hay cuenta.</summary>
    <DefaultValue(False)>
    Public Property Centrado As Boolean
        Get
            Return _centrado
        End Get
        Set(value As Boolean)
            _centrado = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Pinta un punto verde chico a la derecha del botón, centrado en su altura.</summary>
    <DefaultValue(False)>
    Public Property Punto As Boolean
        Get
            Return _punto
        End Get
        Set(value As Boolean)
            _punto = value
            Invalidate()
        End Set
    End Property

    ''' <summary>El ancho en píxeles de pantalla que necesita el botón en modo segmento: el
    ''' texto, los márgenes, el ícono (solo si <see cref="SinIcono"/> es False) y la cuenta.</summary>
    Public Function AnchoSegmento() As Integer
        Using g As Graphics = CreateGraphics()
            ' Measurement happens in the logical units set up by Dibujo.Preparar; its factor u
            ' converts the total back to screen pixels at the end.
            Dim u = Dibujo.Preparar(g)
            ' The constants mirror OnPaint in segment mode: 26 for the margins, 21 for the icon
            ' and its gap, 7 before the count. Example: text 50 and count 10 with an icon give
            ' 26+50+21+7+10 = 114; at u = 1.25 that is 142.5, rounded up to 143 pixels.
            Dim anchoTotal = 26 + Dibujo.Medir(g, Text, Dibujo.Fuente(13, 600, "Segoe UI"))
            If Not _sinIcono Then anchoTotal += 21
            If _cuenta <> "" Then anchoTotal += 7 + Dibujo.Medir(g, _cuenta, Dibujo.Fuente(12, 600, "Segoe UI"))
            Return CInt(Math.Ceiling(anchoTotal * u))
        End Using
    End Function

    ''' <summary>Acepta el foco del teclado y aparece en el orden de tabulación. Se apaga en un
    ''' botón que no debe ser enfocable.</summary>
    <DefaultValue(True)>
    Public Property Enfocable As Boolean
        Get
            Return GetStyle(ControlStyles.Selectable)
        End Get
        Set(value As Boolean)
            ' Both the Selectable style and TabStop follow the value, so a non-focusable button
            ' takes no focus on click and is not reached with Tab.
            SetStyle(ControlStyles.Selectable, value)
            TabStop = value
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _encima = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _encima = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing with the parent's color makes the area outside the rounded corners blend into
        ' the panel behind the button.
        g.Clear(If(Parent Is Nothing, BackColor, Parent.BackColor))
        Dim u = Dibujo.Preparar(g)
        ' w and h are the size in the logical units set by Dibujo.Preparar; every coordinate below
        ' uses them, so the layout scales with u.
        Dim w = Width / u, h = Height / u
        Dim marco = New RectangleF(0.5F, 0.5F, w - 1.5F, h - 1.5F)
        ' El foco del teclado resalta igual que pasar el puntero encima
        Dim encima = _encima OrElse (Focused AndAlso ShowFocusCues)
        Dim tinta = Dibujo.Tinta2, tintaIcono = Color.FromArgb(125, 138, 146)
        Dim letra = FontStyle.Regular

        If _segmento Then
            ' Fondo blanco si está activo y un tenue al pasar el puntero encima
            If _activo Then
                Dibujo.Caja(g, marco, Color.White, Color.White, 7)
                tinta = Dibujo.TintaFuerte : tintaIcono = Dibujo.TintaFuerte
            ElseIf encima Then
                Dibujo.Caja(g, marco, Color.FromArgb(247, 250, 251), Color.FromArgb(247, 250, 251), 7)
                tinta = Dibujo.TintaFuerte : tintaIcono = Dibujo.Tinta2
            End If
            letra = FontStyle.Bold
        ElseIf _principal Then
            ' Botón destacado: lleno en azul, con el texto en blanco
            Dim fondo = If(Not Enabled, Color.FromArgb(238, 241, 243),
                           If(encima, Dibujo.AzulOscuro, Dibujo.Azul))
            ' A disabled Principal button keeps its rounded box, but in pale gray with a slightly
            ' darker gray border.
            Dibujo.Caja(g, marco, fondo, If(Enabled, fondo, Color.FromArgb(225, 230, 233)), 8)
            tinta = Color.White : tintaIcono = Color.White
            letra = FontStyle.Bold
        ElseIf _borde Then
            ' Acción secundaria: borde fino gris
            Dibujo.Caja(g, marco, If(encima, Color.FromArgb(246, 248, 249), Color.White), Dibujo.BordeBoton, 8)
            tinta = Dibujo.TintaFuerte
            tintaIcono = If(_soloIcono, Dibujo.Tinta2, Dibujo.TintaFuerte)
            letra = FontStyle.Bold
        ElseIf _activo Then
            ' Estado activo: fondo azulado con una barrita azul a la izquierda
            Using ruta = Dibujo.Redondeado(marco, 8)
                Using fondo As New SolidBrush(Dibujo.AzulClaro)
                    Using barrita As New SolidBrush(Dibujo.Azul)
                        g.FillPath(fondo, ruta)
                        ' Barrita izquierda sólo si no es compacto
                        If Not _compacto Then
                            ' Clipping to the rounded path makes the 3-unit bar follow the rounded
                            ' left corners; Save and Restore drop the clip so later drawing is not
                            ' cut off.
                            Dim estado = g.Save()
                            g.SetClip(ruta)
                            g.FillRectangle(barrita, 0, 0, 3, h)
                            g.Restore(estado)
                        End If
                    End Using
                End Using
            End Using
            ' El texto del botón activo va en negrita
            tinta = Dibujo.AzulTinta : tintaIcono = Dibujo.Azul
            letra = FontStyle.Bold
        ElseIf encima Then
            Dibujo.Caja(g, marco, Color.FromArgb(241, 245, 247), Color.FromArgb(241, 245, 247), 8)
        End If

        ' Punto verde de estado, a la derecha y centrado en altura
        If _punto Then
            Using v As New SolidBrush(Dibujo.VerdeTinta)
                g.FillEllipse(v, w - 22, h / 2 - 4, 8, 8)
            End Using
        End If

        Dim conTexto = Not _soloIcono AndAlso Text <> ""
        Dim sobreBoton = _borde OrElse _principal
        ' With text the icon starts 14 units in on Borde or Principal buttons, 10 on compact ones
        ' and 12 otherwise; without text it is centered, so a 40-unit icon-only button gets xi =
        ' 40/2 - 9 = 11.
        Dim xi = If(conTexto, If(sobreBoton, 14, If(_compacto, 10, 12)), w / 2 - 9)
        ' Disabled gray is applied after the background is chosen, so the box still follows the
        ' style while text and icon both turn gray.
        If Not Enabled Then tinta = Color.FromArgb(165, 175, 181) : tintaIcono = tinta

        If _segmento Then
            Dim y = h / 2
            Dim x = 13.0F
            If Not _sinIcono Then
                Dim estado = g.Save()
                g.TranslateTransform(x, y - 7)
                ' Segment icons are drawn at 7/12 scale, smaller than the 0.75 used elsewhere, and
                ' the text then starts 21 units further right.
                g.ScaleTransform(7.0F / 12, 7.0F / 12)
                Dibujo.Pintar(g, _simbolo, 0, 0, tintaIcono)
                g.Restore(estado)
                x += 21
            End If
            Dim letraS = Dibujo.Fuente(13, 600, "Segoe UI")
            Dibujo.Poner(g, Text, letraS, tinta, x, y, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            If _cuenta <> "" Then
                Dibujo.Poner(g, _cuenta, Dibujo.Fuente(12, 600, "Segoe UI"), Dibujo.Tinta3,
                             x + Dibujo.Medir(g, Text, letraS) + 7, y, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                Return
            End If
        Else
            ' Ícono a la izquierda, a escala 0.75 y centrado verticalmente
            If Not _sinIcono Then
                Dim estado = g.Save()
                g.TranslateTransform(xi, h / 2 - 9)
                g.ScaleTransform(0.75F, 0.75F)
                Dibujo.Pintar(g, _simbolo, 0, 0, tintaIcono)
                g.Restore(estado)
            End If

            If conTexto Then
                ' Cuenta sobre el costado derecho, encerrada en una pill celeste
                Dim derecha = w - 8
                If _cuenta <> "" Then
                    ' The pill is a fixed 28 by 18 box ending 12 units from the right edge, and
                    ' the text is limited to 4 units before it. Example: w = 200 puts the pill at
                    ' x = 160 and the text's right limit at 156.
                    Dim caja = New RectangleF(w - 12 - 28, h / 2 - 9, 28, 18)
                    Dibujo.Caja(g, caja, Dibujo.AzulClaro, Dibujo.AzulClaro, 9)
                    Dibujo.Escribir(g, _cuenta, 11.5F, FontStyle.Bold, Dibujo.AzulTinta, caja, StringAlignment.Center)
                    derecha = caja.X - 4
                End If
                ' El texto empieza a la derecha del ícono
                Dim xt = If(_sinIcono, xi, xi + 18 + If(sobreBoton OrElse _compacto, 10, 12))
                ' El texto es más chico si el botón es compacto, con borde o Principal
                Dim tamaño = If(sobreBoton OrElse _compacto, 13.5F, 14)
                ' Con _centrado y sin cuenta, el texto se centra en el ancho del botón
                If _centrado AndAlso _cuenta = "" Then
                    Dim letraC = Dibujo.Fuente(tamaño, If(letra = FontStyle.Bold, 700, 400), "Segoe UI")
                    ' A text wider than the button is clamped to start at 0 instead of at a
                    ' negative offset.
                    xt = Math.Max(0F, (w - Dibujo.Medir(g, Text, letraC)) / 2)
                End If
                ' The text box runs from xt to the right limit over the full height, so the text
                ' stops before the count pill or 8 units from the edge.
                Dibujo.Escribir(g, Text, tamaño, letra, tinta, New RectangleF(xt, 0, derecha - xt, h), StringAlignment.Near)
            End If
        End If
    End Sub

End Class

''' <summary>
''' Unlike BotonBarra, the background is cleared with the Fondo property instead of the parent's
''' color, so Fondo must match the panel for the corners to blend. Estilo chooses the look, and
''' ConIcono adds an icon before the text.
''' </summary>
Public Class BotonDialogo : Inherits Button

    Public Enum Estilos
        Normal
        Principal
        Peligro
        ' El ícono solo, sin caja ni texto
        Icono
    End Enum

    Private _estilo As Estilos = Estilos.Normal
    Private _simbolo As Simbolo = Simbolo.Traer
    Private _conIcono As Boolean
    Private _chico As Boolean
    Private _fondo As Color = Color.White
    Private _encima As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Cursor = Cursors.Hand
    End Sub

    <DefaultValue(GetType(Estilos), "Normal")>
    Public Property Estilo As Estilos
        Get
            Return _estilo
        End Get
        Set(value As Estilos)
            _estilo = value
            Invalidate()
        End Set
    End Property

    Public Property Simbolo As Simbolo
        Get
            Return _simbolo
        End Get
        Set(value As Simbolo)
            _simbolo = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(False)>
    Public Property ConIcono As Boolean
        Get
            Return _conIcono
        End Get
        Set(value As Boolean)
            _conIcono = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Botón chico: el texto un poco más chico y menos relleno a los lados.</summary>
    <DefaultValue(False)>
    Public Property Chico As Boolean
        Get
            Return _chico
        End Get
        Set(value As Boolean)
            _chico = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Color del hueco que queda detrás del botón (el del fondo del panel).</summary>
    Public Property Fondo As Color
        Get
            Return _fondo
        End Get
        Set(value As Color)
            _fondo = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property Letra As Font
        Get
            ' Semibold Segoe UI at 13 units when Chico and 13.5 otherwise; AnchoIdeal and OnPaint
            ' both measure with it.
            Return Dibujo.Fuente(If(_chico, 13, 13.5F), 600, "Segoe UI")
        End Get
    End Property

    ''' <summary>Ancho en píxeles de pantalla que necesita el botón para su texto, su relleno
    ''' y su ícono.</summary>
    Public Function AnchoIdeal() As Integer
        Using g As Graphics = CreateGraphics()
            ' Unlike BotonBarra.AnchoSegmento, the scale comes straight from the screen DPI: 96
            ' DPI gives u = 1, 144 DPI gives 1.5.
            Dim u = g.DpiX / 96
            g.ScaleTransform(u, u)
            ' Padding is 16 per side, or 12 when Chico, plus 2, and the icon adds 26. Example:
            ' text 60 with an icon, not Chico: 34 + 60 + 26 = 120, and at u = 1.5 that is 180
            ' pixels.
            Dim ancho = ((If(_chico, 12, 16) * 2 + 2) + Dibujo.Medir(g, Text, Letra) + If(_conIcono, 26, 0)) * u
            Return CInt(Math.Ceiling(ancho))
        End Using
    End Function

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _encima = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _encima = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Cursor = If(Enabled, Cursors.Hand, Cursors.Default)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(_fondo)
        Dim u = Dibujo.Preparar(g)
        Dim w = Width / u, h = Height / u
        Dim marco = New RectangleF(0.5F, 0.5F, w - 1.0F, h - 1.0F)
        ' El foco del teclado resalta igual que pasar el puntero encima
        Dim encima = Enabled AndAlso (_encima OrElse (Focused AndAlso ShowFocusCues))

        ' The Icono style returns before the box and text are drawn, so Text is ignored in this
        ' mode.
        If _estilo = Estilos.Icono Then
            ' El ícono solo: sin caja ni texto, con un sombreado sutil al apuntarlo
            If encima Then Dibujo.Caja(g, marco, Color.FromArgb(238, 242, 244), Color.FromArgb(238, 242, 244), 6)
            Dim estado = g.Save()
            g.TranslateTransform(w / 2 - 9, h / 2 - 9)
            g.ScaleTransform(0.75F, 0.75F)
            Dibujo.Pintar(g, _simbolo, 0, 0, If(encima, Dibujo.TintaFuerte, Dibujo.Tinta3))
            g.Restore(estado)
            Return
        End If

        Dim relleno As Color, borde As Color, tinta As Color
        ' Disabled gray is checked first, so it overrides every style.
        If Not Enabled Then
            relleno = Color.FromArgb(238, 241, 243) : borde = Color.FromArgb(225, 230, 233) : tinta = Color.FromArgb(154, 165, 171)
        ElseIf _estilo = Estilos.Principal Then
            relleno = If(encima, Dibujo.AzulTinta, Dibujo.Azul) : borde = relleno : tinta = Color.White
        ElseIf _estilo = Estilos.Peligro Then
            relleno = If(encima, Color.FromArgb(150, 30, 24), Dibujo.Rojo) : borde = relleno : tinta = Color.White
        Else
            relleno = If(encima, Color.FromArgb(246, 248, 249), Color.White)
            ' Only the Normal style marks keyboard focus with a blue border; the filled styles
            ' show it through the darker hover fill.
            borde = If(Focused AndAlso ShowFocusCues, Dibujo.Azul, Dibujo.BordeBoton)
            tinta = Dibujo.TintaFuerte
        End If
        Dibujo.Caja(g, marco, relleno, borde, 8)

        ' Texto y ícono centrados juntos al ancho actual del botón
        Dim fuente = Letra
        ' Text and icon are centered as one block. Example: w = 120 and text 60 with an icon give
        ' ancho 86 and x = 17, so the icon is drawn at 17 and the text at 43.
        Dim ancho = Dibujo.Medir(g, Text, fuente) + If(_conIcono, 26, 0)
        Dim x = (w - ancho) / 2
        If _conIcono Then
            Dim estado = g.Save()
            g.TranslateTransform(x, h / 2 - 9)
            g.ScaleTransform(0.75F, 0.75F)
            Dibujo.Pintar(g, _simbolo, 0, 0, tinta)
            g.Restore(estado)
            x += 26
        End If
        Dibujo.Poner(g, Text, fuente, tinta, x, h / 2, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

End Class
