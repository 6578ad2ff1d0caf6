Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Centro de ayuda. Guía la conexión por primera vez y responde las fallas más
''' comunes.
''' </summary>
Public Class FrmAyuda
    Inherits DialogoClaro

    ''' <summary>Un renglón de la lista, con sus botones si los necesita.</summary>
    Private NotInheritable Class Fila
        ''' <summary>
        ''' Icon, title and body text are fixed at construction; only the two layout fields below
        ''' change afterwards.
        ''' </summary>
        Public ReadOnly Icono As Simbolo
        Public ReadOnly Titulo As String
        Public ReadOnly Texto As String
        ''' <summary>
        ''' Holds the row's own buttons in left-to-right order. Agregar passes its ParamArray, so a
        ''' row without buttons gets an empty array rather than Nothing, which AltoFila, Ubicar and
        ''' VerSeccion rely on when they read Length or loop.
        ''' </summary>
        Public ReadOnly Botones() As BotonDialogo

        ' Los fija el diálogo al repartir el espacio, no el llamador.
        Public Arriba As Single
        ''' <summary>
        ''' Arriba is the row's top edge and AltoTexto the measured height of its body text.
        ''' Distribuir fills both, and Ubicar, PintarLista and AltoFila read them, so they are zero
        ''' until the first layout pass.
        ''' </summary>
        Public AltoTexto As Single

        Public Sub New(icono As Simbolo, titulo As String, texto As String, botones() As BotonDialogo)
            Me.Icono = icono
            Me.Titulo = titulo
            Me.Texto = texto
            Me.Botones = botones
        End Sub
    End Class

    ''' <summary>Una pieza de la maqueta del teléfono. Son pocos tipos, uno por cada cosa que se ve.</summary>
    Private Enum Pieza
        ''' <summary>
        ''' Each kind has a branch in both AltoPieza and PintarPieza. A new kind needs both, or it
        ''' gets the default one-line height and is not drawn at all.
        ''' </summary>
        Titulo          ' texto más grande
        Texto           ' texto común
        Aviso           ' texto en azul
        Casilla         ' cuadrito marcado, frente a una leyenda
        ''' <summary>
        ''' Botones and Etiquetas carry several labels in one string, split on the pipe character.
        ''' </summary>
        Botones         ' botones en cadena, separados con tubos
        Resaltado       ' caja azul, lo que hay que fijarse
        Interruptor     ' la palanquita de la depuración
        Etiquetas       ' etiquetas redondas en fila
    End Enum

    ''' <summary>
    ''' The member order is used as an index. It must match Secciones, TitulosLista and
    ''' SubtitulosLista, and tab i is treated as the member whose value is i.
    ''' </summary>
    Private Enum Seccion
        Conectar
        Problemas
        Uso
        Contacto
    End Enum

    ' El texto del encabezado y del pie.
    Private Const Subtitulo As String = "Paso a paso para conectar un equipo por primera vez."
    ''' <summary>
    ''' PintarPie draws the note and then the link right after it, measuring the note to find where
    ''' the link starts; clicking the link opens the Problemas section.
    ''' </summary>
    Private Const NotaPie As String = "Si sigue sin aparecer, vea "
    Private Const EnlacePie As String = "Problemas › Reiniciar conexión"

    ' Las secciones de la columna izquierda, en el orden en que aparecen.
    Private Shared ReadOnly Secciones() As Tuple(Of Simbolo, String) = {
        Tuple.Create(Simbolo.Telefono, "Conectar equipo"),
        Tuple.Create(Simbolo.Alerta, "Problemas"),
        Tuple.Create(Simbolo.Lista, "Cómo usar"),
        Tuple.Create(Simbolo.Llamada, "Contacto")}

    ''' <summary>
    ''' Both arrays are indexed by CInt(_seccion). Their first entry is empty because the Conectar
    ''' section draws the step guide instead of a list.
    ''' </summary>
    Private Shared ReadOnly TitulosLista As String() = {"", "Problemas comunes", "Cómo usar", "Contacto"}

    Private Shared ReadOnly SubtitulosLista As String() = {"", "Qué revisar cuando algo no funciona.",
        "Lo principal de Soporte Móvil.", "Empresa Ejemplo le atiende."}

    ''' <summary>
    ''' These colors are used only by the phone mock-up, the section column and the step circles.
    ''' </summary>
    Private Shared ReadOnly AzulAndroid As Color = Color.FromArgb(21, 101, 192)
    Private Shared ReadOnly FondoSecciones As Color = Color.FromArgb(251, 252, 253)
    Private Shared ReadOnly IconoApagado As Color = Color.FromArgb(125, 138, 146)
    Private Shared ReadOnly PasoPendiente As Color = Color.FromArgb(230, 236, 239)
    Private Shared ReadOnly IlusArriba As Color = Color.FromArgb(241, 248, 252)
    Private Shared ReadOnly IlusAbajo As Color = Color.FromArgb(230, 241, 247)

    ''' <summary>
    ''' Titulos, Textos and Pantallas are parallel arrays indexed by _paso, so all three must keep
    ''' the same length. Titulos.Length alone decides how many step circles are drawn and the range
    ''' that VerPaso clamps to.
    ''' </summary>
    Private Shared ReadOnly Titulos() As String = {
        "Active el modo desarrollador", "Active la depuración USB",
        "Conecte el cable", "Autorice esta computadora", "Listo"}

    Private Shared ReadOnly Textos() As String = {
        "En el equipo: Ajustes › Acerca del teléfono. Toque 7 veces «Número de compilación» hasta ver el aviso." & vbLf & "En Samsung está dentro de Información de software.",
        "Vuelva a Ajustes, entre en Sistema › Opciones de desarrollador y encienda «Depuración por USB».",
        "Use un cable o una base que transmita datos, no solo carga.",
        "En el equipo marque «Permitir siempre desde esta computadora» y toque Permitir.",
        "El equipo aparece en la lista como Conectado. Pulse VER para manejarlo."}

    ' Las cinco pantallas que se ven en el teléfono, pieza por pieza.
    Private Shared ReadOnly Pantallas()() As Tuple(Of Pieza, String) = {
        ({Tuple.Create(Pieza.Titulo, "Acerca del teléfono"), Tuple.Create(Pieza.Texto, "Modelo"),
         Tuple.Create(Pieza.Texto, "Versión de Android"), Tuple.Create(Pieza.Resaltado, "Número de compilación"),
         Tuple.Create(Pieza.Aviso, "Toque 7 veces")}),
        ({Tuple.Create(Pieza.Titulo, "Opciones de desarrollador"), Tuple.Create(Pieza.Texto, "Depuración"),
         Tuple.Create(Pieza.Interruptor, "Depuración por USB"),
         Tuple.Create(Pieza.Texto, "Modo de depuración cuando el USB está conectado")}),
        ({Tuple.Create(Pieza.Titulo, "Cable de datos"),
         Tuple.Create(Pieza.Texto, "Use un cable o una base que transmita datos, no solo carga."),
         Tuple.Create(Pieza.Aviso, "USB conectado")}),
        ({Tuple.Create(Pieza.Titulo, "¿Permitir depuración por USB?"),
         Tuple.Create(Pieza.Texto, "Huella digital de la clave RSA de la computadora: 3A:9F:…"),
         Tuple.Create(Pieza.Casilla, "Permitir siempre desde esta computadora"),
         Tuple.Create(Pieza.Botones, "CANCELAR|PERMITIR")}),
        ({Tuple.Create(Pieza.Titulo, "Soporte Móvil"), Tuple.Create(Pieza.Texto, "Su equipo"),
         Tuple.Create(Pieza.Etiquetas, "Conectado|VER")})}

    ''' <summary>
    ''' Rows per section, built once in the constructor. Every section's rows are laid out from the
    ''' same top, so only the selected section's row buttons may be visible at a time.
    ''' </summary>
    Private ReadOnly _filas As New Dictionary(Of Seccion, List(Of Fila))
    ''' <summary>
    ''' _seccion picks what content is drawn. _paso is the zero-based current step, which VerPaso
    ''' keeps within the range of Titulos.
    ''' </summary>
    Private _seccion As Seccion = Seccion.Conectar
    Private _paso As Integer
    ''' <summary>
    ''' This is set while a device scan is running, so a timer tick that arrives before the previous
    ''' scan ends returns at once instead of stacking another scan.
    ''' </summary>
    Private _consultando As Boolean
    ''' <summary>
    ''' The status text drawn after the fixed label in the status box; every check replaces it.
    ''' </summary>
    Private _situacion As String = "buscando equipos..."
    ''' <summary>
    ''' The last status text that was applied. The guide only jumps to a step when the new text
    ''' differs from this one.
    ''' </summary>
    Private _situacionAnterior As String = ""
    ''' <summary>
    ''' This is true only when the last check found a ready device; it switches the status box to
    ''' its green colors.
    ''' </summary>
    Private _listo As Boolean

    ' Ancho de los dos botones, ya medidos, para repartirlos bien a la derecha.
    Private _anchoAnterior As Single
    Private _anchoSiguiente As Single
    ''' <summary>
    ''' Screen area of the footer link, recorded by PintarPie on each paint and tested by AccionEn.
    ''' It stays empty until the first paint, so clicks there do nothing before then.
    ''' </summary>
    Private _zonaEnlace As RectangleF

    ''' <summary>Lista y posición inicial: el primer paso, listo para seguirlo sin pensar.</summary>
    Public Sub New()
        Me.InitializeComponent()
        Me.Icon = Recursos.Icono()
        Me.Text = "Ayuda - Soporte Móvil Empresa Ejemplo"

        ' The rows and their buttons must exist before VerSeccion runs, because it sets each row
        ' button's Visible flag. VerPaso(0) then disables Anterior on the first step.
        LlenarProblemas()
        LlenarUso()
        LlenarContacto()
        VerSeccion(Seccion.Conectar)
        VerPaso(0)
    End Sub

    ''' <summary>
    ''' Width given to the base dialog; it matches the designer's client width of 860.
    ''' </summary>
    Protected Overrides ReadOnly Property AnchoDialogo As Single
        Get
            Return Ancho
        End Get
    End Property

    ''' <summary>
    ''' The section column fill starts at y 77, just under this value.
    ''' </summary>
    Protected Overrides ReadOnly Property YRaya As Single
        Get
            Return 76.5F
        End Get
    End Property

    Protected Overrides ReadOnly Property AlfaVelo As Integer
        Get
            Return 219
        End Get
    End Property

    Private Const Ancho As Single = 860
    Private Const AltoTotal As Single = 772

    ''' <summary>
    ''' The left column is 190 wide. The content starts 22 further right at 212, and its 626 width
    ''' ends at 838, 22 short of the 860 edge.
    ''' </summary>
    Private Const AnchoSecciones As Single = 190
    Private Const XContenido As Single = 212
    Private Const AnchoContenido As Single = 626
    Private Const YContenido As Single = 95
    ''' <summary>
    ''' The illustration panel spans y 137 to 387, and the step text starts 14 below it, at 401.
    ''' </summary>
    Private Const YIlustracion As Single = 137
    Private Const AltoIlustracion As Single = 250

    ''' <summary>
    ''' A row's height is a fixed band of 33.575 above the text for the title, then the measured
    ''' text, then 42 more when the row has buttons (10 of gap plus the 32-high buttons from
    ''' Ubicar), then 12 of padding. Text measured at 37.7 with buttons gives 33.575 + 37.7 + 42 +
    ''' 12 = 125.275.
    ''' </summary>
    Private Shared Function AltoFila(f As Fila) As Single
        Return 33.575F + f.AltoTexto + If(f.Botones.Length > 0, 42.0F, 0) + 12
    End Function

    ''' <summary>
    ''' Measures everything whose size depends on text: the two navigation buttons and each row's
    ''' body text. Each section's rows stack from 154.225, one pixel below the list box top, with
    ''' one pixel between rows for the separator. Two rows of heights 80 and 100 get tops 154.225
    ''' and 235.225. The dialog height returned is always the fixed 772.
    ''' </summary>
    Protected Overrides Function Distribuir() As Single
        _anchoAnterior = AnchoDe(Me.btnAnterior)
        _anchoSiguiente = AnchoDe(Me.btnSiguiente)

        ' La altura de cada fila se mide con el medidor del diálogo,
        ' así el texto cabe exacto antes de dibujarse.
        For Each lista In _filas.Values
            Dim y = 154.225F
            For Each f In lista
                f.Arriba = y
                ' The text is measured at width 562 and line height 18.85, the same values
                ' PintarLista uses to draw it, so the reserved height matches what is painted.
                f.AltoTexto = Parrafo(Medidor, {Tuple.Create(f.Texto, Fuente(13, 400, "Segoe UI"))},
                    0, 0, AnchoTextoFila, LineaFila, Color.Black, False)
                y += AltoFila(f) + 1
            Next
        Next

        Return AltoTotal
    End Function

    ''' <summary>
    ''' These must stay equal to the literals used when measuring in Distribuir. 259 + 562 ends at
    ''' 821, inside the list box's right edge.
    ''' </summary>
    Private Const AnchoTextoFila As Single = 562
    Private Const XTextoFila As Single = 259
    ''' <summary>
    ''' Top of the list box; rows start one pixel below it.
    ''' </summary>
    Private Const YLista As Single = 153.225F
    Private Const LineaFila As Single = 18.85F
    Private Const LineaChica As Single = 15.225F
    Private Const LineaTituloChico As Single = 16.675F

    ''' <summary>
    ''' Places controls using the widths and row positions that Distribuir stored, so it relies on
    ''' Distribuir having run first.
    ''' </summary>
    Protected Overrides Sub Ubicar()
        Colocar(Me.btnX, 816, 23, 30, 30)

        ' The navigation buttons sit 13 below the top of the footer band. Siguiente is
        ' right-aligned at 840 and Anterior sits 10 to its left. With widths 91 and 85, Siguiente
        ' starts at 749 and Anterior at 654.
        Dim y = AltoActual - AltoPie + 13
        Colocar(Me.btnSiguiente, 840 - _anchoSiguiente, y, _anchoSiguiente, 38)
        Colocar(Me.btnAnterior, 840 - _anchoSiguiente - 10 - _anchoAnterior, y, _anchoAnterior, 38)

        ' Buttons of every section are placed, hidden ones included, so switching sections only
        ' has to change their visibility.
        For Each lista In _filas.Values
            For Each f In lista
                Dim x = XTextoFila
                ' This uses the same 33.575 offset and measured height as AltoFila, plus 10, so
                ' the 32-high buttons fill the 42 that AltoFila reserves.
                Dim abajoTexto = f.Arriba + 33.575F + f.AltoTexto + 10
                ' Los botones, acomodados de izquierda a derecha bajo el texto de la fila.
                For Each boton In f.Botones
                    Dim anchoBoton = AnchoDe(boton)
                    Colocar(boton, x, abajoTexto, anchoBoton, 32)
                    ' Each button keeps its measured width, with 8 between neighbours.
                    x += anchoBoton + 8
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Paint order matters: the footer is drawn last, and drawing it also records the link area
    ''' used for clicks.
    ''' </summary>
    Protected Overrides Sub Pintar(g As Graphics)
        PintarEncabezado(g)
        PintarSecciones(g)
        If _seccion = Seccion.Conectar Then PintarPasos(g) Else PintarLista(g)
        PintarPie(g)
    End Sub

    Private Shared Sub PintarEncabezado(g As Graphics)
        Circulo(g, AzulClaro, 42, 38, 22)
        PintarIcono(g, Simbolo.Pregunta, 32, 28, 20, Azul)
        Poner(g, "Ayuda", Fuente(17, 600, "Segoe UI"), TintaFuerte, 76, 28.94F, 700, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Poner(g, Subtitulo, Fuente(12.5F, 400, "Segoe UI"), Tinta2, 76, 50.32F, 700, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>La columna izquierda con las secciones.</summary>
    Private Sub PintarSecciones(g As Graphics)
        ' The column ends at the top of the footer band.
        Dim alto = AltoActual - AltoPie

        Using Brush As New SolidBrush(FondoSecciones)
            g.FillRectangle(Brush, 0, 77, AnchoSecciones - 1, alto - 77)
        End Using
        Using Pluma As New Pen(LineaFicha)
            g.DrawLine(Pluma, AnchoSecciones - 0.5F, 77, AnchoSecciones - 0.5F, alto)
        End Using

        For i = 0 To Secciones.Length - 1
            Dim zona = ZonaSeccion(i)
            ' This compares the loop index with the enum value, so it holds only while Seccion
            ' keeps the order of Secciones.
            Dim actual = i = _seccion
            If actual Then
                ' The selected tab gets a rounded light fill and a 3-wide accent strip on its left
                ' edge. Clipping to the rounded path makes the strip follow the rounded corners.
                ' The saved state is restored so the clip does not affect later drawing.
                Using Caja = Dibujo.Redondeado(zona, 7)
                    Using FondoF As New SolidBrush(AzulClaro), Raya As New SolidBrush(Azul)
                        g.FillPath(FondoF, Caja)
                        Dim estado = g.Save
                        g.SetClip(Caja, CombineMode.Intersect)
                        g.FillRectangle(Raya, zona.X, zona.Y, 3, zona.Height)
                        g.Restore(estado)
                    End Using
                End Using
            End If

            PintarIcono(g, Secciones(i).Item1, 22, zona.Y + 10, 18, If(actual, Azul, IconoApagado))
            Poner(g, Secciones(i).Item2, Fuente(13.5F, If(actual, 600, 400), "Segoe UI"),
                  If(actual, AzulTinta, Tinta2), 50, zona.Y + 19, 126, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Next
    End Sub

    ''' <summary>
    ''' Tab i is 170 by 38 at y 89 + 40i, leaving 2 between tabs; tab 3 spans 209 to 247. Painting
    ''' and click testing both use this, so they always agree.
    ''' </summary>
    Private Shared Function ZonaSeccion(i As Integer) As RectangleF
        Return New RectangleF(10, 89 + i * 40, AnchoSecciones - 20, 38)
    End Function

    ''' <summary>
    ''' Draws the step circles, the illustration, the step text and the status box, each one placed
    ''' below the previous one.
    ''' </summary>
    Private Sub PintarPasos(g As Graphics)
        Dim cantidad = Titulos.Length
        Const YCirculo As Single = 109

        ' Each circle is centered at XPaso(i) + 14 on y 109. Its connector leaves 8 of space after
        ' the circle and 8 before the next one, and turns green once the step it leaves is done.
        For i = 0 To cantidad - 1
            Dim x = XPaso(i)
            If i < cantidad - 1 Then
                Using Pluma As New Pen(If(i < _paso, VerdeTinta, LineaFicha), 2)
                    g.DrawLine(Pluma, x + 36, YCirculo, XPaso(i + 1) - 8, YCirculo)
                End Using
            End If

            ' Steps before _paso show a green circle with a white check mark. The current step
            ' shows a blue circle with a light halo of radius 18, and later steps show a grey
            ' circle. The number shown is i + 1.
            If i < _paso Then
                Circulo(g, VerdeTinta, x + 14, YCirculo, 14)
                Using Tilde As New Pen(Color.White, 1.8F)
                    Tilde.StartCap = LineCap.Round
                    Tilde.EndCap = LineCap.Round
                    Tilde.LineJoin = LineJoin.Round
                    g.DrawLines(Tilde, {New PointF(x + 9.5F, YCirculo + 0.5F), New PointF(x + 12.5F, YCirculo + 3.5F),
                                        New PointF(x + 18.5F, YCirculo - 3.5F)})
                End Using
            ElseIf i = _paso Then
                Circulo(g, AzulClaro, x + 14, YCirculo, 18)
                Circulo(g, Azul, x + 14, YCirculo, 14)
                Poner(g, (i + 1).ToString(), Fuente(12.5F, 700, "Segoe UI"), Color.White, x, YCirculo, 28, StringAlignment.Center, StringTrimming.EllipsisCharacter)
            Else
                Circulo(g, PasoPendiente, x + 14, YCirculo, 14)
                Poner(g, (i + 1).ToString(), Fuente(12.5F, 700, "Segoe UI"), Tinta3, x, YCirculo, 28, StringAlignment.Center, StringTrimming.EllipsisCharacter)
            End If
        Next

        Dim marco = New RectangleF(XContenido, YIlustracion, AnchoContenido, AltoIlustracion)
        Using RecorteF = Dibujo.Redondeado(marco, 12)
            ' The gradient rectangle extends one pixel beyond the panel at top and bottom, so
            ' every panel pixel falls strictly inside the brush's range.
            Using Degradado As New LinearGradientBrush(
                    New RectangleF(marco.X, marco.Y - 1, marco.Width, marco.Height + 2),
                    IlusArriba, IlusAbajo, LinearGradientMode.Vertical)
                g.FillPath(Degradado, RecorteF)
            End Using
        End Using
        PintarTelefono(g)
        PintarSimboloGrande(g)

        Dim yTexto = YIlustracion + AltoIlustracion + 14
        Poner(g, "Paso " & (_paso + 1) & " de " & cantidad, Fuente(12.5F, 400, "Segoe UI"), Tinta3, XContenido, yTexto + 9.0625F, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Poner(g, Titulos(_paso), Fuente(17, 600, "Segoe UI"), TintaFuerte, XContenido, yTexto + 30.45F, AnchoContenido, StringAlignment.Near, StringTrimming.EllipsisCharacter)

        ' Parrafo returns the height it used, so the status box follows the body text however many
        ' lines it wraps to.
        Dim yAhora = yTexto + 42.775F + Parrafo(g, {Tuple.Create(Textos(_paso), Fuente(13.5F, 400, "Segoe UI"))},
            XContenido, yTexto + 42.775F, AnchoContenido, LineaAviso, Tinta2, True)
        PintarAhora(g, yAhora + 14)
    End Sub

    ''' <summary>La caja con el estado actual de los equipos, verde si todo está listo.</summary>
    Private Sub PintarAhora(g As Graphics, arriba As Single)
        Dim fondo, linea, tinta, punto As Color
        ' Green colors are used when a ready device was found, amber otherwise, including while
        ' the first check is still running.
        If _listo Then
            fondo = Color.FromArgb(240, 249, 242)
            linea = Color.FromArgb(191, 224, 199)
            tinta = Color.FromArgb(29, 90, 44)
            punto = Color.FromArgb(35, 160, 71)
        Else
            fondo = Color.FromArgb(255, 248, 234)
            linea = Colores.AmbarBorde
            tinta = Color.FromArgb(107, 67, 0)
            punto = Color.FromArgb(224, 154, 20)
        End If

        Dim partes = {Tuple.Create("Estado ahora: ", Fuente(13, 600, "Segoe UI")),
                      Tuple.Create(_situacion, Fuente(13, 400, "Segoe UI"))}
        Dim anchoTexto As Single = 578
        ' The False call measures the text, so the box can be sized to it: height plus 21, with 11
        ' above and 10 below. The True call then draws the same parts inside the box, at x 245 and
        ' 11 down.
        Dim altoTexto = Parrafo(g, partes, 0, 0, anchoTexto, LineaFila, tinta, False)
        Caja(g, New RectangleF(212.5F, arriba + 0.5F, 625, altoTexto + 21), fondo, linea, 10)
        ' 9.425 is half of the 18.85 line height, so the dot sits at the middle of the first text
        ' line.
        Circulo(g, punto, 231, arriba + 11 + 9.425F, 4)
        Parrafo(g, partes, 245, arriba + 11, anchoTexto, LineaFila, tinta, True)
    End Sub

    ''' <summary>Maqueta del teléfono. El contenido cambia por paso.</summary>
    Private Sub PintarTelefono(g As Graphics)
        ' The phone body is 200 by 230 at (377, 147), with the white screen inset by 8. Pieces go
        ' in a 164-wide column 18 in from the body edge, which leaves 10 of margin inside the
        ' screen.
        Const X As Single = 377
        Const Y As Single = 147

        Using Marco As GraphicsPath = Dibujo.Redondeado(New RectangleF(X, Y, 200, 230), 16),
              PantallaF As GraphicsPath = Dibujo.Redondeado(New RectangleF(X + 8, Y + 8, 184, 214), 10)
            Using Brush As New SolidBrush(TintaFuerte)
                g.FillPath(Brush, Marco)
            End Using
            Using Brush As New SolidBrush(Color.White)
                g.FillPath(Brush, PantallaF)
            End Using
        End Using

        ' The pieces are centered vertically in the 194 of usable screen height. The total is the
        ' sum of piece heights plus 8 between each pair, so three pieces of 100 in all make 116,
        ' and drawing starts at 147 + 18 + 39 = 204.
        Dim piezas = Pantallas(_paso)
        Dim alto As Single = (piezas.Length - 1) * 8
        For Each p In piezas
            alto += AltoPieza(g, p)
        Next

        Dim xp = X + 18
        Dim yPieza = Y + 18 + (194 - alto) / 2
        For Each p In piezas
            Dim a = AltoPieza(g, p)
            PintarPieza(g, p, xp, yPieza, a)
            yPieza += a + 8
        Next
    End Sub

    ''' <summary>
    ''' Must give the same heights that PintarPieza fills. Text kinds are measured with the same
    ''' font and width as when drawn (146 for Casilla, which leaves 18 for the box). Resaltado and
    ''' Etiquetas have fixed heights, and Botones and Interruptor take one small line.
    ''' </summary>
    Private Shared Function AltoPieza(g As Graphics, p As Tuple(Of Pieza, String)) As Single
        Select Case p.Item1
            Case Pieza.Titulo
                Return Parrafo(g, {Tuple.Create(p.Item2, Fuente(11.5F, 600, "Segoe UI"))}, 0, 0, 164, LineaTituloChico, Color.Black, False)
            Case Pieza.Texto
                Return Parrafo(g, {Tuple.Create(p.Item2, Fuente(10.5F, 400, "Segoe UI"))}, 0, 0, 164, LineaChica, Color.Black, False)
            Case Pieza.Aviso
                Return Parrafo(g, {Tuple.Create(p.Item2, Fuente(10.5F, 700, "Segoe UI"))}, 0, 0, 164, LineaChica, Color.Black, False)
            Case Pieza.Casilla
                Return Parrafo(g, {Tuple.Create(p.Item2, Fuente(10.5F, 400, "Segoe UI"))}, 0, 0, 146, LineaChica, Color.Black, False)
            Case Pieza.Resaltado
                Return 23.225F
            Case Pieza.Etiquetas
                Return 19.225F
            Case Else
                Return LineaChica
        End Select
    End Function

    ''' <summary>
    ''' alto comes from AltoPieza, so pieces centered on it line up with the space reserved for
    ''' them.
    ''' </summary>
    Private Shared Sub PintarPieza(g As Graphics, p As Tuple(Of Pieza, String), x As Single, y As Single, alto As Single)
        Dim chica = Fuente(10.5F, 400, "Segoe UI")
        Dim chicaFuerte = Fuente(10.5F, 700, "Segoe UI")

        Select Case p.Item1
            Case Pieza.Titulo
                Parrafo(g, {Tuple.Create(p.Item2, Fuente(11.5F, 600, "Segoe UI"))}, x, y, 164, LineaTituloChico, TintaFuerte, True)
            Case Pieza.Texto
                Parrafo(g, {Tuple.Create(p.Item2, chica)}, x, y, 164, LineaChica, TintaFuerte, True)
            Case Pieza.Aviso
                Parrafo(g, {Tuple.Create(p.Item2, chicaFuerte)}, x, y, 164, LineaChica, AzulAndroid, True)
            Case Pieza.Casilla
                ' Un cuadradito marcado, en el azul de Android, al frente del texto.
                Caja(g, New RectangleF(x, y + alto / 2 - 6, 12, 12), AzulAndroid, AzulAndroid, 2)
                Parrafo(g, {Tuple.Create(p.Item2, chica)}, x + 18, y, 146, LineaChica, TintaFuerte, True)
            Case Pieza.Botones
                ' Los botones del final, separados entre tubos y repartidos juntos a la derecha.
                Dim botones = p.Item2.Split("|"c)
                Dim yMedio = y + alto / 2
                Dim xx = x + 164
                ' Labels are placed right to left from the right edge. Each is measured first and
                ' then followed by 10 of space, so the last label is flush right and the one
                ' before it ends 10 earlier.
                For i = botones.Length - 1 To 0 Step -1
                    xx -= Medir(g, botones(i), chicaFuerte)
                    Poner(g, botones(i), chicaFuerte, AzulAndroid, xx, yMedio, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                    xx -= 10
                Next
            Case Pieza.Resaltado
                ' Caja azul de lo que hay que mirar con atención.
                Caja(g, New RectangleF(x, y, 164, alto), AzulClaro, Borde, 4)
                Poner(g, p.Item2, Fuente(10.5F, 600, "Segoe UI"), Azul, x + 6, y + alto / 2, 152, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Case Pieza.Interruptor
                ' Un interruptor a la derecha; a la izquierda el texto.
                Poner(g, p.Item2, chica, TintaFuerte, x, y + alto / 2, 132, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                ' The 24 by 14 track ends at x + 164, the column's right edge. The white knob at x
                ' + 157 sits in its right half.
                Caja(g, New RectangleF(x + 140, y + alto / 2 - 7, 24, 14), AzulAndroid, AzulAndroid, 7)
                Circulo(g, Color.White, x + 157, y + alto / 2, 5)
            Case Pieza.Etiquetas
                ' Etiquetas redondas en fila. La primera va en verde.
                Dim partes = p.Item2.Split("|"c)
                Dim xx = x
                For i = 0 To partes.Length - 1
                    Dim relleno = If(i = 0, VerdeFondo, AzulClaro)
                    Dim tinta = If(i = 0, VerdeTinta, AzulTinta)
                    ' Each pill is its text width plus 8 on each side, with a corner radius of
                    ' half its height to round its ends, and 6 between pills.
                    Dim anchoEtiqueta = Medir(g, partes(i), chicaFuerte) + 16
                    Caja(g, New RectangleF(xx, y, anchoEtiqueta, alto), relleno, relleno, alto / 2)
                    Poner(g, partes(i), chicaFuerte, tinta, xx + 8, y + alto / 2, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                    xx += anchoEtiqueta + 6
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Draws one of three symbols on a 24-unit grid, moved to (617, 234) and scaled by 2.333. The
    ''' grid then covers about 56 by 56, and the 1.4 pen is scaled with it. The saved state is
    ''' restored so later drawing is unaffected.
    ''' </summary>
    Private Sub PintarSimboloGrande(g As Graphics)
        ' El símbolo del paso, ampliado para que resalte en la ilustración.
        Const X As Single = 617
        Const Y As Single = 234
        Dim zoom = 2.3333333F

        Dim estado = g.Save
        g.TranslateTransform(X, Y)
        g.ScaleTransform(zoom, zoom)

        Using Pluma As New Pen(Azul, 1.4F)
            Pluma.StartCap = LineCap.Round
            Pluma.EndCap = LineCap.Round
            Pluma.LineJoin = LineJoin.Round
            ' Step index 2 shows the USB symbol, index 4 a check mark, and every other step the
            ' hand.
            Select Case _paso
                Case 2
                    ' El símbolo del USB.
                    g.DrawLine(Pluma, 12, 2, 12, 17)
                    g.DrawLines(Pluma, {New PointF(9.5F, 4.5F), New PointF(12, 2), New PointF(14.5F, 4.5F)})
                    g.DrawEllipse(Pluma, 9.8F, 17.3F, 4.4F, 4.4F)
                    g.DrawLines(Pluma, {New PointF(12, 14), New PointF(7, 11), New PointF(7, 8.5F)})
                    g.DrawLines(Pluma, {New PointF(12, 12), New PointF(17, 9), New PointF(17, 6.5F)})
                    g.DrawRectangle(Pluma, 15.6F, 4.2F, 2.8F, 2.4F)
                    g.DrawEllipse(Pluma, 5.8F, 6.2F, 2.4F, 2.4F)
                Case 4
                    ' Un tilde.
                    g.DrawLines(Pluma, {New PointF(20, 6), New PointF(9, 17), New PointF(4, 12)})
                Case Else
                    ' Un dedo a punto de tocar.
                    Using ManoF As GraphicsPath = Mano()
                        g.DrawPath(Pluma, ManoF)
                    End Using
            End Select
        End Using

        g.Restore(estado)
    End Sub

    ''' <summary>
    ''' Builds an outline on the same 24-unit grid: three fingers, each a line up, a half-circle arc
    ''' over the top and a line down, then one open figure for the raised finger, palm and thumb.
    ''' The caller disposes the returned path.
    ''' </summary>
    Private Shared Function Mano() As GraphicsPath
        Dim Contorno As New GraphicsPath()

        Contorno.StartFigure()
        Contorno.AddLine(9, 11, 9, 4.5F)
        Contorno.AddArc(9, 3, 3, 3, 180, 180)
        Contorno.AddLine(12, 4.5F, 12, 11)

        Contorno.StartFigure()
        Contorno.AddLine(12, 10, 12, 3.5F)
        Contorno.AddArc(12, 2, 3, 3, 180, 180)
        Contorno.AddLine(15, 3.5F, 15, 11)

        Contorno.StartFigure()
        Contorno.AddLine(15, 10.5F, 15, 5.5F)
        Contorno.AddArc(15, 4, 3, 3, 180, 180)
        Contorno.AddLine(18, 5.5F, 18, 14)

        Contorno.AddArc(2, 6, 16, 16, 0, 90)
        Contorno.AddLine(10, 22, 9.5F, 22)
        Contorno.AddArc(2.5F, 8, 14, 14, 90, 53.13F)
        Contorno.AddLine(3.9F, 19.2F, 2.6F, 15.4F)
        Contorno.AddArc(2.2492F, 12.7992F, 3.2016F, 3.2016F, 141.34F, 180)
        Contorno.AddLine(5.1F, 13.4F, 7, 15.5F)
        Contorno.AddLine(7, 15.5F, 7, 7.5F)
        Contorno.AddArc(7, 6, 3, 3, 180, 180)
        Return Contorno
    End Function

    ''' <summary>
    ''' Las secciones en lista: título, subtítulo y una fila por tema.
    ''' </summary>
    Private Sub PintarLista(g As Graphics)
        ' The enum value indexes TitulosLista and SubtitulosLista.
        Dim i = CInt(_seccion)

        Poner(g, TitulosLista(i), Fuente(17, 600, "Segoe UI"), TintaFuerte, XContenido, 107.325F, AnchoContenido, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Poner(g, SubtitulosLista(i), Fuente(13.5F, 400, "Segoe UI"), Tinta2, XContenido, 129.4375F, AnchoContenido, StringAlignment.Near, StringTrimming.EllipsisCharacter)

        Dim lista As List(Of Fila) = Nothing
        ' A section without rows shows only its titles.
        If Not _filas.TryGetValue(_seccion, lista) OrElse lista.Count = 0 Then Exit Sub

        ' The box runs down to the bottom of the last row, using the positions Distribuir stored.
        ' It is offset half a pixel so its one-pixel border lands on whole pixels.
        Dim ultima = lista(lista.Count - 1)
        Dim abajo = ultima.Arriba + AltoFila(ultima) + 1
        Caja(g, New RectangleF(212.5F, 153.725F, 625, abajo - YLista - 1), Color.White, LineaFicha, 12)

        For n = 0 To lista.Count - 1
            Dim f = lista(n)
            ' Each row's icon and title are centered 21.7875 below the row top.
            Dim ycentro = f.Arriba + 12 + 9.7875F
            PintarIcono(g, f.Icono, 229, ycentro - 9, 18, Azul)
            Poner(g, f.Titulo, Fuente(13.5F, 600, "Segoe UI"), TintaFuerte, XTextoFila, ycentro, AnchoTextoFila, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Parrafo(g, {Tuple.Create(f.Texto, Fuente(13, 400, "Segoe UI"))},
                XTextoFila, f.Arriba + 33.575F, AnchoTextoFila, LineaFila, Tinta2, True)

            ' A separator goes between rows but not after the last one, where the box border
            ' closes the list.
            If n < lista.Count - 1 Then
                Using Pluma As New Pen(LineaDato)
                    Dim y = f.Arriba + AltoFila(f) + 0.5F
                    g.DrawLine(Pluma, 213, y, 837, y)
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws the footer note and link and records the link's area for AccionEn. The area is 18
    ''' high, centered on the y the text is placed at.
    ''' </summary>
    Private Sub PintarPie(g As Graphics)
        Dim y = AltoActual - AltoPie + 32

        Dim chica = Fuente(12.5F, 400, "Segoe UI")

        Poner(g, NotaPie, chica, Tinta3, 20, y, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Dim x = 20.0F + Medir(g, NotaPie, chica)
        Poner(g, EnlacePie, chica, Tinta3, x, y, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        _zonaEnlace = New RectangleF(x, y - 9, Medir(g, EnlacePie, chica), 18)
    End Sub

    ''' <summary>
    ''' Takes the circle's center and radius, not its bounding box.
    ''' </summary>
    Private Shared Sub Circulo(g As Graphics, tinta As Color, x As Single, y As Single, radio As Single)
        Using Brush As New SolidBrush(tinta)
            g.FillEllipse(Brush, x - radio, y - radio, radio * 2, radio * 2)
        End Using
    End Sub

    '---------------- Clic en el diálogo ----------------

    Private Function AccionEn(p As PointF) As Action
        ' Hit test shared by hover and click; it returns the action for the point, or Nothing. The
        ' tabs are checked first, then the step circles (only in the Conectar section), then the
        ' footer link, and the first match wins.
        For i = 0 To Secciones.Length - 1
            If ZonaSeccion(i).Contains(p) Then
                ' Copied into a local so the returned lambda keeps this index.
                Dim cual = CType(i, Seccion)
                Return Sub() VerSeccion(cual)
            End If
        Next
        If _seccion = Seccion.Conectar Then
            For i = 0 To Titulos.Length - 1
                ' The clickable square matches the 28-wide circle, from y 95 to 123, centered on
                ' 109.
                Dim zona = New RectangleF(XPaso(i), YContenido, 28, 28)
                If zona.Contains(p) Then
                    Dim ir = i
                    Return Sub() VerPaso(ir)
                End If
            Next
        End If

        ' The link zone is tested in every section, since PintarPie always draws the link.
        If _zonaEnlace.Contains(p) Then Return Sub() VerSeccion(Seccion.Problemas)
        Return Nothing
    End Function

    ''' <summary>
    ''' Spreads the circles across the content width. With five steps the spare width is (626 − 5×28
    ''' − 4×16) / 4 = 105.5, so each circle starts 149.5 after the previous one: 212, 361.5, 511,
    ''' 660.5 and 810. The last circle ends at 838.
    ''' </summary>
    Private Shared Function XPaso(i As Integer) As Single
        Dim ancho = (AnchoContenido - Titulos.Length * 28 - (Titulos.Length - 1) * 16) / (Titulos.Length - 1)
        Return XContenido + i * (44 + ancho)
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Uses the same test as the click, so the hand cursor shows exactly where a click does
        ' something.
        Me.Cursor = If(AccionEn(EnDialogo(e.Location)) Is Nothing, Cursors.Default, Cursors.Hand)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim accion = AccionEn(EnDialogo(e.Location))
        If accion IsNot Nothing Then accion()
    End Sub

    ''' <summary>
    ''' The step buttons show only in the Conectar section. Each row button is shown only when its
    ''' section is current, because all sections' rows share the same positions and would otherwise
    ''' overlap.
    ''' </summary>
    Private Sub VerSeccion(cual As Seccion)
        _seccion = cual
        Me.btnAnterior.Visible = cual = Seccion.Conectar
        Me.btnSiguiente.Visible = cual = Seccion.Conectar
        For Each par In _filas
            For Each f In par.Value
                For Each boton In f.Botones
                    boton.Visible = (par.Key = cual)
                Next
            Next
        Next
        Me.Invalidate()
    End Sub

    Private Sub VerPaso(numero As Integer)
        ' Clamps to the step range, so VerPaso(-1) stays on step 0 and VerPaso(5) on step 4. The
        ' buttons are disabled at each end, so the click handlers never push the step past the
        ' range.
        _paso = Math.Max(0, Math.Min(numero, Titulos.Length - 1))
        Me.btnAnterior.Enabled = _paso > 0
        Me.btnSiguiente.Enabled = _paso < Titulos.Length - 1
        Me.Invalidate()
    End Sub

    Private Sub btnAnterior_Click(sender As Object, e As EventArgs) Handles btnAnterior.Click
        VerPaso(_paso - 1)
    End Sub

    Private Sub btnSiguiente_Click(sender As Object, e As EventArgs) Handles btnSiguiente.Click
        VerPaso(_paso + 1)
    End Sub

    ''' <summary>
    ''' Creates the section's list on first use and adds the row's buttons as child controls of the
    ''' dialog, where Ubicar places them and VerSeccion shows or hides them.
    ''' </summary>
    Private Sub Agregar(cual As Seccion, icono As Simbolo, titulo As String, texto As String, ParamArray botones() As BotonDialogo)
        If Not _filas.ContainsKey(cual) Then _filas(cual) = New List(Of Fila)
        _filas(cual).Add(New Fila(icono, titulo, texto, botones))
        For Each boton In botones
            Me.Controls.Add(boton)
        Next
    End Sub

    Private Shared Function NuevoBoton(texto As String, accion As EventHandler) As BotonDialogo
        ' Row buttons start hidden; VerSeccion makes them visible when their section is shown.
        Dim b As New BotonDialogo With {.Text = texto, .Chico = True, .Fondo = Color.White, .Visible = False}
        AddHandler b.Click, accion
        Return b
    End Function

    Private Sub LlenarProblemas()
        Agregar(Seccion.Problemas, Simbolo.Usb, "No aparece ningún equipo",
            "Cambie el cable (algunos solo cargan), pruebe otro puerto USB y revise la depuración USB.",
            NuevoBoton("Reiniciar conexión", AddressOf Reiniciar_Click))

        Agregar(Seccion.Problemas, Simbolo.Escudo, "Dice «Falta autorizar»",
            "Desbloquee el equipo y toque Permitir. Si no sale el aviso, desconecte y conecte el cable.")

        Agregar(Seccion.Problemas, Simbolo.Enchufe, "Dice «Sin conexión»",
            "Vuelva a conectar el cable. Si sigue igual, reinicie el equipo.")

        Agregar(Seccion.Problemas, Simbolo.Pantalla, "No se muestra la pantalla",
            "En Configurar › Video elija el perfil «Equipo o PC lenta».")

        Agregar(Seccion.Problemas, Simbolo.Ajustes, "Windows no reconoce el equipo",
            "Puede faltar el controlador USB del fabricante.",
            NuevoBoton("Administrador de dispositivos", Sub() Abrir("devmgmt.msc")))
    End Sub

    Private Sub LlenarUso()
        Agregar(Seccion.Uso, Simbolo.Telefono, "VER", "Muestra la pantalla del equipo y permite manejarla con el ratón y el teclado.")
        Agregar(Seccion.Uso, Simbolo.Camara, "Capturar y grabar", "Con los iconos de la barra azul en la ventana del equipo.")
        Agregar(Seccion.Uso, Simbolo.Mas, "Tres puntos de cada ficha", "Archivos del equipo y su carpeta en la PC.")
        Agregar(Seccion.Uso, Simbolo.Reporte, "Reporte de error", "En la ventana del equipo, menú de tres puntos. Envíenos el archivo ZIP que se genera.")
        Agregar(Seccion.Uso, Simbolo.Ajustes, "Configurar", "Cliente, carpeta de destino, video, grabación, audio y sus aplicaciones.")
    End Sub

    Private Sub LlenarContacto()
        Agregar(Seccion.Contacto, Simbolo.Llamada, "Empresa Ejemplo",
            "Teléfono 5555-0100" & vbLf & "informatica@empresa-ejemplo.example",
            NuevoBoton("Abrir sitio web", Sub() Abrir("https://empresa-ejemplo.example")))

        Agregar(Seccion.Contacto, Simbolo.Informacion, "Antes de llamar",
            "Tenga a mano el modelo del equipo y el reporte de error.",
            NuevoBoton("Copiar datos del equipo", AddressOf CopiarDatos_Click),
            NuevoBoton("Abrir registro", AddressOf AbrirRegistro_Click))
    End Sub

    ' --------------------------- Acciones y estado ---------------------------

    Private Sub Abrir(destino As String)
        ' Opens a file, program or address through the shell. Any failure is logged and shown to
        ' the user instead of escaping.
        Try
            Process.Start(destino)
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text copied for support: the client, program version and Windows name, then one
    ''' line per device. Model, serial and state always appear. Android version, build and battery,
    ''' plus the installed apps indented below, appear only for ready devices. With no devices, a
    ''' single none-detected line is written.
    ''' </summary>
    Private Shared Function DatosDelSoporte() As String
        Dim texto As New StringBuilder()
        texto.AppendLine("Cliente: " & Ajustes.Cliente)
        texto.AppendLine("Programa: " & Application.ProductVersion & " · " & DatosPc.NombreWindows())

        Dim Equipos = ServicioEquipos.Buscar()
        If Equipos.Count = 0 Then texto.AppendLine("Equipos: ninguno detectado")
        For Each eq In Equipos
            texto.AppendLine("Equipo: " & eq.Modelo & " · Serie " & eq.Serie & " · " & eq.EstadoTexto &
                         If(eq.Listo, " · Android " & eq.Android & " · Compilación " & eq.Compilacion & " · Batería " & eq.Bateria, ""))
            If eq.Listo Then
                For Each aplicacion In ServicioEquipos.Aplicaciones(eq)
                    texto.AppendLine("   " & aplicacion.ToString)
                Next
            End If
        Next
        Return texto.ToString()
    End Function

    ''' <summary>
    ''' This Async Sub handler catches every exception inside, because none could reach a caller.
    ''' The confirmation comes first. The restart runs off the UI thread with the wait cursor on,
    ''' and Finally restores the cursor on success or failure.
    ''' </summary>
    Private Async Sub Reiniciar_Click(sender As Object, e As EventArgs)
        If Not FrmPrincipal.ConfirmarReinicio(Me) Then Exit Sub
        Try
            Me.UseWaitCursor = True
            Await Task.Run(Sub() ServicioAdb.Reiniciar())
        Catch ex As Exception
            Informar(ex)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Sub

    Private Async Sub CopiarDatos_Click(sender As Object, e As EventArgs)
        Try
            Me.UseWaitCursor = True
            ' The data is gathered on a worker thread. After the Await the code is back on the UI
            ' thread, which the clipboard requires.
            Dim Datos = Await Task.Run(Function() DatosDelSoporte())
            Clipboard.SetText(Datos)
            Mensajes.Exito(Me, "Datos copiados", "Péguelos en su mensaje.")
        Catch ex As Exception
            Informar(ex)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Sub

    Private Sub AbrirRegistro_Click(sender As Object, e As EventArgs)
        Try
            ' The path is quoted so Notepad receives it as one argument even when it has spaces.
            ' When the file does not exist yet, an entry is written through Registro before
            ' opening it.
            Dim Archivo = IO.Path.Combine(Ajustes.CarpetaDatos, "registro.log")
            If Not IO.File.Exists(Archivo) Then Registro.Escribir("Sin fallas registradas.")
            Process.Start("notepad.exe", """" & Archivo & """")
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the full exception but shows only its message to the user.
    ''' </summary>
    Private Sub Informar(ex As Exception)
        Registro.Escribir(ex.ToString())
        Mensajes.Falla(Me, ex.Message)
    End Sub

    ''' <summary>Muestra qué falta para conectar y salta al paso que corresponde.</summary>
    Private Async Sub FrmAyuda_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The timer starts first and a check runs at once, so the status is filled without waiting
        ' the 4000 ms interval.
        Me.tmrEstado.Start()
        Await RevisarEstado()
    End Sub

    Private Async Sub tmrEstado_Tick(sender As Object, e As EventArgs) Handles tmrEstado.Tick
        Await RevisarEstado()
    End Sub

    ''' <summary>
    ''' Scans for devices off the UI thread and maps the result to a status text and, when there is
    ''' one, a step to show. Any unauthorized device means step index 3. Otherwise any ready device
    ''' means index 4 and the green box, and otherwise any device means index 2. With no devices,
    ''' the text asks to check steps 1 to 3 and the step is left alone.
    ''' </summary>
    Private Async Function RevisarEstado() As Task
        If _consultando Then Exit Function
        _consultando = True
        Try
            Dim Equipos = Await Task.Run(Function() ServicioEquipos.Buscar())
            ' The dialog may have been closed while the scan ran; nothing is touched after that.
            If Me.IsDisposed Then Exit Function

            Dim situacion As String
            Dim paso As Integer = -1
            _listo = False

            If Equipos.Any(Function(x) x.Estado = "unauthorized") Then
                situacion = "equipo detectado, falta autorizar en su pantalla (paso 4)."
                paso = 3
            ElseIf Equipos.Any(Function(x) x.Listo) Then
                situacion = "hay equipos conectados. Todo listo."
                paso = 4
                _listo = True
            ElseIf Equipos.Count > 0 Then
                situacion = "equipo detectado sin conexión. Desconecte y conecte el cable."
                paso = 2
            Else
                situacion = "no se detecta ningún equipo. Revise los pasos 1 a 3."
            End If

            _situacion = situacion
            ' The guide jumps only when the status text changes. A device that stays unauthorized
            ' moves the guide to step 4 once, and later ticks do not undo the user's own
            ' navigation.
            If situacion <> _situacionAnterior AndAlso paso >= 0 Then VerPaso(paso)
            _situacionAnterior = situacion
            Me.Invalidate()
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            If Not Me.IsDisposed Then
                _listo = False
                _situacion = "no se pudo consultar los equipos."
                Me.Invalidate()
            End If
        Finally
            ' Always cleared, even after an exception or an early exit, so later ticks can scan
            ' again.
            _consultando = False
        End Try
    End Function

End Class
