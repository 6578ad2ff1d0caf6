Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>Base de los cuadros de diálogo propios. Al abrirse fotografía la
''' zona que va a cubrir —la ventana a la que pertenece si está abierta y, si
''' no, el monitor activo— y pinta esa foto velada al fondo, con una sombra
''' difuminada bajo la tarjeta centrada.
'''
''' Un diálogo se limita a fijar el reparto con Distribuir, la ubicación de
''' sus controles con Ubicar y lo que se pinta sobre el lienzo con Pintar:
''' la caja, la raya y el pie son idénticos en todos.</summary>
Public Class DialogoClaro
    Inherits Form
    ''' <summary>Alto de línea de un aviso, en píxeles lógicos.</summary>
    Protected Const LineaAviso As Single = 19.575!

    ''' <summary>
    ''' Field order must match the native monitor-info layout that GetMonitorInfo fills: size, full
    ''' monitor rectangle, work-area rectangle, flags. Reordering the fields breaks the marshalling.
    ''' Tamano must hold the structure size before the call, which is why CopiarPantalla sets it.
    ''' </summary>
    Private Structure DatosMonitor
        Public Tamano As Integer
        Public Monitor As MarcoPantalla
        Public Util As MarcoPantalla
        Public Banderas As Integer
    End Structure

    ''' <summary>
    ''' Built from Rectangle.Left/Top/Right/Bottom, so Derecha and Abajo are exclusive ends. Field
    ''' order must match the native rectangle.
    ''' </summary>
    Private Structure MarcoPantalla
        Public Izquierda As Integer
        Public Arriba As Integer
        Public Derecha As Integer
        Public Abajo As Integer
    End Structure

    ''' <summary>
    ''' Only Verde, Ambar and Rojo get their own case in PintarAviso; Azul and any other value fall
    ''' through to the blue colours and the information symbol.
    ''' </summary>
    Public Enum TipoAviso As Integer
        Verde = 0
        Azul = 1
        Ambar = 2
        Rojo = 3
    End Enum

    <DllImport("user32.dll", EntryPoint:="MonitorFromRect")>
    Private Shared Function MonitorFromRect(ByRef zona As MarcoPantalla, siNinguno As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetMonitorInfoW")>
    Private Shared Function GetMonitorInfo(monitor As IntPtr, ByRef datos As DatosMonitor) As Boolean
    End Function

    ''' <summary>
    ''' Returns the previous context, or zero when it fails. CopiarPantalla treats a non-zero return
    ''' as the signal that it must restore that context afterwards.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetThreadDpiAwarenessContext")>
    Private Shared Function SetThreadDpiAwarenessContext(contexto As IntPtr) As IntPtr
    End Function

    ''' <summary>Color de la franja del pie que cierra la tarjeta.</summary>
    Public Shared ReadOnly FondoPie As Color = Color.FromArgb(248, 250, 251)

    ''' <summary>
    ''' Set from DpiX / 96 in OnLoad and zero until then. EnDialogo, Recomponer and OnPaint return
    ''' early while it is zero.
    ''' </summary>
    Private _esc As Single
    ''' <summary>Rectángulo de la tarjeta en píxeles de cliente.</summary>
    Private _tarjeta As Rectangle
    ''' <summary>
    ''' The card height in logical pixels, that is _tarjeta.Height / _esc. It may be smaller than
    ''' Distribuir asked for when the column is too short.
    ''' </summary>
    Private _alto As Single
    ''' <summary>Zona fotografiada, en cliente: la que cubre el velo.</summary>
    Private _zona As Rectangle
    ''' <summary>Columna en la que se coloca la tarjeta.</summary>
    Private _columna As Rectangle
    ''' <summary>
    ''' _foto is captured once in OnLoad and covers the whole form. _fondo is rebuilt from it
    ''' whenever the card rectangle changes, so _foto must stay unmodified.
    ''' </summary>
    Private _foto As Bitmap
    Private _fondo As Bitmap

    ''' <summary>
    ''' The bitmap exists only to host a Graphics, so subclasses can measure text before anything is
    ''' painted.
    ''' </summary>
    Private ReadOnly _medidorImagen As Bitmap = New Bitmap(1, 1)
    Private ReadOnly _medidor As Graphics = Graphics.FromImage(_medidorImagen)

    Public Sub New()
        ' The handler frees both composed bitmaps and the measuring pair. The Graphics is disposed
        ' before the image it draws on.
        AddHandler Disposed, Sub(o As Object, a As EventArgs)
                                 _foto?.Dispose()
                                 _fondo?.Dispose()
                                 _medidor.Dispose()
                                 _medidorImagen.Dispose()
                             End Sub
    End Sub

