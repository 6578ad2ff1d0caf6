Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Instalar, o actualizar, una aplicación en el equipo. Compara lo que hay instalado con lo que
''' lleva el archivo; «Cambiar…» sirve para elegir otro APK. Superficie vía DialogoClaro.
''' </summary>
Public Class FrmInstalar

    ' Geometría en unidades del diseño (píxeles a 96 DPI).
    Private Const AnchoDialogo As Single = 860
    ''' <summary>
    ''' Full design height of the card. OnLoad may shrink it to fit the screen's working area and
    ''' stores the result in _alto, so layout and painting read _alto, not this constant.
    ''' </summary>
    Private Const AltoDialogo As Single = 748
    ''' <summary>
    ''' Footer band height. It is subtracted from _alto to place the footer buttons and note, and to
    ''' set where the side panel and the device list must stop.
    ''' </summary>
    Private Const AltoPie As Single = 67
    Private Const FinIzquierda As Single = 548
    Private Const InicioLado As Single = 568
    Private Const AnchoLado As Single = 268

    ' El bloque del aviso y las filas de la lista de otros equipos.
    Private Const YAviso As Single = 186
    ''' <summary>
    ''' Wrap width of the notice text. Acomodar measures with it and PintarAviso draws with it, so
    ''' the measured height matches the painted paragraph.
    ''' </summary>
    Private Const AnchoTextoAviso As Single = 460
    ''' <summary>
    ''' Line height of the notice paragraph, in design units. It is passed to Parrafo for both
    ''' measuring and drawing.
    ''' </summary>
    Private Const LineaAviso As Single = 19.575
    ''' <summary>
    ''' Height of one row of other devices, in design units. Acomodar uses it to size the list, and
    ''' ListaOtros uses it for row positions and scroll range.
    ''' </summary>
    Private Const AltoFila As Single = 37

    Private Const Subtitulo As String =
        "Instale o actualice una aplicación en el equipo. Se revisa antes de instalar para no perder datos."
    Private Const NotaLado As String =
        "Solo archivos .apk completos; no .aab, .xapk ni divididos. El APK «de prueba» de Android Studio se rechaza."
    Private Const NotaPie As String =
        "Se abre desde los tres puntos de la ficha o desde la vista del equipo"

    ' El equipo de la ficha y los otros equipos conectados, uno por fila.
    Private ReadOnly _equipo As Equipo
    ''' <summary>
    ''' Optional. When present, the installed-version lookup and the install itself go through it
    ''' instead of ServicioInstalacion, and the dialog closes once the file has been sent.
    ''' </summary>
    Private ReadOnly _visor As VisorRemoto
    Private ReadOnly _otros As List(Of Equipo)
    ''' <summary>
    ''' Shared by reference with lstOtros. Revisar, RevisarOtro and the install loop change these
    ''' objects, and the list paints them as they are.
    ''' </summary>
    Private ReadOnly _filas As New List(Of FilaOtro)
    Private ReadOnly lstOtros As ListaOtros

    ''' <summary>
    ''' Not read-only: «Cambiar…» replaces it before the review runs again. InstalarEn reads it from
    ''' a background thread.
    ''' </summary>
    Private _archivo As String
    Private _apk As DatosApk            ' lo que trae el archivo (versión y firma)
    Private _instalada As DatosApk      ' la misma aplicación instalada en el equipo, o Nothing
    ''' <summary>
    ''' Three states. True or False when the file's signature could be compared with the installed
    ''' one; Nothing when the comparison was not possible, so the notices fall back to hedged texts.
    ''' </summary>
    Private _mismaFirma? As Boolean     ' firma del archivo contra la instalada; Nothing no se pudo
    ''' <summary>
    ''' Drives the notice text, the comparison column, the signature line and the install button's
    ''' label and enabled state.
    ''' </summary>
    Private _caso As Caso = Caso.Revisando
    ''' <summary>
    ''' Set by a confirmed signature conflict, either during review or after a failed install. While
    ''' it is set, installing needs chkPerder ticked and the button uses the warning style.
    ''' </summary>
    Private _firmaDistinta As Boolean   ' firma distinta: hace falta desinstalar la anterior
    Private _trabajando As Boolean      ' instalando: se desactiva lo demás y no se cierra
    Private _terminado As Boolean       ' listo: solo «Cerrar», sin instalar de nuevo
    ''' <summary>
    ''' Revisar increments it and keeps its own copy. Every later step of a review compares that
    ''' copy with the field and stops if a newer review has started.
    ''' </summary>
    Private _turno As Integer           ' revisiones de paquete; cada revisión descarta a las viejas
    Private Shared ReadOnly AzulIniciales As Color = Color.FromArgb(&H15, &H65, &HC0)
    ''' <summary>
    ''' Shared by the footer buttons and the side panel, so both sit on the same light grey.
    ''' </summary>
    Private Shared ReadOnly FondoGris As Color = DialogoClaro.FondoPie

    ' Datos de la aplicación que se cargan en segundo plano (revisar el APK y la versión instalada
    ' puede tardar).
    Private _iniciales As String = ""
    ''' <summary>
    ''' Set to the raw path first, then replaced by RutaVisible once the file has been inspected.
    ''' </summary>
    Private _ruta As String = ""        ' la carpeta, con su nombre visible, y el nombre del archivo
    ''' <summary>
    ''' Empty until the file size is known; PintarArchivo then leaves out the «· size» part.
    ''' </summary>
    Private _tamano As String = ""
    ''' <summary>
    ''' The file's last write time, shown in the file column of the comparison.
    ''' </summary>
    Private _fechaArchivo As Date
    ''' <summary>
    ''' The notice's tone, title and text are changed only through MostrarAviso, which also re-lays
    ''' the card because the text height may change.
    ''' </summary>
    Private _avisoTipo As TipoAviso = TipoAviso.Azul
    Private _avisoTitulo As String = ""
    Private _avisoTexto As String = ""

    ' Escala del diálogo y su geometría en píxeles directos del monitor.
    Private _esc As Single
    ''' <summary>
    ''' The card's rectangle in client pixels. The form itself is larger, because it also covers the
    ''' owner window.
    ''' </summary>
    Private _tarjeta As Rectangle
    ''' <summary>
    ''' Card height in design units; it can be less than AltoDialogo on a short screen.
    ''' </summary>
    Private _alto As Single = AltoDialogo
    ''' <summary>
    ''' Built once in OnLoad from a screen capture; the Disposed handler releases it.
    ''' </summary>
    Private _fondo As Bitmap

    ' Medidas calculadas para encajar los mensajes de todo lo ancho sin solapes.
    Private _altoTextoAviso As Single
    Private _altoAviso As Single
    Private _yCompara As Single
    Private _yDatos As Single

    ' Medidor de texto a la escala del propio monitor, para repartir los mensajes antes de pintar.
    Private ReadOnly _medidorImagen As New Bitmap(1, 1)
    ''' <summary>
    ''' OnLoad scales it by the same _esc as painting, so line breaks measured in Acomodar match the
    ''' ones OnPaint draws.
    ''' </summary>
    Private ReadOnly _medidor As Graphics

    ''' <summary>
    ''' Used only by RutaVisible, which reads szDisplayName from the filled structure.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetFileInfo(ruta As String, atributos As Integer, ByRef info As SHFILEINFO,
                                          tamano As Integer, banderas As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Builds one FilaOtro per other device, in the given order. The checkbox and the list are
    ''' shown only when there is at least one other device.
    ''' </summary>
    Public Sub New(equipo As Equipo, otros As List(Of Equipo), archivo As String,
                   Optional visor As VisorRemoto = Nothing)
        InitializeComponent()
        _visor = visor
        Icon = Recursos.Icono()
        _equipo = equipo
        _otros = otros
        _archivo = archivo
        _titulo = "Instalar APK · " & equipo.Modelo
        Text = _titulo
        ' Adds the device count to the checkbox text, e.g. three other devices give «… conectados
        ' (3)».
        chkOtros.Text &= " (" & otros.Count & ")"
        chkOtros.Visible = otros.Count > 0
        For Each m In otros
            ' Each row starts as «Revisando…» with Instala True, from FilaOtro's defaults.
            _filas.Add(New FilaOtro With {.Equipo = m})
        Next
        ' The list gets the same _filas instance, not a copy, so later changes to the rows reach
        ' it.
        lstOtros = New ListaOtros(_filas) With {.Visible = otros.Count > 0, .Name = "lstOtros"}
        Controls.Add(lstOtros)
        ' El fondo del pie, más claro que el de la tarjeta, y el del aviso rojo.
        btnCancelar.Fondo = FondoGris
        btnInstalar.Fondo = FondoGris
        ' chkPerder sits inside the red notice box, so its background is the red notice fill used
        ' in PintarAviso.
        chkPerder.Fondo = Color.FromArgb(253, 243, 242)
        _medidor = Graphics.FromImage(_medidorImagen)
        ' Releases the background and the measuring objects. The Graphics is disposed before the
        ' bitmap it was created on.
        AddHandler Disposed, Sub()
                                 If _fondo IsNot Nothing Then _fondo.Dispose()
                                 _medidor.Dispose()
                                 _medidorImagen.Dispose()
                             End Sub
    End Sub

    ''' <summary>
    ''' El selector de archivos de Windows para elegir un APK. Nothing si se cancela.
    ''' </summary>
    Public Shared Function ElegirApk(dueno As IWin32Window) As String
        ' Shared, so a caller can pick the file before building the dialog. Using disposes the
        ' dialog after the choice is read.
        Using elegir As New OpenFileDialog With {
            .Filter = "Aplicación de Android (*.apk)|*.apk",
            .Title = "Elegir APK"}
            ' Returns Nothing on cancel; btnCambiar_Click relies on that to keep the current file.
            Return If(elegir.ShowDialog(dueno) = DialogResult.OK, elegir.FileName, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Sets the scale from the monitor DPI (144 DPI gives 1.5). It then sizes and places the card,
    ''' captures the background and lays out the controls before the form is shown.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        Using g As Graphics = CreateGraphics()
            _esc = g.DpiX / 96.0F
        End Using
        ' From here on, text is measured in design units, just as OnPaint draws it.
        _medidor.ScaleTransform(_esc, _esc)
        _medidor.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Medidas en píxeles directos del monitor.
        Dim dueno = Me.Owner
        ' Centres on the owner when it is visible and not minimized; otherwise on the working area
        ' of the screen under the cursor.
        Dim dialogo = If(dueno IsNot Nothing AndAlso dueno.Visible AndAlso
                             dueno.WindowState <> FormWindowState.Minimized,
                         dueno.Bounds,
                         Screen.FromPoint(Cursor.Position).WorkingArea)
        ' The working area of the screen that holds that rectangle. It bounds both the height
        ' clamp and the position clamp.
        Dim area = Screen.FromRectangle(dialogo).WorkingArea
        Dim margen = CInt(8.0F * _esc)
        Dim ancho = CInt(AnchoDialogo * _esc)
        ' Si no cabe a altura completa, se ajusta a lo disponible; geometría a píxeles enteros,
        ' para que la geometría y el fondo cuadren al píxel.
        Dim alto = Math.Min(CInt(AltoDialogo * _esc), area.Height - margen * 2)
        _alto = alto / _esc
        ' Integer division keeps the position on whole pixels.
        Dim x = dialogo.X + (dialogo.Width - ancho) \ 2
        Dim y = dialogo.Y + (dialogo.Height - alto) \ 2
        ' Keeps the card at least the margin inside the working area on every side, even if that
        ' moves it off centre.
        x = Math.Max(area.Left + margen, Math.Min(x, area.Right - margen - ancho))
        y = Math.Max(area.Top + margen, Math.Min(y, area.Bottom - margen - alto))
        Dim tarjeta As New Rectangle(x, y, ancho, alto)

        ' La ventana abarca la de atrás y la tarjeta, para velar lo que queda detrás.
        Dim limites = Rectangle.Union(dialogo, tarjeta)
        Bounds = limites
        ' Card position relative to the form's origin. The form is borderless, so bounds and
        ' client area share that origin.
        _tarjeta = New Rectangle(tarjeta.X - limites.X, tarjeta.Y - limites.Y, ancho, alto)
        ' Repaints the owner now, so the capture taken next shows its current contents.
        If dueno IsNot Nothing AndAlso dueno.Visible AndAlso
           dueno.WindowState <> FormWindowState.Minimized Then
            dueno.Refresh()
        End If
        ' The veil rectangle is the owner's area, in the same form-relative coordinates as
        ' _tarjeta.
        _fondo = ComponerFondo(limites,
            New Rectangle(dialogo.X - limites.X, dialogo.Y - limites.Y, dialogo.Width, dialogo.Height))
        ' Lays out the controls before the base OnLoad runs and before the first paint.
        Acomodar()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>La superficie del diálogo, a partir de la captura de la ventana de atrás.</summary>
    Private Function ComponerFondo(limites As Rectangle, velo As Rectangle) As Bitmap
        ' Captures the screen area the form will cover. Using disposes the capture once Componer
        ' has built the bitmap kept in _fondo.
        Using captura = DialogoClaro.Capturar(limites)
            Return DialogoClaro.Componer(captura, velo, _tarjeta, _esc, AnchoDialogo, _alto,
                AltoPie, 81.5F, 128)
        End Using
    End Function

    ''' <summary>
    ''' Draws the precomposed background at pixel scale, then switches to design units so each
    ''' painter can use layout coordinates.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        If _fondo IsNot Nothing Then g.DrawImageUnscaled(_fondo, 0, 0)
        ' Nothing on the card can be drawn before OnLoad has set the scale.
        If _esc = 0 Then Exit Sub

        ' The saved state is restored at the end, so the translate and scale apply only to these
        ' painters.
        Dim guardado = g.Save()
        ' Translate comes before scale, so a design point (x, y) lands at _tarjeta.X + x·_esc, the
        ' same mapping Colocar uses for controls.
        g.TranslateTransform(_tarjeta.X, _tarjeta.Y)
        g.ScaleTransform(_esc, _esc)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Later painters draw over earlier ones. All of them read the positions computed by
        ' Acomodar.
        PintarCabeza(g)
        PintarArchivo(g)
        PintarAviso(g)
        PintarComparacion(g)
        PintarDatos(g)
        PintarLado(g)
        PintarPie(g)

        g.Restore(guardado)
    End Sub

    ''' <summary>
    ''' Pone un control de la tarjeta con la geometría del diseño aplicada al monitor: posición y
    ''' tamaño a píxeles enteros.
    ''' </summary>
    Private Sub Colocar(c As Control, x As Single, y As Single, ancho As Single, alto As Single)
        ' Width is rounded up so a control is never narrower than its ideal width. For example,
        ' 86.5 × 1.25 = 108.125 becomes 109 px, while position and height are rounded.
        c.SetBounds(_tarjeta.X + CInt(x * _esc), _tarjeta.Y + CInt(y * _esc),
            CInt(Math.Ceiling(ancho * _esc)), CInt(alto * _esc))
    End Sub

    ''' <summary>Coloca los controles de la tarjeta y mide el aviso.</summary>
    Private Sub Acomodar()
        ' Runs after every notice or button change: MostrarAviso and ActualizarBoton call it. The
        ' notice height sets everything below it.
        If _esc = 0 Then Exit Sub

        ' «Cambiar…» alineado a la derecha de la fila del archivo.
        Dim anchoCambiar = btnCambiar.AnchoIdeal() / _esc
        Colocar(btnCambiar, 533 - anchoCambiar, 120, anchoCambiar, 32)

        ' El bloque del aviso, de arriba abajo: el título y el texto, la casilla de pérdida de datos
        ' solo si la firma es distinta y, debajo, la lista de otros equipos.
        _altoTextoAviso = Parrafo(_medidor, TrozosAviso(), 0, 0, AnchoTextoAviso, LineaAviso,
            Color.Black, False)
        ' 13 units of padding above and below the text. For example, a measured text height of
        ' 39.15 gives a box 65.15 high.
        _altoAviso = 13 + _altoTextoAviso + 13
        ' chkPerder is visible only for a signature conflict. It goes 8.8 below the text, and the
        ' box grows by 29.6 to hold it.
        If chkPerder.Visible Then
            Colocar(chkPerder, 71, 199 + _altoTextoAviso + 8.8, chkPerder.AnchoIdeal() / _esc, 22)
            _altoAviso += 29.6
        End If

        ' Stacks the sections below the notice. With _altoAviso 65.15, the comparison starts at
        ' 265.15, the data rows at 367.15 and chkAbrir near 448.5.
        Dim y = YAviso + _altoAviso + 14
        _yCompara = y
        y += 102
        _yDatos = y
        y += 82.55
        Colocar(chkAbrir, 24, y - 1.2, chkAbrir.AnchoIdeal() / _esc, 22)
        y += 19.6
        ' chkOtros takes space only when there are other devices.
        If chkOtros.Visible Then
            y += 10
            Colocar(chkOtros, 24, y - 1.2, chkOtros.AnchoIdeal() / _esc, 22)
            y += 19.6
        End If
        y += 14
        ' The list fills the space down to the footer. It is at least one row high and never
        ' taller than all its rows: with tope 663, y 500 and three rows, it gets min(112, 163) =
        ' 112.
        If lstOtros.Visible Then
            ' La lista ocupa lo que queda hasta el pie; si no cabe, hace scroll dentro.
            Dim tope = _alto - AltoPie - 18
            Dim altoLista = Math.Max(AltoFila + 1, Math.Min(_filas.Count * AltoFila + 1, tope - y))
            Colocar(lstOtros, 24, y, 524, altoLista)
            ' The rows are dimmed while installing on the other devices is unticked. Ticking the
            ' box reaches here through chkOtros_CheckedChanged and ActualizarBoton.
            lstOtros.Tenue = Not chkOtros.Checked
            ' Ajustar must run after Colocar, because it sizes the scroll bar from the list's new
            ' height.
            lstOtros.Ajustar()
        End If

        ' Footer buttons are placed from the right edge at 836 leftwards: Instalar when visible,
        ' then Cancelar 10 units to its left.
        Dim top = _alto - AltoPie + 15
        Dim derecha = 836.0F
        If btnInstalar.Visible Then
            Dim anchoInstalar = btnInstalar.AnchoIdeal() / _esc
            Colocar(btnInstalar, derecha - anchoInstalar, top, anchoInstalar, 38)
            derecha -= anchoInstalar + 10
        End If
        Dim anchoCancelar = btnCancelar.AnchoIdeal() / _esc
        Colocar(btnCancelar, derecha - anchoCancelar, top, anchoCancelar, 38)
        Colocar(btnX, 812, 26, 30, 30)
        ' The card is repainted with the new measurements.
        Invalidate()
    End Sub

    ' Los pintores comunes del diálogo.
    Private Shared Sub Icono(g As Graphics, cual As Simbolo, x As Single, y As Single,
                             tamano As Single, tinta As Color)
        DialogoClaro.PintarIcono(g, cual, x, y, tamano, tinta)
    End Sub

    ''' <summary>
    ''' With dibujar False it only measures. The returned height is what the layout code stacks on.
    ''' </summary>
    Private Shared Function Parrafo(g As Graphics, trozos As IEnumerable(Of Tuple(Of String, Font)),
                                    x As Single, y As Single, ancho As Single, altoLinea As Single,
                                    tinta As Color, dibujar As Boolean) As Single
        Return DialogoClaro.Parrafo(g, trozos, x, y, ancho, altoLinea, tinta, dibujar)
    End Function

    Private Sub PintarCabeza(g As Graphics)
        Using relleno As New SolidBrush(Dibujo.AzulClaro)
            g.FillEllipse(relleno, 24, 18.5F, 44, 44)
        End Using
        Icono(g, Simbolo.Paquete, 36, 30.5F, 20, Dibujo.Azul)
        ' El título y el subtítulo, hasta el botón de cerrar.
        Dim anchoTexto = 722.0F
        Dibujo.Poner(g, _titulo, Dibujo.Fuente(18, 600, "Segoe UI"),
            Dibujo.TintaFuerte, 82, 31.05F, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Dibujo.Poner(g, Subtitulo, Dibujo.Fuente(13, 400, "Segoe UI"), Dibujo.Tinta2,
            82, 53.5F, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ''' <summary>
    ''' La fila del archivo que se va a instalar: el icono de aplicación con las iniciales del
    ''' nombre, y el nombre y el tamaño del archivo, con la ruta debajo. Las iniciales salen del
    ''' nombre de la aplicación en cuanto se lee el APK; mientras, del nombre del archivo.
    ''' </summary>
    Private Sub PintarArchivo(g As Graphics)
        ' The rounded file box spans the same 523 units as the notice and comparison boxes below
        ' it.
        Dibujo.Caja(g, New RectangleF(24.5F, 100.5F, 523, 71), Color.White, Dibujo.LineaFicha, 10)
        ' Solo las iniciales, sobre un azul fijo.
        Dibujo.Caja(g, New RectangleF(39, 113, 46, 46), AzulIniciales, AzulIniciales, 11)
        Dibujo.Poner(g, _iniciales, Dibujo.Fuente(15, 700, "Segoe UI"), Color.White,
            39, 136, 46, StringAlignment.Center, StringTrimming.EllipsisCharacter)

        ' Width for the file name: from x 99 to 14 units left of «Cambiar…», converted from
        ' pixels. A button at design x 447 leaves 447 − 14 − 99 = 334.
        Dim anchoNombre = (btnCambiar.Left - _tarjeta.X) / _esc - 14 - 99
        Dibujo.Poner(g, Path.GetFileName(_archivo), Dibujo.Fuente(14.5F, 600, "Segoe UI"),
            Dibujo.TintaFuerte, 99, 125.9F, anchoNombre, StringAlignment.Near, StringTrimming.EllipsisCharacter)

        Dim letra = Dibujo.Fuente(12.5F, 400, "Segoe UI")
        ' Empty while the size is unknown, so no stray separator is shown.
        Dim tam = If(_tamano = "", "", " · " & _tamano)
        ' The path always keeps at least 20 units, even when the size text is wide.
        Dim hueco = Math.Max(20.0F, anchoNombre - Dibujo.Medir(g, tam, letra))
        ' La ruta se acota al hueco: si es larga, se acorta por el centro y el tamaño va donde
        ' termina.
        Dim anchoRuta = Math.Min(Dibujo.Medir(g, _ruta, letra), hueco)
        Dibujo.Poner(g, _ruta, letra, Dibujo.Tinta3,
            99, 146.5F, anchoRuta + 1, StringAlignment.Near, StringTrimming.EllipsisPath)
        Dibujo.Poner(g, tam, letra, Dibujo.Tinta3,
            99 + anchoRuta, 146.5F, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ' El título del aviso en negrita, seguido de su texto.
    Private Function TrozosAviso() As List(Of Tuple(Of String, Font))
        Return New List(Of Tuple(Of String, Font)) From {
            Tuple.Create(_avisoTitulo & " ", Dibujo.Fuente(13.5F, 600, "Segoe UI")),
            Tuple.Create(_avisoTexto, Dibujo.Fuente(13.5F, 400, "Segoe UI"))}
    End Function

    Private Sub PintarAviso(g As Graphics)
        Dim relleno As Color, borde As Color, texto As Color, tinta As Color
        Dim signo As Simbolo
        ' Case Else covers the blue tone, which is also the initial one.
        Select Case _avisoTipo
            Case TipoAviso.Verde
                relleno = Color.FromArgb(&HF0, &HF9, &HF2)
                borde = Color.FromArgb(&HBF, &HE0, &HC7)
                texto = Color.FromArgb(&H1D, &H5A, &H2C)
                tinta = Dibujo.VerdeTinta
                signo = Simbolo.Correcto
            Case TipoAviso.Ambar
                relleno = Color.FromArgb(&HFF, &HF8, &HEA)
                borde = Colores.AmbarBorde
                texto = Color.FromArgb(&H6B, &H43, 0)
                tinta = Dibujo.AmbarTinta
                signo = Simbolo.Alerta
            Case TipoAviso.Rojo
                relleno = Color.FromArgb(&HFD, &HF3, &HF2)
                borde = Color.FromArgb(&HF0, &HC6, &HC2)
                texto = Color.FromArgb(&H7A, &H1D, &H17)
                tinta = Dibujo.Rojo
                signo = Simbolo.Alerta
            Case Else
                relleno = Color.FromArgb(&HF1, &HF8, &HFC)
                borde = Color.FromArgb(&HCC, &HE3, &HEE)
                texto = Color.FromArgb(&H18, &H4C, &H66)
                tinta = Dibujo.Azul
                signo = Simbolo.Informacion
        End Select
        ' The box height follows _altoAviso from Acomodar, so chkPerder, when shown, falls inside
        ' the red box.
        Dibujo.Caja(g, New RectangleF(24.5F, 186.5F, 523, _altoAviso - 1),
            relleno, borde, 10)
        Icono(g, signo, 41, 200, 18, tinta)
        ' The text starts at (71, 199), the same origin Acomodar used to place chkPerder below it.
        Parrafo(g, TrozosAviso(), 71, 199, AnchoTextoAviso, LineaAviso, texto, True)
    End Sub

    ' Un APK se reconoce por su versión legible; si falta la legible, por el código.
    Private Shared Function Corta(d As DatosApk) As String
        Return If(d.Version <> "", d.Version, "código " & d.Codigo)
    End Function

    ''' <summary>
    ''' The invariant culture keeps the day/month/year pattern fixed whatever the system culture.
    ''' </summary>
    Private Shared Function Dia(fecha As Date) As String
        Return fecha.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub PintarComparacion(g As Graphics)
        Dim y = _yCompara
        Dibujo.Caja(g, New RectangleF(24.5F, y + 0.5F, 523, 87), Color.White, Dibujo.LineaFicha, 10)

        ' Lo instalado: versión y código, y la fecha de instalación si se lee.
        Dim vInst As String = "—"
        Dim fInst As String = ""
        ' While reviewing, only «Revisando…» is shown. Afterwards, «not installed» appears only
        ' when the APK was read, so a failed review leaves the line empty.
        Select Case _caso
            Case Caso.Revisando
                fInst = "Revisando…"
            Case Else
                If _instalada IsNot Nothing Then
                    vInst = Corta(_instalada)
                    fInst = "código " & _instalada.Codigo &
                        If(_instalada.Fecha.HasValue, " · " & Dia(_instalada.Fecha.Value), "")
                ElseIf _apk IsNot Nothing Then
                    fInst = "No está instalada en el equipo"
                End If
        End Select
        ' Lo del archivo: versión, código y fecha de modificación del archivo.
        Dim vArch = If(_apk Is Nothing, "—", Corta(_apk))
        Dim fArch = If(_apk Is Nothing, If(_caso = Caso.Revisando, "Revisando…", ""),
            "código " & _apk.Codigo & " · " & Dia(_fechaArchivo))

        Dim gris = Dibujo.Tinta3
        Dim fRotulo = Dibujo.Fuente(11.5F, 600, "Segoe UI")
        Dim letra = Dibujo.Fuente(19, 600, "Segoe UI")
        Dim letraDebajo = Dibujo.Fuente(12.5F, 400, "Segoe UI")
        Dim cols = {41.0F, 322.0F}
        Dim rot = {"VERSIÓN INSTALADA", "VERSIÓN DEL ARCHIVO"}
        Dim ver = {vInst, vArch}
        Dim debajo = {fInst, fArch}
        ' Column 0 is the installed version and column 1 the file's, drawn in the file's blue.
        For i = 0 To 1
            Dibujo.Espaciado(g, rot(i), fRotulo, gris, cols(i), y + 21.34F, 0.5)
            Dibujo.Poner(g, ver(i), letra, If(i = 0, Dibujo.TintaFuerte, Dibujo.AzulTinta),
                cols(i), y + 43.45F, 209, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dibujo.Poner(g, debajo(i), letraDebajo, gris, cols(i), y + 66.29F, 209,
                StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Next

        ' The arrow sits between the two columns, which start at 41 and 322.
        Icono(g, Simbolo.Flecha, 276, y + 34, 20, Dibujo.Azul)
    End Sub

    ' El estado de la firma, para el renglón de datos.
    Private Function TextoFirma() As String
        ' Revisar clears _apk and sets Revisando together, so this one test covers both the review
        ' in progress and a failed review.
        If _apk Is Nothing OrElse _caso = Caso.Revisando Then _
            Return If(_caso = Caso.Revisando, "Revisando…", "—")
        If _mismaFirma.HasValue Then Return If(_mismaFirma.Value,
            "La misma que la instalada", "Distinta de la instalada")
        ' The fallbacks are tried in order: no signature read from the file, then nothing
        ' installed to compare with, then any other failure to compare.
        If _apk.Firmas.Count = 0 Then Return "No se pudo leer la del archivo"
        If _instalada Is Nothing Then Return "No hay otra instalada para comparar"
        Return "No se pudo comparar con la instalada"
    End Function

    ''' <summary>
    ''' Aplicación, paquete y firma del archivo: lo que trae, no lo instalado.
    ''' Aplicación y paquete son directos; la firma cambia el texto según quede resuelta.
    ''' </summary>
    Private Sub PintarDatos(g As Graphics)
        ' Shows only what the file carries; the installed version appears in the comparison above.
        Dim aplicacion As String = If(_apk Is Nothing, "—",
            If(_apk.Nombre <> "", _apk.Nombre, "Sin nombre en el archivo"))
        Dim rotulos = {"Aplicación", "Paquete", "Firma"}
        Dim valores = {aplicacion, If(_apk Is Nothing, "—", _apk.Paquete), TextoFirma()}
        Dim letras = {Dibujo.Fuente(13, 600, "Segoe UI"),
        Dibujo.Fuente(13, 400, "Consolas"),
        Dibujo.Fuente(13, 400, "Segoe UI")}
        For i = 0 To 2
            ' Three rows, 24.85 units apart, starting 9.425 below _yDatos; the values start at x
            ' 146.
            Dim yf = _yDatos + 9.425F + i * 24.85F
            Dibujo.Poner(g, rotulos(i), Dibujo.Fuente(13, 400, "Segoe UI"), Dibujo.Tinta3,
                24, yf, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dibujo.Poner(g, valores(i), letras(i), Dibujo.TintaFuerte,
                146, yf, 402, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Next
    End Sub

    Private Sub PintarLado(g As Graphics)
        ' The side panel runs from y 100.5 down to 18 units above the footer, like the list on the
        ' left.
        Dim tope = _alto - AltoPie - 18
        Dibujo.Caja(g, New RectangleF(568.5F, 100.5F, 267, tope - 101), FondoGris,
            Dibujo.LineaFicha, 10)
        Dim x = 583.0F
        Dim y = 115.0F
        Dibujo.Espaciado(g, "QUÉ PUEDE PASAR", Dibujo.Fuente(11.5F, 600, "Segoe UI"),
            Dibujo.Tinta3, x, y + 8.34F, 0.6)
        y += 26.675F
        ' Each tuple holds the chip label, the chip background, the dot and chip text color, the
        ' heading and the wrapped explanation.
        Dim casos = {
            Tuple.Create("Nueva", Dibujo.VerdeFondo, Dibujo.VerdeTinta,
                "Instalación nueva", "La aplicación no estaba en el equipo."),
            Tuple.Create("Actualizar", Dibujo.VerdeFondo, Dibujo.VerdeTinta,
                "Versión más nueva", "Se actualiza y conserva los datos."),
            Tuple.Create("Reinstalar", Dibujo.AzulClaro, Dibujo.AzulTinta,
                "Misma versión", "Se vuelve a instalar; conserva los datos."),
            Tuple.Create("No", Dibujo.NeutroFondo, Colores.Neutro,
                "Versión más antigua", "No se instala: no se baja de versión."),
            Tuple.Create("Cuidado", Color.FromArgb(&HFB, &HE8, &HE6), Dibujo.Rojo,
                "Firma distinta", "Solo si marca «Entiendo que se perderán los datos no enviados»: " &
                "desinstala la anterior y borra sus datos.")}
        Dim letra = Dibujo.Fuente(12.5F, 400, "Segoe UI")
        ' The text column starts after the 84-unit chip plus 9 units, and runs to x 821.
        Dim xt = x + 84 + 9
        Dim anchoT = 821 - xt
        For Each c In casos
            Dibujo.Caja(g, New RectangleF(x, y, 84, 20.675F), c.Item2, c.Item2, 10.3F)
            Using relleno As New SolidBrush(c.Item3)
                g.FillEllipse(relleno, x + 8, y + 10.34F - 3.5F, 7, 7)
            End Using
            Dibujo.Poner(g, c.Item1, Dibujo.Fuente(11.5F, 600, "Segoe UI"),
                c.Item3, x + 21, y + 10.34F, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dibujo.Poner(g, c.Item4, Dibujo.Fuente(12.5F, 600, "Segoe UI"),
                Dibujo.TintaFuerte, xt, y + 9.06F, anchoT, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dim altoTexto = Parrafo(g, {Tuple.Create(c.Item5, letra)}, xt, y + 18.125F,
                anchoT, 18.125F, Dibujo.Tinta2, True)
            ' Moves down by one heading line, then the wrapped explanation's height, then a
            ' 10-unit gap, so long explanations push later entries down.
            y += 18.125F + altoTexto + 10
        Next
        Dim nota = {Tuple.Create(NotaLado, letra)}
        Dim anchoN = 821 - (x + 24)
        ' Measured first so the note can be aligned to the bottom of the panel.
        Dim altoN = Parrafo(g, nota, 0, 0, anchoN, 18.125F, Dibujo.Tinta3, False)
        ' The note is pinned 15 units above the panel bottom unless the legend already reaches
        ' lower. For example, tope 663 and a note 36.25 high give 611.75.
        Dim yN = Math.Max(y, tope - 15 - altoN)
        Icono(g, Simbolo.Informacion, x, yN, 15, Dibujo.Tinta3)
        Parrafo(g, nota, x + 24, yN, anchoN, 18.125F, Dibujo.Tinta3, True)
    End Sub

    Private Sub PintarPie(g As Graphics)
        Dim y = _alto - 33
        Icono(g, Simbolo.Informacion, 24, y - 7.5, 15, Dibujo.Tinta3)
        ' The footer note stops 10 units left of Cancelar, so a wider button shortens it.
        Dim derecha = (btnCancelar.Left - _tarjeta.X) / _esc - 10
        Dibujo.Poner(g, NotaPie, Dibujo.Fuente(12.5F, 400, "Segoe UI"),
            Dibujo.Tinta3, 45, y, derecha - 45, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

    ' El aviso que explica cada caso, en el tono que le corresponde.
    Private Sub MostrarCaso()
        ' True only when the signature was compared and matched. An unresolved comparison selects
        ' the hedged texts below.
        Dim misma = _mismaFirma.HasValue AndAlso _mismaFirma.Value
        ' Revisando and Falla have no branch here; Revisar sets their notices directly.
        Select Case _caso
            Case Caso.Nueva
                MostrarAviso(TipoAviso.Verde, "Instalación nueva.",
                    "La aplicación no está en el equipo; se instala por primera vez.")
            Case Caso.Actualizar
                MostrarAviso(TipoAviso.Verde, "Actualización: conserva los datos.",
                    If(misma,
                       "La versión del archivo es más nueva que la instalada y la firma coincide.",
                       "La versión del archivo es más nueva que la instalada. La firma no se pudo " &
                       "comparar: si es distinta, se avisará antes de borrar nada."))
            Case Caso.Reinstalar
                MostrarAviso(TipoAviso.Azul, "Misma versión: conserva los datos.",
                    If(misma,
                       "Se vuelve a instalar la misma versión y la firma coincide.",
                       "Se vuelve a instalar la misma versión. La firma no se pudo comparar: si es " &
                       "distinta, se avisará antes de borrar nada."))
            Case Caso.Antigua
                ' _instalada is never Nothing here, because Revisar chooses Antigua only when an
                ' installed version exists.
                MostrarAviso(TipoAviso.Ambar, "Versión más antigua: no se instala.",
                    "El equipo tiene la " & Corta(_instalada) & " (código " & _instalada.Codigo &
                    "), más nueva que la del archivo; no se baja de versión.")
            Case Caso.FirmaDistinta
                MostrarAviso(TipoAviso.Rojo, "Firma distinta: se borrarán los datos.",
                    "La aplicación instalada está firmada con otra clave. Para instalar esta hay " &
                    "que desinstalar la anterior, y eso borra sus datos en el equipo.")
        End Select
    End Sub

    Private Sub MostrarAviso(tipo As TipoAviso, titulo As String, texto As String)
        ' Every notice change goes through Acomodar, because the text height moves everything
        ' below it.
        _avisoTipo = tipo
        _avisoTitulo = titulo
        _avisoTexto = texto
        Acomodar()
    End Sub

    ''' <summary>«Actualizar», «Reinstalar», «Desinstalar e instalar» o «Instalar», y «Instalar en
    ''' N equipos» si se llevan otros.</summary>
    Private Sub ActualizarBoton()
        ' Installable only once the APK is read and nothing has been installed yet. Antigua,
        ' Revisando and Falla never qualify.
        Dim apta = _apk IsNot Nothing AndAlso Not _terminado AndAlso
            (_caso = Caso.Nueva OrElse _caso = Caso.Actualizar OrElse _caso = Caso.Reinstalar OrElse
             _caso = Caso.FirmaDistinta)
        ' Counts this device plus the rows marked to install when chkOtros is ticked. For example,
        ' apta with two of three rows marked gives 3, so the label reads «Instalar en 3 equipos».
        Dim n = If(apta, 1, 0)
        If chkOtros.Visible AndAlso chkOtros.Checked Then
            n += _filas.Where(Function(f) f.Instala).Count
        End If
        If n > 1 Then
            btnInstalar.Text = "Instalar en " & n & " equipos"
        ElseIf _caso = Caso.Actualizar Then
            btnInstalar.Text = "Actualizar"
        ElseIf _caso = Caso.Reinstalar Then
            btnInstalar.Text = "Reinstalar"
        ElseIf _caso = Caso.FirmaDistinta Then
            btnInstalar.Text = "Desinstalar e instalar"
        Else
            btnInstalar.Text = "Instalar"
        End If
        ' The warning style stays on for as long as a signature conflict is pending.
        btnInstalar.Estilo = If(_firmaDistinta, BotonDialogo.Estilos.Peligro,
            BotonDialogo.Estilos.Principal)
        ' Even with a label counting other devices, the button needs apta. With a signature
        ' conflict it also needs the data-loss box ticked.
        btnInstalar.Enabled = apta AndAlso Not _trabajando AndAlso (Not _firmaDistinta OrElse
            chkPerder.Checked)
        ' A new label can change the button width, so the footer is laid out again.
        Acomodar()
    End Sub

    ''' <summary>
    ''' Assigned once in the constructor and drawn by PintarCabeza.
    ''' </summary>
    Private ReadOnly _titulo As String

    ' Instala el archivo en un equipo; si se permite desinstalar y lo rechaza por la firma,
    ' desinstala la anterior y lo intenta de nuevo. Devuelve el resultado de la instalación, o el
    ' de la desinstalación si esta falla.
    Private Function InstalarEn(equipo As Equipo, permitirDesinstalar As Boolean,
                                abrir As Boolean) As String
        ' Runs on a background thread through Task.Run. It reads _archivo and _apk but no
        ' controls.
        Dim resultado = ServicioInstalacion.Instalar(equipo, _archivo)
        ' Uninstalls only when it is allowed and the failure is recognised as a signature
        ' conflict. Any other failure is returned unchanged.
        If Not ServicioInstalacion.Correcto(resultado) AndAlso permitirDesinstalar AndAlso
           ServicioInstalacion.FirmaDistinta(resultado) Then
            Dim baja = ServicioInstalacion.Desinstalar(equipo, _apk.Paquete)
            ' A failed uninstall is returned instead, so the caller reports why nothing was
            ' installed.
            If Not ServicioInstalacion.Correcto(baja) Then Return baja
            ' The result of the second attempt replaces the first one.
            resultado = ServicioInstalacion.Instalar(equipo, _archivo)
        End If
        ' Opens the app only after a successful install.
        If ServicioInstalacion.Correcto(resultado) AndAlso abrir Then _
            ServicioInstalacion.Abrir(equipo, _apk.Paquete)
        Return resultado
    End Function

    ' Instala el archivo en otro equipo. No le baja de versión al que tenga una más nueva, y no
    ' desinstala el que tiene la firma distinta: un clic por equipo ajeno no borra sus datos.
    Private Function InstalarEnOtro(equipo As Equipo, abrir As Boolean) As String
        ' Returns the row text, never an exception. A failure on one device is logged and reported
        ' in its row, and the loop in btnInstalar_Click carries on.
        Try
            Dim instalada = ServicioInstalacion.Instalada(equipo, _apk.Paquete)
            ' Checks the version again at install time instead of trusting the row's earlier
            ' review.
            If instalada IsNot Nothing AndAlso _apk.Codigo < instalada.Codigo Then
                Return "Omitido, tiene una versión más nueva"
            End If
            ' permitirDesinstalar is False, so a signature conflict here ends as a failure with
            ' its reason.
            Dim resultado = InstalarEn(equipo, False, abrir)
            Return If(ServicioInstalacion.Correcto(resultado),
                      "Instalada la " & Corta(_apk),
                      ServicioInstalacion.Motivo(resultado))
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            Return ex.Message
        End Try
    End Function

    ' Desinstalar la anterior borra sus datos en el equipo: hace falta consentir perderlos.
    Private Sub PedirDesinstalar()
        ' Used when an install fails on a signature conflict the review had not confirmed. It
        ' switches to the conflict case and leaves the consent unticked, so a second, deliberate
        ' click is needed.
        _firmaDistinta = True
        _mismaFirma = False
        _caso = Caso.FirmaDistinta
        chkPerder.Checked = False
        chkPerder.Visible = True
        MostrarCaso()
        ActualizarBoton()
    End Sub

    ' Mientras se instala, se desactivan los controles y el diálogo no se cierra.
    Private Sub Ocupar(si As Boolean)
        ' btnInstalar is not in the list below; ActualizarBoton disables it through _trabajando.
        _trabajando = si
        UseWaitCursor = si
        For Each c In New Control() {btnX, btnCambiar, btnCancelar, chkAbrir, chkOtros, chkPerder}
            c.Enabled = Not si
        Next
        ActualizarBoton()
    End Sub

    Private Sub chkPerder_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkPerder.CheckedChanged
        ' Ticking or unticking consent re-evaluates whether Instalar is enabled.
        ActualizarBoton()
    End Sub

    Private Sub chkOtros_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkOtros.CheckedChanged
        ' The device count and the list's dimming both depend on this box.
        ActualizarBoton()
    End Sub

    ' No se cierra mientras está instalando.
    Private Sub FrmInstalar_FormClosing(sender As Object, e As FormClosingEventArgs) _
        Handles Me.FormClosing
        ' Only user-initiated closes are blocked; other close reasons go through even while
        ' installing.
        If _trabajando AndAlso e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
    End Sub

    Private Sub btnX_Click(sender As Object, e As EventArgs) Handles btnX.Click
        Close()
    End Sub

    ' Iniciales para el icono de aplicación a partir del nombre: las mayúsculas con que empiezan
    ' las dos primeras palabras que las tengan; si no, la primera letra de las dos primeras
    ' palabras o, con una sola, sus dos primeras letras.
    Private Shared Function Iniciales(nombre As String) As String
        ' Splits on whitespace, underscores, hyphens and dots, and keeps only parts that start
        ' with a letter or digit. For example, "mi_App-Pro" gives mi, App and Pro, so the result
        ' is "AP".
        Dim partes = Regex.Split(nombre, "[\s_\-\.]+").Where(Function(p) p <> "" AndAlso
            Char.IsLetterOrDigit(p(0))).ToList()
        Dim mayusculas = partes.Where(Function(p) Char.IsUpper(p(0))).Select(Function(p) p(0)).
            Take(2).ToArray()
        ' Two capitals win. "whats app" has none and falls through to "WA"; "Gallery" is one part
        ' and gives "GA"; an empty name gives "AP".
        If mayusculas.Length = 2 Then Return New String(mayusculas)
        Return If(partes.Count >= 2, (partes(0).Substring(0, 1) & partes(1).Substring(0, 1)).
            ToUpperInvariant(),
            If(partes.Count = 1, partes(0).Substring(0, Math.Min(2, partes(0).Length)).
            ToUpperInvariant(), "AP"))
    End Function

    ' La ruta del archivo: su carpeta con el nombre que muestra el Explorador de Windows, como
    ' «Escritorio», seguida del nombre del archivo.
    Private Shared Function RutaVisible(info As FileInfo) As String
        Dim carpeta = info.Directory
        ' A file at a drive root (the folder has no parent) is shown by its full path, e.g.
        ' "C:\app.apk".
        If carpeta Is Nothing OrElse carpeta.Parent Is Nothing Then Return info.FullName
        Dim carpetaNombre = carpeta.Name
        Try
            Dim datos As New SHFILEINFO()
            ' Any exception in the lookup is logged and the plain folder name is kept, so the
            ' dialog never fails over a display name.
            If SHGetFileInfo(carpeta.FullName, 0, datos, Marshal.SizeOf(datos), 512) _
               <> IntPtr.Zero AndAlso Not String.IsNullOrEmpty(datos.szDisplayName) Then _
                carpetaNombre = datos.szDisplayName
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
        End Try
        ' Only the immediate folder is shown, not the full path above it.
        Return carpetaNombre & "\" & info.Name
    End Function

    ''' <summary>Revisar el APK puede tardar y se hace con el diálogo ya abierto.</summary>
    Private Async Sub FrmInstalar_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' The review starts after the form is visible, so the dialog shows «Revisando…» while the
        ' APK is read.
        Await Revisar()
    End Sub

    ''' <summary>La revisión del archivo elegido: lee el APK y consulta la instalada en el equipo.
    ''' Puede repetirse con «Cambiar…». Un turno por vuelta, para no pisar datos de una pasada
    ''' anterior.</summary>
    Private Async Function Revisar() As Task
        ' Everything below runs on the UI thread between awaits. The captured turn is compared
        ' after every await.
        Dim turno = Threading.Interlocked.Increment(_turno)
        _apk = Nothing
        _instalada = Nothing
        _mismaFirma = Nothing
        _firmaDistinta = False
        _terminado = False
        _caso = Caso.Revisando
        ' Consent is cleared on every review, so it never carries over to a newly chosen file.
        chkPerder.Visible = False
        chkPerder.Checked = False
        btnInstalar.Visible = True
        btnCancelar.Text = "Cancelar"
        ' Every row is marked to install again until its own review says otherwise.
        For Each f In _filas
            f.Texto = "Revisando…"
            f.Instala = True
        Next
        ' The initials come from the file name until the APK's own app name is read.
        _iniciales = Iniciales(Path.GetFileNameWithoutExtension(_archivo))
        _ruta = _archivo
        _tamano = ""
        MostrarAviso(TipoAviso.Azul, "Revisando el archivo…",
            "Se lee el APK y la versión instalada en el equipo.")
        btnCambiar.Enabled = False
        ActualizarBoton()
        Try
            Dim info = New FileInfo(_archivo)
            _ruta = RutaVisible(info)
            ' For example, 15,728,640 bytes / 1,048,576 = "15.0 MB", always with a dot as decimal
            ' separator.
            _tamano = (info.Length / 1048576.0).ToString("0.0",
                Globalization.CultureInfo.InvariantCulture) & " MB"
            _fechaArchivo = info.LastWriteTime
            Invalidate()
            ' Reading happens off the UI thread. The await resumes on the UI thread, where fields
            ' and controls are touched.
            Dim apk = Await Task.Run(Function() LectorApk.Leer(_archivo))
            ' A newer review, started with «Cambiar…», or a closed form makes this pass stop
            ' without touching any state.
            If turno <> _turno OrElse Me.IsDisposed Then Exit Function
            ' These checks throw into the Catch below, which shows the message in a red notice and
            ' sets Falla.
            If Not ServicioEquipos.PaqueteValido(apk.Paquete) OrElse apk.Codigo < 0 Then _
                Throw New InvalidDataException("El APK no indica su paquete y versión.")
            If apk.Dividido Then Throw New InvalidDataException(
                "Es una parte de un APK dividido o necesita sus partes. Use un APK completo.")
            If apk.DePrueba Then Throw New InvalidDataException(
                "Es el APK «de prueba» de Android Studio y Android lo rechaza. Genere el APK " &
                "firmado.")
            ' _apk is set only after validation, so a rejected file leaves it Nothing and the
            ' install button disabled.
            _apk = apk
            If apk.Nombre <> "" Then _iniciales = Iniciales(apk.Nombre)
            ' Lo instalado, en el equipo de la ficha y en los otros, en paralelo.
            Dim otros = Task.WhenAll(_filas.Select(
                Function(f) RevisarOtro(f, apk, turno)).ToArray())
            Dim instalada = If(_visor IsNot Nothing,
                Await _visor.InstaladaAsync(apk.Paquete),
                Await Task.Run(Function() ServicioInstalacion.Instalada(_equipo, apk.Paquete)))
            If turno <> _turno OrElse Me.IsDisposed Then Exit Function
            _instalada = instalada
            ' May be Nothing when the signatures cannot be compared, which keeps the decision
            ' below away from FirmaDistinta.
            _mismaFirma = ServicioInstalacion.MismaFirma(apk, instalada)
            ' Order matters: nothing installed, then a lower code (Antigua, even if the signatures
            ' differ), then a confirmed signature difference, then an equal code. Installed 40 and
            ' file 42 with an unresolved signature gives Actualizar.
            If instalada Is Nothing Then
                _caso = Caso.Nueva
            ElseIf apk.Codigo < instalada.Codigo Then
                _caso = Caso.Antigua
            ElseIf _mismaFirma.HasValue AndAlso Not _mismaFirma.Value Then
                _caso = Caso.FirmaDistinta
                _firmaDistinta = True
                chkPerder.Visible = True
            ElseIf apk.Codigo = instalada.Codigo Then
                _caso = Caso.Reinstalar
            Else
                _caso = Caso.Actualizar
            End If
            MostrarCaso()
            Await otros
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            ' A stale or closed review neither shows its error nor changes the case.
            If turno <> _turno OrElse Me.IsDisposed Then Exit Function
            _caso = Caso.Falla
            MostrarAviso(TipoAviso.Rojo, "No se pudo revisar el archivo.", ex.Message)
            ' A file rejected before the other devices' review started leaves their rows blank.
            If _apk Is Nothing Then
                For Each f In _filas
                    f.Texto = ""
                Next
                lstOtros.Invalidate()
            End If
        Finally
            ' Only the current review restores controls. «Cambiar…» stays disabled if an install
            ' is running.
            If Not Me.IsDisposed AndAlso turno = _turno Then
                btnCambiar.Enabled = Not _trabajando
                ActualizarBoton()
            End If
        End Try
    End Function

    ''' <summary>Lo instalado en uno de los otros equipos, comparado con el APK: la fila dice qué
    ''' pasará y si se instala. Con firma distinta no se instala: un clic por equipo ajeno no
    ''' borra sus datos.</summary>
    Private Async Function RevisarOtro(fila As FilaOtro, apk As DatosApk, turno As Integer) As Task
        ' Same decision order as Revisar. A confirmed signature conflict or an older file turns
        ' the row off, while a failed check leaves it on, to be retried at install time.
        Dim equipo = fila.Equipo
        Dim texto As String = ""
        Dim instala As Boolean = True
        Try
            Dim instalada = Await Task.Run(Function() ServicioInstalacion.Instalada(equipo, apk.Paquete))
            Dim misma = ServicioInstalacion.MismaFirma(apk, instalada)
            If instalada Is Nothing Then
                texto = "No la tiene · instalación nueva"
                instala = True
            ElseIf apk.Codigo < instalada.Codigo Then
                texto = "Tiene " & Corta(instalada) & " · no se baja de versión"
                instala = False
            ElseIf misma.HasValue AndAlso Not misma.Value Then
                texto = "Firma distinta · no se instala"
                instala = False
            ElseIf apk.Codigo = instalada.Codigo Then
                texto = "Tiene " & Corta(instalada) & " · se reinstala"
                instala = True
            Else
                texto = "Tiene " & Corta(instalada) & " · se actualiza"
                instala = True
            End If
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            texto = "No se pudo revisar · se intenta al instalar"
            instala = True
        End Try
        ' Results from a superseded review are dropped, so rows keep the newer review's state.
        If turno <> _turno OrElse Me.IsDisposed Then Exit Function
        fila.Texto = texto
        fila.Instala = instala
        lstOtros.Invalidate()
        ' Each finished row can change the device count on the button.
        ActualizarBoton()
    End Function

    ''' <summary>Permite elegir otro APK, y la revisión se repite.</summary>
    Private Async Sub btnCambiar_Click(sender As Object, e As EventArgs) _
        Handles btnCambiar.Click
        Dim nuevo = ElegirApk(Me)
        ' Cancelling the picker keeps the current file and its review.
        If nuevo Is Nothing Then Exit Sub
        _archivo = nuevo
        Await Revisar()
    End Sub

    Private Async Sub btnInstalar_Click(sender As Object, e As EventArgs) _
        Handles btnInstalar.Click
        ' Repeats the button's enabled rules, so the click does nothing if the state changed
        ' first.
        If _apk Is Nothing OrElse _trabajando OrElse (_firmaDistinta AndAlso
            Not chkPerder.Checked) Then Exit Sub
        Ocupar(True)
        Try
            ' With a remote viewer, the APK is only sent and the dialog closes with OK. The other
            ' devices and the final summary are skipped.
            If _visor IsNot Nothing Then
                ' Envía el APK al equipo, con el avance en el aviso; la instalación se confirma en
                ' la imagen del equipo y el diálogo se cierra.
                Await _visor.EnviarApkAsync(_archivo, chkAbrir.Checked,
                    Sub(p) MostrarAviso(TipoAviso.Azul, "Enviando a " & _equipo.Modelo & "… " & p & " %",
                        "Al terminar, toque ""Instalar"" en la imagen del equipo."))
                ' Cleared before Close, which counts as a user close, so FormClosing does not
                ' cancel it.
                _trabajando = False
                DialogResult = DialogResult.OK
                Close()
                Exit Sub
            End If
            MostrarAviso(TipoAviso.Azul, "Instalando en " & _equipo.Modelo & "…",
                "No desconecte el cable.")
            ' Uninstalling is allowed only with the data-loss consent given.
            Dim confirmado = _firmaDistinta AndAlso chkPerder.Checked
            ' Read on the UI thread before Task.Run, so the background work does not touch the
            ' checkbox.
            Dim abrir = chkAbrir.Checked
            Dim resultado = Await Task.Run(Function() InstalarEn(_equipo, confirmado, abrir))
            If Not ServicioInstalacion.Correcto(resultado) Then
                ' A signature conflict found only at install time becomes a request for consent,
                ' not an error. The user must tick the box and click again.
                If Not confirmado AndAlso ServicioInstalacion.FirmaDistinta(resultado) Then
                    PedirDesinstalar()
                Else
                    MostrarAviso(TipoAviso.Rojo, "No se pudo instalar.",
                        ServicioInstalacion.Motivo(resultado))
                End If
                ' The Finally still runs, so Ocupar(False) re-enables the controls.
                Exit Sub
            End If
            Dim lineas = New List(Of String) From {
                _equipo.Modelo & ": instalada la versión " & _apk.Texto & "."}
            If chkOtros.Visible AndAlso chkOtros.Checked Then
                ' Only rows still marked to install, one device after another. The notice counts
                ' progress as «i of n».
                Dim destinos = _filas.Where(Function(f) f.Instala).ToList()
                For i = 0 To destinos.Count - 1
                    Dim fila = destinos(i)
                    Dim otro = fila.Equipo
                    fila.Texto = "Instalando…"
                    lstOtros.Invalidate()
                    MostrarAviso(TipoAviso.Azul, "Instalando en " & otro.Modelo & "…",
                        "Otro equipo " & (i + 1) & " de " & destinos.Count &
                        ". No desconecte el cable.")
                    ' Each other device is installed on a background thread; its row then shows
                    ' the returned result.
                    fila.Texto = Await Task.Run(Function() InstalarEnOtro(otro, abrir))
                    lineas.Add(otro.Modelo & ": " & fila.Texto & ".")
                    lstOtros.Invalidate()
                Next
            End If
            ' Los datos instalados del equipo de la ficha, al día en pantalla.
            Try
                Dim paquete = _apk.Paquete
                ' Refreshes the installed data on screen. A failure here is only logged, since the
                ' install itself succeeded.
                Dim actualizada = Await Task.Run(Function() ServicioInstalacion.Instalada(_equipo, paquete))
                If actualizada IsNot Nothing Then
                    _instalada = actualizada
                    _mismaFirma = ServicioInstalacion.MismaFirma(_apk, actualizada)
                End If
            Catch ex As Exception
                Registro.Escribir(ex.ToString())
            End Try
            ' Se queda el diálogo abierto, con el listado de lo que pasó, para cerrarlo cuando se
            ' quiera; «Instalar» se oculta y «Cancelar» pasa a «Cerrar».
            _terminado = True
            _firmaDistinta = False
            chkPerder.Visible = False
            btnInstalar.Visible = False
            btnCancelar.Text = "Cerrar"
            ' The leading line feed starts the result list on its own line after the title.
            MostrarAviso(TipoAviso.Verde, "Terminado.", vbLf & String.Join(vbLf, lineas))
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            MostrarAviso(TipoAviso.Rojo, "No se pudo instalar.", ex.Message)
        Finally
            ' Always runs, re-enabling the controls and recomputing the button.
            Ocupar(False)
        End Try
    End Sub

    ' Cada caso del diálogo.
    Private Enum Caso
        Revisando
        Nueva
        Actualizar
        Reinstalar
        Antigua
        FirmaDistinta
        Falla
    End Enum

    ''' <summary>
    ''' Sequential Unicode layout with fixed 260- and 80-character strings. Marshal.SizeOf of this
    ''' layout is passed as the structure size in RutaVisible.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

    ' El tono del bloque que explica el caso.
    Private Enum TipoAviso
        Verde
        Azul
        Ambar
        Rojo
    End Enum

    ' Una fila de los otros equipos conectados.
    Private Class FilaOtro
        ''' <summary>
        ''' Mutable: RevisarOtro and the install loop write Texto and Instala, and ListaOtros paints
        ''' them.
        ''' </summary>
        Public Property Equipo As Equipo
        Public Property Texto As String = "Revisando…"
        Public Property Instala As Boolean = True
    End Class

    ''' <summary>Los otros equipos en una sola superficie, con su propia barra de
    ''' desplazamiento.</summary>
    Private Class ListaOtros
        Inherits Control

        ''' <summary>
        ''' Set by Acomodar from chkOtros. When True, rows are drawn grey on a pale fill.
        ''' </summary>
        Public Property Tenue As Boolean

        Private ReadOnly _filas As List(Of FilaOtro)
        Private ReadOnly _barra As New VScrollBar()

        Public Sub New(filas As List(Of FilaOtro))
            _filas = filas
            ' Custom-painted and double-buffered; it takes no tab stop, and OnMouseEnter gives it
            ' focus only when it can scroll.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            TabStop = False
            _barra.Visible = False
            ' Moving the bar repaints the rows at the new offset.
            AddHandler _barra.ValueChanged, Sub() Invalidate()
            Controls.Add(_barra)
        End Sub

        ''' <summary>Ajusta la barra a las filas cuando la lista cambia.</summary>
        Public Sub Ajustar()
            ' The control's own DPI scale, for its own pixel math.
            Dim esc As Single
            Using g = CreateGraphics()
                esc = g.DpiX / 96.0F
            End Using
            ' For example, five rows at scale 1.25 give (5 × 37 + 1) × 1.25 = 232.5, rounded up to
            ' 233 px. With a height of 150, the bar shows with Maximum 232 and LargeChange 150.
            Dim total = CInt(Math.Ceiling((_filas.Count * AltoFila + 1) * esc))
            Dim conBarra = total > Height
            _barra.Visible = conBarra
            If conBarra Then
                Dim ancho = SystemInformation.VerticalScrollBarWidth
                _barra.SetBounds(Width - 1 - ancho, 1, ancho, Math.Max(0, Height - 2))
                _barra.Minimum = 0
                _barra.Maximum = Math.Max(0, total - 1)
                _barra.LargeChange = Math.Max(1, Height)
                _barra.SmallChange = Math.Max(1, CInt(AltoFila * esc))
                ' Keeps the current offset within the new scroll range when the list shrinks or
                ' grows.
                _barra.Value = Math.Min(_barra.Value, Math.Max(0, total - Height))
            Else
                ' Without a bar, the rows are drawn from the top.
                _barra.Value = 0
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If _barra.Visible Then
                ' The highest offset the bar itself can reach: 232 − 150 + 1 = 83 in the example
                ' above, which equals total minus height.
                Dim tope = Math.Max(0, _barra.Maximum - _barra.LargeChange + 1)
                ' One row per wheel notch, up or down by the sign of the delta, whatever its size.
                _barra.Value = Math.Max(0, Math.Min(tope, _barra.Value - Math.Sign(e.Delta) * _barra.SmallChange))
            End If
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            ' Taking focus lets wheel messages reach the list while the pointer is over it.
            If _barra.Visible Then Focus()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(Color.White)
            ' The drawing is scaled so rows are laid out in design units; w and h are the control
            ' size in those units.
            Dim esc = Dibujo.Preparar(g)
            Dim w = Width / esc, h = Height / esc
            Using caja = Dibujo.Redondeado(New RectangleF(0.5F, 0.5F, w - 1, h - 1), 10)
                Dim guardado = g.Save()
                g.SetClip(caja)
                ' The pixel scroll offset is divided by the scale, because the transform is
                ' already scaled.
                g.TranslateTransform(0, -_barra.Value / esc)
                ' With the bar visible, the row text ends 8 units before it; otherwise 15 units
                ' before the right edge.
                Dim finTexto = If(_barra.Visible, _barra.Left / esc - 8, w - 15)
                For i = 0 To _filas.Count - 1
                    ' Rows start 1 unit down and follow each other every AltoFila. The last row
                    ' gets no divider line.
                    PintarFila(g, _filas(i), 1 + i * AltoFila, w, finTexto, i < _filas.Count - 1)
                Next
                g.Restore(guardado)
                Using borde As New Pen(Dibujo.LineaFicha)
                    g.DrawPath(borde, caja)
                End Using
            End Using
        End Sub

        ' Una fila: el teléfono, el modelo con «WI-FI» o «USB» al lado y, a la derecha, lo que
        ' pasará en ese equipo; tenue si no se instala en los otros.
        Private Sub PintarFila(g As Graphics, fila As FilaOtro, y As Single,
                               ancho As Single, fin As Single, raya As Boolean)
            ' The status text on the right is always grey; only the phone icon and the model are
            ' dimmed.
            Dim tinta = If(Tenue, Dibujo.Tinta3, Dibujo.TintaFuerte)
            If Tenue Then
                Using relleno As New SolidBrush(Color.FromArgb(&HFA, &HFB, &HFC))
                    g.FillRectangle(relleno, 0, y, ancho, AltoFila - 1)
                End Using
            End If
            ' Vertical centre of the row: 37 \ 2 = 18 units below its top.
            Dim medio = y + AltoFila \ 2
            Icono(g, Simbolo.Telefono, 15, medio - 7.5, 15, tinta)
            Dim fModelo = Dibujo.Fuente(13, 400, "Segoe UI")
            Dim fTexto = Dibujo.Fuente(12.5F, 400, "Segoe UI")
            Dim fChip = Dibujo.Fuente(11, 700, "Segoe UI")
            ' El chip de la conexión, con su icono y su rótulo espaciado.
            Dim wifi = fila.Equipo.EsWifi
            Dim rotulo = If(wifi, "WI-FI", "USB")
            ' 26 units for the left padding and icon, the spaced label without its trailing
            ' spacing, and 8 units on the right.
            Dim anchoChip = 26 + Dibujo.MedirEspaciado(g, rotulo, fChip, 0.4F) - 0.4F + 8

            ' The status text keeps its natural width, capped at fin − 220 but never under 60.
            Dim anchoTexto = Math.Min(Dibujo.Medir(g, fila.Texto, fTexto), Math.Max(60, fin - 220))
            ' The model gets what is left after the status, the chip, gaps and the 40-unit start,
            ' but at least 30 units.
            Dim finModelo = Math.Max(30, fin - anchoTexto - 10 - anchoChip - 10 - 40)
            Dim anchoModelo = Math.Min(Dibujo.Medir(g, fila.Equipo.Modelo, fModelo), finModelo)
            Dibujo.Poner(g, fila.Equipo.Modelo, fModelo, tinta, 40, medio,
                anchoModelo + 1, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dim xChip = 40 + anchoModelo + 10
            Dim fondoChip = If(wifi, Dibujo.AzulClaro, Dibujo.NeutroFondo)
            Dim tintaChip = If(wifi, Dibujo.AzulTinta, Color.FromArgb(&H4C, &H54, &H59))
            Dibujo.Caja(g, New RectangleF(xChip, medio - 10, anchoChip, 20),
                fondoChip, fondoChip, 5)
            Icono(g, If(wifi, Simbolo.Wifi, Simbolo.Usb), xChip + 7, medio - 6.5F, 13, tintaChip)
            Dibujo.Espaciado(g, rotulo, fChip, tintaChip, xChip + 26, medio, 0.4F)

            ' Starting at fin minus its width aligns the status text to the right end.
            Dibujo.Poner(g, fila.Texto, fTexto, Dibujo.Tinta3, fin - anchoTexto, medio,
                anchoTexto + 1, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            If raya Then
                Using linea As New Pen(Dibujo.LineaDato)
                    g.DrawLine(linea, 0, y + AltoFila - 0.5F, ancho, y + AltoFila - 0.5F)
                End Using
            End If
        End Sub
    End Class

End Class