#Region "Reparto del diálogo"

    ''' <summary>Ancho de la tarjeta, en píxeles lógicos.</summary>
    Protected Overridable ReadOnly Property AnchoDialogo() As Single
        Get
            ' Scaled by Escala when laid out: at 144 DPI (Escala 1.5) the card is 660 screen
            ' pixels wide.
            Return 440.0!
        End Get
    End Property

    ''' <summary>Alto del pie, en píxeles lógicos.</summary>
    Protected Overridable ReadOnly Property AltoPie() As Single
        Get
            Return 63.0!
        End Get
    End Property

    ''' <summary>Altura de la raya bajo la cabeza, en píxeles lógicos.</summary>
    Protected Overridable ReadOnly Property YRaya() As Single
        Get
            Return 75.55!
        End Get
    End Property

    ''' <summary>Opacidad del velo sobre la foto de fondo.</summary>
    Protected Overridable ReadOnly Property AlfaVelo() As Integer
        Get
            Return 199
        End Get
    End Property

    ''' <summary>Alto que pide el diálogo, en píxeles lógicos.</summary>
    Protected Overridable Function Distribuir() As Single
        ' Called on every Recomponer, so an override can return a height that depends on current
        ' content, for example measured with Medidor.
        Return 200.0!
    End Function

#End Region

    ''' <summary>Aquí va la posición de los controles.</summary>
    Protected Overridable Sub Ubicar()
    End Sub

    ''' <summary>Lo que se dibuja sobre el lienzo, en píxeles lógicos y con el
    ''' origen en la esquina de la tarjeta.</summary>
    Protected Overridable Sub Pintar(g As Graphics)
    End Sub

    ''' <summary>Factor entre píxeles lógicos y de pantalla.</summary>
    Protected ReadOnly Property Escala() As Single
        Get
            Return _esc
        End Get
    End Property

    ''' <summary>Alto actual de la tarjeta, en píxeles lógicos.</summary>
    Protected ReadOnly Property AltoActual() As Single
        Get
            Return _alto
        End Get
    End Property

    ''' <summary>Medidor fuera de lienzo: mide antes de que exista lo que se
    ''' pintará.</summary>
    Protected ReadOnly Property Medidor() As Graphics
        Get
            Return _medidor
        End Get
    End Property

    ''' <summary>Sitúa un control en píxeles lógicos, respecto de la esquina
    ''' superior izquierda de la tarjeta.</summary>
    Protected Sub Colocar(c As Control, x As Single, y As Single, ancho As Single, alto As Single)
        ' Position values go through CInt, which rounds to nearest. The width is rounded up so
        ' content is never clipped. Example at Escala 1.25: x=20 puts the control 25 pixels from
        ' the card edge, and a width of 101 becomes Ceiling(126.25) = 127.
        c.SetBounds(_tarjeta.X + CInt(x * _esc), _tarjeta.Y + CInt(y * _esc),
                    CInt(Math.Ceiling(ancho * _esc)), CInt(alto * _esc))
    End Sub

    ''' <summary>De un punto de cliente a píxeles lógicos de la tarjeta.</summary>
    Protected Function EnDialogo(p As Point) As PointF
        ' Before OnLoad has set the scale, this returns (-1,-1), a point outside any card area.
        If _esc = 0 Then Return New PointF(-1, -1)
        Return New PointF((p.X - _tarjeta.X) / _esc, (p.Y - _tarjeta.Y) / _esc)
    End Function

    ''' <summary>Ancho ideal del botón, en píxeles lógicos.</summary>
    Protected Function AnchoDe(b As BotonDialogo) As Single
        ' The button reports its ideal width in screen pixels, so dividing by the scale returns it
        ' in the logical units Colocar expects.
        Return b.AnchoIdeal() / _esc
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' In the designer, capture and layout are skipped entirely.
        If DesignMode Then
            MyBase.OnLoad(e)
            Return
        End If
        Using g = CreateGraphics()
            ' 96 DPI gives 1.0; 120 DPI gives 1.25.
            _esc = g.DpiX / 96.0!
        End Using
        ' The measuring Graphics gets the same scale and text hint as OnPaint, so measured widths
        ' match what Pintar will draw.
        _medidor.ScaleTransform(_esc, _esc)
        _medidor.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        Dim propietario = Owner
        ' The owner is used only when it is visible and not minimized. Otherwise the dialog covers
        ' the working area of the screen under the cursor.
        Dim conPropietario = propietario IsNot Nothing AndAlso propietario.Visible AndAlso
                             propietario.WindowState <> FormWindowState.Minimized
        Dim zona = If(conPropietario, propietario.Bounds, Screen.FromPoint(Cursor.Position).WorkingArea)
        ' The card column is always kept inside the work area of the monitor that holds the zone,
        ' even when an owner window spans several monitors.
        Dim trabajoMon = Screen.FromRectangle(zona).WorkingArea

        Dim margen = CInt(8 * _esc)
        Dim ancho = CInt(AnchoDialogo * _esc)
        ' The card is centred on the zone, then clamped 8 logical pixels inside the work area.
        ' Example at Escala 1 with an owner at X=100, width 800: izq = 100 + (800 - 440) \ 2 =
        ' 280, kept between Left+8 and Right-8-440.
        Dim izq = zona.X + (zona.Width - ancho) \ 2
        izq = Math.Max(trabajoMon.Left + margen, Math.Min(izq, trabajoMon.Right - margen - ancho))
        Dim columna = New Rectangle(izq, trabajoMon.Top + margen, ancho, Math.Max(1, trabajoMon.Height - margen * 2))
        ' The form covers both the zone and the column, so a card that pokes out of a small owner
        ' window is still on the form.
        Dim limites = Rectangle.Union(zona, columna)
        Me.Bounds = limites
        ' Both rectangles are stored relative to the form's origin, which is the coordinate space
        ' used by Recomponer, Componer and OnPaint.
        _zona = New Rectangle(zona.X - limites.X, zona.Y - limites.Y, zona.Width, zona.Height)
        _columna = New Rectangle(columna.X - limites.X, columna.Y - limites.Y, columna.Width, columna.Height)

        ' Refresh makes the owner repaint now, so the capture does not pick up stale or half-drawn
        ' content.
        If conPropietario Then propietario.Refresh()
        ' This runs before the base OnLoad and before the form is shown, so the capture contains
        ' what lies behind the dialog, not the dialog itself.
        _foto = Capturar(limites)
        Recomponer()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>Reparto, posición de los controles y fondo, según el estado
    ''' presente. Lo llaman el arranque y todo lo que cambia el diálogo.</summary>
    Protected Sub Recomponer()
        ' The method does nothing until OnLoad has set the scale and the photo, so subclasses may
        ' call it from early events without effect.
        If _esc = 0 OrElse _foto Is Nothing Then Return
        ' Example: Distribuir returns 200 at Escala 1.25, giving 250 pixels, which is then capped
        ' at the column height.
        Dim altoTarjeta = Math.Min(CInt(Math.Ceiling(Distribuir() * _esc)), _columna.Height)
        ' The card is centred vertically on the zone, then kept inside the column. Example: zone
        ' Y=0, height 900, card 250 gives y = 325.
        Dim y = _zona.Y + (_zona.Height - altoTarjeta) \ 2
        y = Math.Max(_columna.Top, Math.Min(y, _columna.Bottom - altoTarjeta))
        Dim tarjeta = New Rectangle(_columna.X, y, _columna.Width, altoTarjeta)
        ' The costly compose runs only when the card moved or resized. Ubicar and Invalidate run
        ' every time, so control positions and painted content always follow the current state.
        If tarjeta <> _tarjeta OrElse _fondo Is Nothing Then
            _tarjeta = tarjeta
            _alto = altoTarjeta / _esc
            _fondo?.Dispose()
            ' The previous background was disposed just above, so only one composed bitmap is
            ' alive at a time.
            _fondo = Componer(_foto, _zona, _tarjeta, _esc, AnchoDialogo, _alto, AltoPie, YRaya, AlfaVelo)
        End If
        Ubicar()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        ' The background already has the form's size, so it is drawn unscaled at the origin.
        If _fondo IsNot Nothing Then g.DrawImageUnscaled(_fondo, 0, 0)
        If _esc = 0 Then Return
        ' Saving and restoring the state keeps Pintar's transforms and settings from leaking into
        ' the rest of the paint.
        Dim estado = g.Save()
        g.TranslateTransform(_tarjeta.X, _tarjeta.Y)
        g.ScaleTransform(_esc, _esc)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        Pintar(g)
        g.Restore(estado)
    End Sub

    ''' <summary>Pinta el bloque de la cabeza en unidades lógicas, con el origen
    ''' en la esquina de la tarjeta.</summary>
    Protected Sub PintarCabeza(g As Graphics, cual As Simbolo, fondoCirculo As Color, tinta As Color,
                               titulo As String, subtitulo As String)
        Using brocha As New SolidBrush(fondoCirculo)
            ' The circle is 40 units at (20,16). The 20-unit icon at (30,26) sits centred inside
            ' it: 20 + (40-20)/2 = 30.
            g.FillEllipse(brocha, 20, 16, 40, 40)
        End Using
        PintarIcono(g, cual, 30, 26, 20, tinta)
        ' The text starts at 72. With the default width this leaves 440 - 118 = 322 units before
        ' ellipsis trimming.
        Dim anchoTexto = AnchoDialogo - 20 - 18 - 8 - 72
        Dibujo.Poner(g, titulo, Dibujo.Fuente(16.5!, 600, "Segoe UI"), Dibujo.TintaFuerte, 72, 27.96!,
              anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Dibujo.Poner(g, subtitulo, Dibujo.Fuente(12.5!, 400, "Segoe UI"), Dibujo.Tinta2, 72, 49.99!,
              anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>Etiqueta de un campo: 13px seminegrita.</summary>
    Protected Shared Sub PintarEtiqueta(g As Graphics, texto As String, x As Single, arriba As Single,
                                        Optional ancho As Single = 0)
        Dibujo.Poner(g, texto, Dibujo.Fuente(13.0!, 600, "Segoe UI"), Dibujo.TintaFuerte, x, arriba + 9.425!,
              ancho, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>Ayuda de un campo: 12.5px.</summary>
    Protected Shared Sub PintarAyuda(g As Graphics, texto As String, x As Single, arriba As Single,
                                     Optional ancho As Single = 0)
        Dibujo.Poner(g, texto, Dibujo.Fuente(12.5!, 400, "Segoe UI"), Dibujo.Tinta3, x, arriba + 9.0625!,
              ancho, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>Alto que ocupa un aviso con el texto dado.</summary>
    Protected Function AltoAviso(texto As String, ancho As Single) As Single
        ' Measures only, using the scaled measuring Graphics, so the result is in logical units.
        ' The text width ancho - 64 matches PintarAviso, where text starts at x+47 and leaves 17
        ' on the right. One line gives 26 + 19.575 = 45.575.
        Return 26.0! + Parrafo(_medidor, {Tuple.Create(texto, Dibujo.Fuente(13.5!, 400, "Segoe UI"))}, 0, 0, ancho - 64, LineaAviso, Color.Black, False)
    End Function

    ''' <summary>Aviso con cerco, símbolo y párrafo partido; el símbolo por
    ''' defecto es el del tipo, salvo que se dé uno propio.</summary>
    Protected Sub PintarAviso(g As Graphics, tipo As TipoAviso, x As Single, y As Single,
                              ancho As Single, texto As String, Optional icono As Simbolo? = Nothing)
        Dim fondo As Color, cerco As Color, tinta As Color, cual As Simbolo
        Select Case tipo
            Case TipoAviso.Verde
                fondo = Color.FromArgb(240, 249, 242) : cerco = Color.FromArgb(191, 224, 199)
                tinta = Color.FromArgb(29, 90, 44) : cual = Simbolo.Correcto
            Case TipoAviso.Ambar
                fondo = Color.FromArgb(255, 248, 234) : cerco = Colores.AmbarBorde
                tinta = Color.FromArgb(107, 67, 0) : cual = Simbolo.Alerta
            Case TipoAviso.Rojo
                fondo = Color.FromArgb(253, 243, 242) : cerco = Color.FromArgb(240, 198, 194)
                tinta = Color.FromArgb(122, 29, 23) : cual = Simbolo.Alerta
            Case Else
                fondo = Color.FromArgb(241, 248, 252) : cerco = Color.FromArgb(204, 227, 238)
                tinta = Color.FromArgb(24, 76, 102) : cual = Simbolo.Informacion
        End Select
        ' A custom symbol replaces only the icon; the colours still come from the type.
        If icono.HasValue Then cual = icono.Value
        ' The same measurement that AltoAviso gives subclasses, so the box exactly fills the space
        ' they reserved.
        Dim alto = AltoAviso(texto, ancho)
        ' Inset by half a unit and shrunk by one so the 1-unit outline stays within x to x+ancho.
        Dibujo.Caja(g, New RectangleF(x + 0.5!, y + 0.5!, ancho - 1, alto - 1), fondo, cerco, 10)
        PintarIcono(g, cual, x + 17, y + 14, 18, If(tipo = TipoAviso.Verde, Dibujo.VerdeTinta, If(tipo = TipoAviso.Ambar, Dibujo.AmbarTinta, If(tipo = TipoAviso.Rojo, Dibujo.Rojo, Dibujo.Azul))))
        Parrafo(g, {Tuple.Create(texto, Dibujo.Fuente(13.5!, 400, "Segoe UI"))}, x + 47, y + 13, ancho - 64, LineaAviso, tinta, True)
    End Sub

    ''' <summary>Nota a la izquierda del pie, centrada en su altura.</summary>
    Protected Sub PintarNotaPie(g As Graphics, texto As String, ancho As Single)
        Dim trozos = {Tuple.Create(texto, Dibujo.Fuente(12.0!, 400, "Segoe UI"))}
        ' The note is measured first without drawing, then drawn with its block centred 32 units
        ' below the footer top. One line (17.4) with AltoPie 63 starts at _alto - 63 + 32 - 8.7.
        Dim alto = Parrafo(g, trozos, 0, 0, ancho, 17.4!, Dibujo.Tinta3, False)
        Parrafo(g, trozos, 20, _alto - AltoPie + 32.0! - alto / 2, ancho, 17.4!, Dibujo.Tinta3, True)
    End Sub

    ''' <summary>Pinta un símbolo en (x,y) con el tamaño dado, en píxeles
    ''' lógicos.</summary>
    Public Shared Sub PintarIcono(g As Graphics, cual As Simbolo, x As Single, y As Single,
                                  tamano As Single, tinta As Color)
        ' Symbols are drawn on a 24-unit grid, so the scale is tamano/24; for example 18 gives
        ' 0.75. The caller's transform is restored afterwards.
        Dim estado = g.Save()
        g.TranslateTransform(x, y)
        g.ScaleTransform(tamano / 24.0!, tamano / 24.0!)
        Dibujo.Pintar(g, cual, 0, 0, tinta)
        g.Restore(estado)
    End Sub

    ''' <summary>Trozos en párrafo: cada palabra que no cabe en el renglón baja
    ''' al siguiente, y un salto de línea abre renglón nuevo. Devuelve el alto
    ''' del bloque; sin dibujar, solo mide.</summary>
    Public Shared Function Parrafo(g As Graphics, trozos As IEnumerable(Of Tuple(Of String, Font)),
                                   x As Single, y As Single, ancho As Single, altoLinea As Single,
                                   tinta As Color, dibujar As Boolean) As Single
        ' x0 is the offset within the current line, relative to x. y0 is the absolute top of the
        ' current line.
        Dim x0 As Single, y0 As Single
        x0 = 0
        y0 = y

        For Each trozo In trozos
            ' Each match is either a lone line feed or a word with its trailing spaces. Spaces at
            ' the very start of a text, or right after a line feed, match neither and are dropped.
            ' A carriage return is not a break, so in CR+LF text it stays attached to the word
            ' before it.
            For Each pieza As Match In Regex.Matches(trozo.Item1, "\n|[^ \n]+ *")
                If pieza.Value = vbLf Then
                    x0 = 0
                    y0 += altoLinea
                Else
                    ' The fit test ignores trailing spaces, so a word that ends exactly at the
                    ' edge stays on the line. The advance below includes the spaces.
                    Dim medido = Dibujo.Medir(g, pieza.Value.TrimEnd(), trozo.Item2)
                    ' The x0 > 0 test puts a word wider than the whole line alone on its own line
                    ' instead of wrapping forever. Example: ancho 100, x0 70, word 40 gives 110 >
                    ' 100, so the word moves to a new line.
                    If x0 > 0 AndAlso x0 + medido > ancho Then
                        x0 = 0
                        y0 += altoLinea
                    End If
                    ' The vertical position passed is the middle of the line, not its top.
                    If dibujar Then Dibujo.Poner(g, pieza.Value, trozo.Item2, tinta, x + x0, y0 + altoLinea / 2, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
                    x0 += Dibujo.Medir(g, pieza.Value, trozo.Item2)
                End If
            Next
        Next
        ' The height is the number of lines times altoLinea. An empty text still counts one line;
        ' two line feeds give three lines.
        Return y0 - y + altoLinea
    End Function

#Region "El lienzo"

    Public Shared Function Capturar(limites As Rectangle) As Bitmap
        ' At least 1x1, so an empty rectangle still yields a usable bitmap.
        Dim lienzo As New Bitmap(Math.Max(1, limites.Width), Math.Max(1, limites.Height), PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(lienzo)
            ' Any exception during capture leaves a plain Dibujo.Fondo background instead of
            ' failing the dialog.
            Try
                CopiarPantalla(g, limites)
            Catch ex As Exception
                g.Clear(Dibujo.Fondo)
            End Try
        End Using
        Return lienzo
    End Function

    ''' <summary>Copia la zona de pantalla dada. Si el sistema permite cambiar
    ''' el modo de DPI del hilo, se captura en píxeles físicos del monitor y se
    ''' reduce al recuadro lógico; si no, se copia directamente.</summary>
    Private Shared Sub CopiarPantalla(g As Graphics, limites As Rectangle)
        Dim marco As New MarcoPantalla With {
            .Izquierda = limites.Left, .Arriba = limites.Top,
            .Derecha = limites.Right, .Abajo = limites.Bottom}
        Dim monitor = MonitorFromRect(marco, 2)
        ' d is read in the thread's current DPI mode, dFisico after switching. The copy carries
        ' over the size field that both calls need.
        Dim d As New DatosMonitor With {.Tamano = Marshal.SizeOf(GetType(DatosMonitor))}
        Dim dFisico As DatosMonitor = d
        Dim previo As IntPtr = IntPtr.Zero
        Try
            ' The context is switched only if the first read succeeded. A non-zero previo marks
            ' that the context must be restored.
            If GetMonitorInfo(monitor, d) Then previo = SetThreadDpiAwarenessContext(New IntPtr(-3))
        Catch ex As EntryPointNotFoundException
        End Try

        ' If the context was not switched, the area is copied in the current coordinate space.
        If previo = IntPtr.Zero Then
            g.CopyFromScreen(limites.Location, Point.Empty, limites.Size)
            Return
        End If
        Try
            If Not GetMonitorInfo(monitor, dFisico) Then Throw New InvalidOperationException("Sin datos del monitor.")
            ' The scale is the ratio of physical to logical monitor width. Example: 1920 / 1536 =
            ' 1.25, so an area 100 logical pixels from the monitor's left starts 125 physical
            ' pixels in.
            Dim escala = (dFisico.Monitor.Derecha - dFisico.Monitor.Izquierda) / (d.Monitor.Derecha - d.Monitor.Izquierda)
            Dim origen = New Point(dFisico.Monitor.Izquierda + CInt((limites.X - d.Monitor.Izquierda) * escala),
                                   dFisico.Monitor.Arriba + CInt((limites.Y - d.Monitor.Arriba) * escala))
            ' The physical-size copy is scaled down to the logical size with bicubic
            ' interpolation.
            Using fisico As New Bitmap(Math.Max(1, CInt(limites.Width * escala)),
                                       Math.Max(1, CInt(limites.Height * escala)), PixelFormat.Format32bppPArgb)
                Using h = Graphics.FromImage(fisico)
                    h.CopyFromScreen(origen, Point.Empty, fisico.Size)
                End Using
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(fisico, New Rectangle(Point.Empty, limites.Size))
            End Using
        Finally
            ' Runs even when the capture throws, so the thread never stays in the switched DPI
            ' mode.
            SetThreadDpiAwarenessContext(previo)
        End Try
    End Sub

#Region "El componedor compartido"

    ''' <summary>Compone el fondo: la foto con la zona velada, la sombra
    ''' difuminada bajo la tarjeta, la tarjeta blanca redondeada y la franja
    ''' del pie con sus rayas.</summary>
    Public Shared Function Componer(foto As Bitmap, velo As Rectangle, tarjeta As Rectangle, esc As Single,
                                    ancho As Single, alto As Single, altoPie As Single, yRaya As Single,
                                    alfaVelo As Integer) As Bitmap
        ' Works on a copy so the photo can serve every later recomposition.
        Dim lienzo As Bitmap = foto.Clone(New Rectangle(0, 0, foto.Width, foto.Height), PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(lienzo)
            ' The veil covers only the zone. Parts of the column outside the owner window stay
            ' undarkened.
            Using brocha As New SolidBrush(Color.FromArgb(alfaVelo, 8, 26, 38))
                g.FillRectangle(brocha, velo)
            End Using
            ' The shadow is computed at quarter resolution. CrearSombra returns margen through
            ' ByRef.
            Dim paso As Integer = 4, margen As Integer = 0
            ' The corner radius matches the card's 14 units. Blur width is 32 logical units, both
            ' converted to pixels.
            Using sombra = CrearSombra(tarjeta.Width, tarjeta.Height, 14.0! * esc, 32.0! * esc, paso, margen)
                Using atributos As New ImageAttributes()
                    ' Mirrored tiling keeps edge pixels from blending with transparency when the
                    ' small bitmap is stretched.
                    atributos.SetWrapMode(WrapMode.TileFlipXY)
                    g.InterpolationMode = InterpolationMode.HighQualityBilinear
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    ' The shadow drops 24 logical units below the card and is shifted left and up
                    ' by its margin in full-size pixels. Example at Escala 1: margen 24 shifts it
                    ' 96 pixels.
                    Dim envuelve = New Rectangle(tarjeta.X - margen * paso, tarjeta.Y + CInt(24 * esc) - margen * paso,
                                                 sombra.Width * paso, sombra.Height * paso)
                    g.DrawImage(sombra, envuelve, 0, 0, sombra.Width, sombra.Height, GraphicsUnit.Pixel, atributos)
                    g.PixelOffsetMode = PixelOffsetMode.Default
                End Using
            End Using

            g.SmoothingMode = SmoothingMode.AntiAlias
            ' From here on, drawing is in logical units with the origin at the card corner, the
            ' same space Pintar uses.
            g.TranslateTransform(tarjeta.X, tarjeta.Y)
            g.ScaleTransform(esc, esc)
            Using forma = Dibujo.Redondeado(New RectangleF(0, 0, ancho, alto), 14.0!)
                Using cuerpo As New SolidBrush(Color.White)
                    g.FillPath(cuerpo, forma)
                End Using
            End Using
            ' Runs from the footer top to the card bottom, rounding only the bottom corners so it
            ' fits inside the card outline.
            Using pie = PieRedondeado(alto - altoPie, ancho, alto, 14.0!)
                Using brocha As New SolidBrush(FondoPie), pluma As New Pen(Dibujo.LineaFicha)
                    g.FillPath(brocha, pie)
                    ' Offset by half a unit so the divider sits on pixel centres.
                    g.DrawLine(pluma, 0, alto - altoPie + 0.5!, ancho, alto - altoPie + 0.5!)
                    g.DrawLine(pluma, 0, yRaya, ancho, yRaya)
                End Using
            End Using
        End Using
        Return lienzo
    End Function

    Private Shared Function PieRedondeado(arriba As Single, ancho As Single, abajo As Single, radio As Single) As GraphicsPath
        ' The top edge is straight, then come the bottom-right arc (0 to 90 degrees) and the
        ' bottom-left arc (90 to 180). The path joins them with straight sides, and CloseFigure
        ' returns to (0, arriba).
        Dim d = radio * 2
        Dim r As New GraphicsPath()
        r.AddLine(0, arriba, ancho, arriba)
        r.AddArc(ancho - d, abajo - d, d, d, 0, 90)
        r.AddArc(0, abajo - d, d, d, 90, 90)
        r.CloseFigure()
        Return r
    End Function

    ''' <summary>Sombra del contorno redondeado: se calcula a escala reducida
    ''' por el paso dado y se difumina con tres pasadas de caja en cada
    ''' sentido. Devuelve en margen el borde añadido, en píxeles de la
    ''' sombra.</summary>
    Private Shared Function CrearSombra(ancho As Integer, alto As Integer, radio As Single, sigma As Single,
                                        paso As Integer, ByRef margen As Integer) As Bitmap
        ' The blur spread is in shadow pixels, with a border of three times that. Example: 32 / 4
        ' = 8 gives a margin of 24, and a 440-pixel card becomes 110 + 48 = 158 wide.
        Dim extension = sigma / paso
        margen = CInt(Math.Ceiling(extension * 3))
        Dim w = CInt(Math.Ceiling(ancho / CSng(paso))) + margen * 2
        Dim h = CInt(Math.Ceiling(alto / CSng(paso))) + margen * 2

        ' Alpha coverage of the rounded shape, from 0 to 1 per pixel.
        Dim bruta(w * h - 1) As Single
        Using b As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(b)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using r = Dibujo.Redondeado(New RectangleF(margen, margen, ancho / CSng(paso), alto / CSng(paso)), radio / paso)
                    Using brocha As New SolidBrush(Color.White)
                        g.FillPath(brocha, r)
                    End Using
                End Using
            End Using
            Dim datos = b.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Dim pixeles(datos.Stride * h - 1) As Byte
            Marshal.Copy(datos.Scan0, pixeles, 0, pixeles.Length)
            b.UnlockBits(datos)
            For y = 0 To h - 1
                For x = 0 To w - 1
                    ' Byte 3 of each pixel is alpha. Rows are indexed by Stride because they may
                    ' be padded.
                    bruta(y * w + x) = pixeles(y * datos.Stride + x * 4 + 3) / 255.0!
                Next
            Next
        End Using

        ' Example: a spread of 8 gives (Sqrt(257) - 1) / 2 ≈ 7.52, so a radius of 8. The radius is
        ' never below 1.
        Dim radioBlur = Math.Max(1, CInt((Math.Sqrt(4 * extension * extension + 1.0!) - 1) / 2))
        Dim intermedio(bruta.Length - 1) As Single
        ' Each round goes horizontal into intermedio, then vertical back, so after three rounds the
        ' result is in bruta.
        For i = 1 To 3
            Promediar(bruta, intermedio, w, h, radioBlur, horizontal:=True)
            Promediar(intermedio, bruta, w, h, radioBlur, horizontal:=False)
        Next

        Dim salida As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim datosSalida = salida.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim pixelesSalida(datosSalida.Stride * h - 1) As Byte
        For y = 0 To h - 1
            For x = 0 To w - 1
                Dim i = y * datosSalida.Stride + x * 4
                ' Colour bytes are fixed. Alpha is coverage times 0.4, so full coverage gives 102.
                pixelesSalida(i) = 30 : pixelesSalida(i + 1) = 20 : pixelesSalida(i + 2) = 0
                pixelesSalida(i + 3) = CByte(Math.Min(255.0!, bruta(y * w + x) * 0.4! * 255.0!))
            Next
        Next
        Marshal.Copy(pixelesSalida, 0, datosSalida.Scan0, pixelesSalida.Length)
        salida.UnlockBits(datosSalida)
        Return salida
    End Function

    ''' <summary>Una pasada de caja con acumulador móvil.</summary>
    Private Shared Sub Promediar(origen As Single(), destino As Single(), w As Integer, h As Integer, r As Integer, horizontal As Boolean)
        ' A single routine serves both directions: the step is 1 along a row and w along a column.
        Dim longitud = If(horizontal, w, h)
        Dim travesias = If(horizontal, h, w)
        Dim paso = If(horizontal, 1, w)
        ' The divisor stays 2r+1 at the ends, so values beyond the edges count as zero and the
        ' blur fades there.
        Dim divisor As Single = 2 * r + 1
        For t = 0 To travesias - 1
            Dim inicio = If(horizontal, t * w, t)
            Dim suma As Single = 0
            ' Primes the window for position 0 with elements 0 to r, clipped to the length.
            For i = 0 To Math.Min(r, longitud - 1)
                suma += origen(inicio + i * paso)
            Next
            For i = 0 To longitud - 1
                destino(inicio + i * paso) = suma / divisor
                ' The window slides: the element at i+r+1 enters and the one at i-r leaves.
                Dim fuera = i + r + 1, dentro = i - r
                If fuera < longitud Then suma += origen(inicio + fuera * paso)
                If dentro >= 0 Then suma -= origen(inicio + dentro * paso)
            Next
        Next
    End Sub

#End Region

#End Region

End Class
