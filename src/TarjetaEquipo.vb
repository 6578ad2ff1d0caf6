Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
'''     Tarjeta de un equipo: la imagen del equipo va a la izquierda y la
'''     información a la derecha. La tarjeta crece de alto (Alto / AltoConBanda)
'''     cuando hace falta la banda del aviso de depuración.
''' </summary>
Public Class TarjetaEquipo
    Inherits Control

    ''' <summary>Alto de una tarjeta normal.</summary>
    Public Const Alto As Integer = 164

    ''' <summary>Alto de una tarjeta con la banda del aviso de depuración.</summary>
    Public Const AltoConBanda As Integer = 194
    ''' <summary>
    ''' Fixed width, next to the two heights. OnPaint subtracts Hueco from the control's width, so
    ''' at this width and a scale of 1 the card face is 560 wide.
    ''' </summary>
    Public Const Ancho As Integer = 574

    ''' <summary>Separación entre una tarjeta y la contigua.</summary>
    Private Const Hueco As Integer = 14

    ''' <summary>
    '''     Alto de la tarjeta para el equipo: más alta cuando hay que desbloquear
    '''     el móvil y tocar Permitir, para que quepa la banda del aviso.
    ''' </summary>
    Public Shared Function AltoDe(unEquipo As Equipo) As Integer
        ' With no device, the card keeps the normal height. Only the state string "unauthorized"
        ' adds the 30 units that the bottom band takes (164 + 30 = 194).
        If unEquipo Is Nothing Then Return Alto
        If unEquipo.Estado = "unauthorized" Then Return AltoConBanda
        Return Alto
    End Function
    ''' <summary>
    ''' The card performs none of these actions itself. Clicks raise PedirAyuda, PedirVer and
    ''' PedirActualizar. The options menu raises the others, and the host handles all of them.
    ''' </summary>
    Public Event PedirActualizar As EventHandler
    Public Event PedirVer As EventHandler
    Public Event PedirArchivos As EventHandler
    Public Event PedirCarpeta As EventHandler
    Public Event PedirInstalar As EventHandler
    Public Event PedirPreparar As EventHandler
    Public Event PedirWifi As EventHandler
    Public Event PedirQuitarWifi As EventHandler
    Public Event PedirAyuda As EventHandler

    ''' <summary>
    ''' Device drawn by OnPaint. When it is Nothing, the card paints an empty outlined card and
    ''' ZonaVer and ZonaOpciones ignore clicks.
    ''' </summary>
    Private _equipo As Equipo
    Private _franja As Integer = 32
    ''' <summary>
    ''' Tooltip shared by every hover message. It is disposed in Dispose.
    ''' </summary>
    Private ReadOnly _ayuda As New ToolTip()
    ''' <summary>
    ''' Tooltip text last set, so SetToolTip runs only when the text changes and not on every mouse
    ''' move.
    ''' </summary>
    Private _aviso As String = ""
    ''' <summary>
    ''' Current options menu. It is rebuilt on each open, and the previous one is disposed first.
    ''' </summary>
    Private _opciones As ContextMenuStrip
    ''' <summary>
    ''' Area of the "¿Cómo?" link in pixels, written by OnPaint. It is Empty whenever the band is
    ''' not drawn, so clicks and the hand cursor stop matching it.
    ''' </summary>
    Private _zonaAyuda As RectangleF

    Public Sub New()
        ' Double-buffered user painting with a repaint on resize, so the whole card is drawn in
        ' OnPaint without flicker.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
    End Sub

    ''' <summary>Alto de la cinta azul en lo alto de la tarjeta.</summary>
    <DefaultValue(32)>
    Public Property Franja As Integer
        Get
            Return _franja
        End Get
        Set(value As Integer)
            ' Any value is stored. OnPaint draws the strip only when it is above zero.
            _franja = value
            Invalidate()
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Equipo As Equipo
        Get
            Return _equipo
        End Get
    End Property

    Public Sub Mostrar(unEquipo As Equipo)
        ' Passing Nothing clears the card back to its empty outline.
        _equipo = unEquipo
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Dibujo.Fondo)
        Dim esc = Dibujo.Preparar(g)
        ' Layout runs in logical units: the pixel size is divided by the scale, and the gap is
        ' removed from the right and bottom. For example, a Height of 194 at scale 1 gives h =
        ' 180.
        Dim w = Width / esc - Hueco   ' ancho de ficha, sin el hueco
        Dim h = Height / esc - Hueco

        If _franja > 0 Then
            Using pincel As New SolidBrush(Dibujo.Azul)
                ' Painted before the card, from y -1 across the full width. The white face then
                ' covers it, so it shows only in the rounded corners and in the right gap.
                g.FillRectangle(pincel, 0, -1, Width / esc, _franja + 1)
            End Using
        End If

        ' Inset by half a unit and shrunk by one, so the outline drawn on this path stays inside
        ' the face. The corner radius is 12.
        Using ficha = Dibujo.Redondeado(New RectangleF(0.5F, 0.5F, w - 1, h - 1), 12)
            Using relleno As New SolidBrush(Color.White)
                g.FillPath(relleno, ficha)
            End Using

            ' Reset on every paint, so the help area exists only while the current device still
            ' needs authorization.
            _zonaAyuda = RectangleF.Empty
            If _equipo Is Nothing Then
                Using marco As New Pen(Dibujo.LineaFicha)
                    g.DrawPath(marco, ficha)
                End Using
                Return
            End If

            Dim preparado = _equipo.Listo
            Dim wifi = _equipo.EsWifi
            Dim sinAutorizar = _equipo.Estado = "unauthorized"

            ' Si falta autorizar, la razón y cómo desbloquearlo van en la banda
            ' del pie, dentro de la tarjeta.
            Dim basePie = h - 30
            If sinAutorizar Then
                ' Clipping to the rounded path makes the band's fill follow the bottom corners.
                ' Restore removes the clip before anything else is drawn.
                Dim estado = g.Save()
                g.SetClip(ficha)
                Using tinta As New SolidBrush(Color.FromArgb(255, 248, 234))
                    g.FillRectangle(tinta, 1, basePie, w - 2, h - 1 - basePie)
                End Using
                g.Restore(estado)
                Using marco As New Pen(Colores.AmbarBorde)
                    g.DrawLine(marco, 1, basePie, w - 1, basePie)
                End Using
                Dibujo.Pintar(g, Simbolo.Alerta, 16, basePie + 7, Dibujo.AmbarTinta)
                Dibujo.Escribir(g, "Desbloquee el equipo y toque Permitir en el aviso de depuración USB.", 12.5F,
                                FontStyle.Regular, Color.FromArgb(107, 67, 0),
                                New RectangleF(38, basePie, w - 38 - 74, 30), StringAlignment.Near)
                Dibujo.Escribir(g, "¿Cómo?", 12.5F, FontStyle.Bold, Dibujo.AmbarTinta,
                                New RectangleF(w - 66, basePie, 50, 30), StringAlignment.Far)
                ' Scaled back to pixels because OnMouseClick and OnMouseMove compare raw mouse
                ' coordinates against it.
                _zonaAyuda = New RectangleF((w - 66) * esc, basePie * esc, 50 * esc, 30 * esc)
            End If

            ' 1. Identidad: la imagen del equipo.
            Dim fondoIcono = If(preparado, Dibujo.AzulClaro, Dibujo.NeutroFondo)
            Dibujo.Caja(g, New RectangleF(16, 14, 42, 42), fondoIcono, fondoIcono, 10)
            Dibujo.Pintar(g, Simbolo.Telefono, 25, 23, If(preparado, Dibujo.Azul, Color.FromArgb(138, 145, 151)))

            ' 2. Estado y acciones, a la derecha.
            Dim masRect As RectangleF = New RectangleF(w - 50, 18, 34, 34)
            Dim verRect As RectangleF = New RectangleF(w - 124, 18, 68, 34)
            Dim actRect As RectangleF = New RectangleF(w - 164, 18, 34, 34)

            ' Readiness overrides the fallback label. A ready device reads "En línea" when remote
            ' and "Conectado" otherwise.
            Dim textoEstado = If(sinAutorizar, "Falta autorizar", "Sin conexión")
            Dim remoto = _equipo.EsRemoto
            If preparado Then
                textoEstado = If(remoto, "En línea", "Conectado")
            End If

            ' Measured at the same size and bold weight used to write the label, so the pill fits
            ' the text exactly. The pill adds 26 units: the dot starts 9 in, the text starts 20
            ' in, and 6 remain after it. Example: a label 80 wide gives a pill 106 wide that ends
            ' 6 left of the refresh button.
            Dim anchoEstado As Single = Dibujo.Medir(g, textoEstado, Dibujo.Fuente(12.5F, 700, "Segoe UI"))
            Dim pildora As RectangleF = New RectangleF(actRect.X - 6 - (anchoEstado + 26), 23, anchoEstado + 26, 24)

            Dim estFondo As Color
            Dim estPunto As Color
            If preparado Then
                estFondo = Dibujo.VerdeFondo
                estPunto = Dibujo.VerdeTinta
            ElseIf sinAutorizar Then
                estFondo = Dibujo.AmbarFondo
                estPunto = Dibujo.AmbarTinta
            Else
                estFondo = Dibujo.NeutroFondo
                estPunto = Colores.Neutro
            End If

            Dibujo.Caja(g, pildora, estFondo, estFondo, 12)
            Using punto As New SolidBrush(estPunto)
                g.FillEllipse(punto, pildora.X + 9, pildora.Y + 8.5F, 7, 7)
            End Using
            Dibujo.Escribir(g, textoEstado, 12.5F, FontStyle.Bold, estPunto,
                            New RectangleF(pildora.X + 20, pildora.Y, pildora.Width - 20, pildora.Height),
                            StringAlignment.Near)

            Dibujo.Pintar(g, Simbolo.Actualizar, actRect.X + 5, actRect.Y + 5, Dibujo.Tinta2)

            Dim verFondo = If(preparado, Dibujo.Azul, Color.FromArgb(238, 241, 243))
            Dim verBorde = If(preparado, Dibujo.Azul, Color.FromArgb(225, 230, 233))
            Dibujo.Caja(g, verRect, verFondo, verBorde, 8)
            Dim verTinta = If(preparado, Color.White, Color.FromArgb(154, 165, 171))
            Using triangulo As New SolidBrush(verTinta)
                ' A play triangle 9 wide and 10 tall, centred on y 35, which is the vertical
                ' middle of the Ver button (18 + 34/2).
                g.FillPolygon(triangulo, New PointF() {New PointF(verRect.X + 15, 30),
                                                       New PointF(verRect.X + 24, 35),
                                                       New PointF(verRect.X + 15, 40)})
            End Using
            Dibujo.Escribir(g, "Ver", 13.5F, FontStyle.Bold, verTinta,
                            New RectangleF(verRect.X + 30, verRect.Y, 34, verRect.Height),
                            StringAlignment.Near)

            Dibujo.Caja(g, masRect, Color.White, Dibujo.BordeBoton, 8)
            Dibujo.Pintar(g, Simbolo.Mas, masRect.X + 5, masRect.Y + 5, Dibujo.Tinta2)

            ' 3. Nombre y alcance: el nombre a la izquierda del alcance; el
            '    alcance manda y el nombre se adapta si el marco se encoge.
            Dim xNombre As Single = 70
            ' The name and the scope badge share the space between x 70 and 12 units before the
            ' pill. Example: w = 560, refresh at 396, pill 106 wide → pill X 284 → sitioNombre
            ' 202. A 40-wide badge leaves at most 154 for the name.
            Dim sitioNombre As Single = pildora.X - 12 - xNombre
            Dim textoAlcance As String = If(remoto, "REMOTO", If(wifi, "WI-FI", "USB"))
            Dim fuenteAlcance = Dibujo.Fuente(11, 700, "Segoe UI")
            Dim fuenteNombre = Dibujo.Fuente(15.5F, 700, "Segoe UI")
            Dim wAlcance As Single = Dibujo.Medir(g, textoAlcance, fuenteAlcance) + 10
            ' The name shrinks to fit, never below zero. The badge always keeps its full measured
            ' width plus 10.
            Dim wNombre As Single = Math.Max(0, Math.Min(Dibujo.Medir(g, _equipo.Nombre, fuenteNombre), sitioNombre - wAlcance - 8))
            Dibujo.Escribir(g, _equipo.Nombre, 15.5F, FontStyle.Bold, If(preparado, Dibujo.TintaFuerte, Dibujo.Tinta2),
            New RectangleF(xNombre, 14, wNombre, 22), StringAlignment.Near)

            ' The badge is placed right after the name's clamped width, so a shortened name pulls
            ' the badge left with it.
            Dim alcance As RectangleF = New RectangleF(xNombre + wNombre + 6, 15, wAlcance, 20)
            Dim alcFondo = If(wifi, Dibujo.AzulClaro, Dibujo.NeutroFondo)
            Dim alcTinta = If(wifi, Dibujo.AzulTinta, Color.FromArgb(76, 84, 89))
            ' Remote takes priority over Wi-Fi for the badge, matching the text chosen for
            ' textoAlcance.
            If remoto Then
                alcFondo = Color.FromArgb(238, 241, 225)
                alcTinta = Color.FromArgb(108, 122, 51)
            End If
            Dibujo.Caja(g, alcance, alcFondo, alcFondo, 5)
            Dibujo.Escribir(g, textoAlcance, 11, FontStyle.Bold, alcTinta, alcance, StringAlignment.Center)

            Dim detalleSerie = "Serie " & _equipo.Serie & If(_equipo.TambienWifi <> "", " · también por Wi-Fi", "")
            ' For Wi-Fi, only the part of Serie before the first colon is shown. The remote line,
            ' assigned after it, replaces both earlier texts.
            If wifi Then detalleSerie = _equipo.Serie.Split(":"c)(0) & " · sin cable"
            If remoto Then detalleSerie = If(_equipo.Modelo = "", "", _equipo.Modelo & " · ") & "por internet"
            Dibujo.Escribir(g, detalleSerie, 12.5F, FontStyle.Regular, Dibujo.Tinta3, New RectangleF(xNombre, 37, Math.Max(0, sitioNombre), 18), StringAlignment.Near)

            ' 4. Grilla de datos: cuatro columnas; si falta autorizar, termina
            '    sobre la banda del pie.
            Dim baseGrilla = If(sinAutorizar, basePie, h)
            Using linea As New Pen(Dibujo.LineaDato)
                g.DrawLine(linea, 1, 68, w - 1, 68)
                ' The first column takes 1.25 of 4.25 parts and the other three split the rest
                ' equally. At w = 560 the widths are about 164.7 and 131.8, so the dividers fall
                ' near 164.7, 296.5 and 428.2.
                Dim anchoPrimera = w * 1.25F / 4.25F
                Dim anchoColumna = (w - anchoPrimera) / 3
                For i = 0 To 2
                    g.DrawLine(linea, anchoPrimera + anchoColumna * i, 69, anchoPrimera + anchoColumna * i, baseGrilla - 1)
                Next
                ' Android values stay blank until the device is ready, and Dato then shows a dash.
                Dato(g, 0, anchoPrimera, "Android", If(preparado, _equipo.Android, ""), If(preparado, _equipo.Compilacion, ""), False)
                If remoto Then
                    ' Remote devices show network name and IP directly, without the Wi-Fi checks
                    ' in PintarRed.
                    Dato(g, anchoPrimera, anchoColumna, "Red", _equipo.Red, _equipo.Ip, False)
                Else
                    PintarRed(g, anchoPrimera, anchoColumna, preparado)
                End If
                PintarEspacio(g, anchoPrimera + anchoColumna, anchoColumna, preparado)
                PintarBateria(g, anchoPrimera + anchoColumna * 2, anchoColumna, preparado)
            End Using

            Using marco As New Pen(Dibujo.LineaFicha)
                g.DrawPath(marco, ficha)
            End Using
        End Using
    End Sub

    Private Shared Sub DatoTitulo(g As Graphics, x As Single, anchoCol As Single, nombre As String)
        ' The title is written in upper case at the fixed y 76, with 16 units of left inset and 30
        ' units taken from the column width.
        Dibujo.Escribir(g, nombre.ToUpperInvariant(), 11.5F, FontStyle.Bold, Dibujo.Tinta3,
                        New RectangleF(x + 16, 76, Math.Max(0, anchoCol - 30), 16), StringAlignment.Near)
    End Sub

    Private Shared Sub Dato(g As Graphics, x As Single, anchoCol As Single, nombre As String,
                            valor As String, detalle As String, alerta As Boolean)
        ' Only X and Width of this rectangle are used. Each line uses its own fixed y: 93 for the
        ' value and 117 for the detail.
        Dim caja As New RectangleF(x + 16, 0, Math.Max(0, anchoCol - 30), 0)
        DatoTitulo(g, x, anchoCol, nombre)
        ' An empty value or "-" appears as a gray em dash. The detail line is still written, so
        ' callers pass "" to leave it blank.
        If valor = "" OrElse valor = "-" Then
            Dibujo.Escribir(g, "—", 15, FontStyle.Regular, Color.FromArgb(169, 179, 185),
            New RectangleF(caja.X, 93, caja.Width, 22), StringAlignment.Near)
        Else
            Dibujo.Escribir(g, valor, 15, FontStyle.Bold, If(alerta, Dibujo.AmbarTinta, Dibujo.TintaFuerte),
                            New RectangleF(caja.X, 93, caja.Width, 22), StringAlignment.Near)
        End If
        ' The alert flag colours both the value and the detail amber.
        Dibujo.Escribir(g, detalle, 12, FontStyle.Regular, If(alerta, Dibujo.AmbarTinta, Dibujo.Tinta3),
                        New RectangleF(caja.X, 117, caja.Width, 17), StringAlignment.Near)
    End Sub

    Private Sub PintarRed(g As Graphics, x As Single, anchoCol As Single, listo As Boolean)
        ' The checks run in order: not ready → dash; no IP → amber "Sin red"; IP but no network
        ' name → the IP as the value; otherwise the name with the IP below it.
        If Not listo Then
            Dato(g, x, anchoCol, "Red Wi-Fi", "-", "", False)
        ElseIf _equipo.Ip = "" Then
            Dato(g, x, anchoCol, "Red Wi-Fi", "Sin red", "Revisar Wi-Fi", True)
        ElseIf _equipo.Red = "" Then
            Dato(g, x, anchoCol, "Red Wi-Fi", _equipo.Ip, "", False)
        Else
            Dato(g, x, anchoCol, "Red Wi-Fi", _equipo.Red, _equipo.Ip, False)
        End If
    End Sub

    Private Sub PintarEspacio(g As Graphics, x As Single, anchoCol As Single, listo As Boolean)
        ' A negative free-bytes value is treated as unknown and shows a dash.
        If Not listo OrElse _equipo.BytesLibres < 0 Then
            Dato(g, x, anchoCol, "Espacio libre", "-", "", False)
            Return
        End If
        Dim libre = _equipo.BytesLibres
        ' Space counts as nearly full below 1073741824 free bytes or below a twentieth of the
        ' total. Example: 3.0 GB free of 64 GB is under 3.2 GB, so it shows amber with "Casi
        ' lleno" and no bar.
        Dim casiLleno = libre < 1073741824 OrElse libre < _equipo.BytesTotales / 20
        Dim caja As New RectangleF(x + 16, 0, Math.Max(0, anchoCol - 30), 0)
        DatoTitulo(g, x, anchoCol, "Espacio libre")
        ' Dividing by 1073741824 gives the value shown with "GB", for example 34359738368 bytes →
        ' "32.0 GB".
        Dibujo.Escribir(g, (libre / 1073741824).ToString("0.0") & " GB", 15, FontStyle.Bold,
        If(casiLleno, Dibujo.AmbarTinta, Dibujo.TintaFuerte),
            New RectangleF(caja.X, 93, caja.Width, 22), StringAlignment.Near)
        If casiLleno Then
            Dibujo.Escribir(g, "Casi lleno", 12, FontStyle.Regular, Dibujo.AmbarTinta,
                            New RectangleF(caja.X, 117, caja.Width, 17), StringAlignment.Near)
            Return
        End If
        ' Una barra discreta con la parte ocupada.
        Dim pista As New RectangleF(caja.X, 124, Math.Max(8, caja.Width - 16), 5)
        Dibujo.Caja(g, pista, Color.FromArgb(230, 236, 239), Color.FromArgb(230, 236, 239), 2.5F)
        Dim ocupado As Single = 0
        If _equipo.BytesTotales > 0 Then
            ' The used fraction is (total − free) / total. Example: 32 GB free of 128 GB gives
            ' 0.75. It stays 0 when the total is unknown or zero, and is clamped to 0–1.
            ocupado = CSng((_equipo.BytesTotales - libre) / _equipo.BytesTotales)
        End If
        ocupado = Math.Max(0, Math.Min(1, ocupado))
        ' A fill of 2% or less is not drawn. A larger fill is at least 3 units wide so the rounded
        ' ends stay visible.
        If ocupado > 0.02F Then
            Dim relleno As New RectangleF(pista.X, pista.Y, Math.Max(3, pista.Width * ocupado), pista.Height)
            Dibujo.Caja(g, relleno, Dibujo.Azul, Dibujo.Azul, 2.5F)
        End If
    End Sub

    Private Sub PintarBateria(g As Graphics, x As Single, anchoCol As Single, listo As Boolean)
        If Not listo Then
            Dato(g, x, anchoCol, "Batería", "-", "", False)
            Return
        End If
        ' Low battery needs a known level (0 or more) of at most 20 and no charging. A negative
        ' level never counts as low.
        Dim poca = _equipo.NivelBateria >= 0 AndAlso _equipo.NivelBateria <= 20 AndAlso Not _equipo.Cargando
        Dato(g, x, anchoCol, "Batería", _equipo.Bateria,
             If(_equipo.Cargando, "Cargando", If(poca, "Poner a cargar", "Sin cargar")), poca)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button <> MouseButtons.Left Then Return
        ' The zones are tested in this order, so the help link wins if areas overlap. Only left
        ' clicks count. Ver needs a ready device and options need a device, but refresh needs
        ' neither.
        If _zonaAyuda.Contains(e.X, e.Y) Then
            RaiseEvent PedirAyuda(Me, EventArgs.Empty)
        ElseIf ZonaVer(e.Location) Then
            RaiseEvent PedirVer(Me, EventArgs.Empty)
        ElseIf ZonaOpciones(e.Location) Then
            MostrarOpciones()
        ElseIf ZonaActualizar(e.Location) Then
            RaiseEvent PedirActualizar(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim sobreMas = ZonaOpciones(e.Location)
        Dim aviso = ""
        Dim esc = Dpi / 96.0!
        If sobreMas Then
            aviso = "Más opciones"
        ElseIf _equipo IsNot Nothing AndAlso _equipo.Listo AndAlso _equipo.Compilacion <> "" AndAlso
               e.X <= (Width - Hueco * esc) * 1.25F / 4.25F AndAlso e.Y >= 68 * esc AndAlso e.Y <= 150 * esc Then
            aviso = "Compilación " & _equipo.Compilacion
        End If
        If aviso <> _aviso Then
            _aviso = aviso
            _ayuda.SetToolTip(Me, aviso)
        End If
        ' The hand cursor appears over every area that OnMouseClick acts on.
        Cursor = If(sobreMas OrElse ZonaVer(e.Location) OrElse ZonaActualizar(e.Location) OrElse _zonaAyuda.Contains(e.X, e.Y), Cursors.Hand, Cursors.Default)
    End Sub

    ' Los PPP de la pantalla, leídos una vez de un Graphics como en Dibujo (Mono no tiene DeviceDpi).
    Private _dpi As Single

    Private ReadOnly Property Dpi As Single
        Get
            If _dpi = 0 Then
                Using g = CreateGraphics()
                    _dpi = g.DpiX
                End Using
            End If
            Return _dpi
        End Get
    End Property

    Private ReadOnly Property Derecha As Single
        Get
            ' Right edge of the card face in pixels, the pixel counterpart of w in OnPaint.
            Return Width - (Hueco * Dpi) / 96.0!
        End Get
    End Property

    Private Function ZonaActualizar(punto As Point) As Boolean
        Dim p = Dpi / 96.0!
        ' Matches actRect in OnPaint: 164 to 130 units from the right edge and rows 18–52, scaled
        ' by Dpi / 96.
        Return punto.X >= Derecha - 164 * p AndAlso punto.X <= Derecha - 130 * p AndAlso
               punto.Y >= 18 * p AndAlso punto.Y <= 52 * p
    End Function

    Private Function ZonaVer(punto As Point) As Boolean
        Dim p = Dpi / 96.0!
        ' Matches verRect (from 124 to 56 units from the right edge), but only for a ready device.
        Return _equipo IsNot Nothing AndAlso _equipo.Listo AndAlso
               punto.X >= Derecha - 124 * p AndAlso punto.X <= Derecha - 56 * p AndAlso
               punto.Y >= 18 * p AndAlso punto.Y <= 52 * p
    End Function

    Private Sub MostrarOpciones()
        ' Reached only through ZonaOpciones, which requires a device, so _equipo is set here. The
        ' previous menu is disposed because each opening builds a new one.
        _opciones?.Dispose()
        Dim esc As Single = 1.0F
        Using g = CreateGraphics()
            ' The menu uses the DPI of a Graphics created on the control to scale its padding,
            ' separator height and position.
            esc = g.DpiX / 96.0!
        End Using
        _opciones = New ContextMenuStrip With {.Renderer = New MenuClaro(), .Font = Font,
            .Padding = New Padding(6), .DropShadowEnabled = True}
        Dim abrir = MenuClaro.Opcion("Abrir carpeta en la PC", Simbolo.CarpetaRedonda, Dibujo.Azul,
                              Sub(o As Object, a As EventArgs) RaiseEvent PedirCarpeta(Me, EventArgs.Empty))
        abrir.Tag = "Capturas, videos y reportes de este equipo"
        ' The label is measured against the width of the note text, plus 8 units scaled. The same
        ' string is also stored in Tag.
        Dim anchoNota = MenuClaro.AnchoNota("Capturas, videos y reportes de este equipo") + CInt(8 * esc)
        ' Ensanchar: rellena el texto con espacios hasta el ancho de la nota.
        ' Mono leaves trailing spaces out of the measure; the text never needs more characters than pixels.
        While TextRenderer.MeasureText(abrir.Text, _opciones.Font).Width < anchoNota AndAlso abrir.Text.Length < anchoNota
            abrir.Text &= " "
        End While
        abrir.Padding = New Padding(0, CInt(8 * esc), 0, CInt(26 * esc))
        _opciones.Items.Add(abrir)
        _opciones.Items.Add(New ToolStripSeparator With {.AutoSize = False, .Height = CInt(11 * esc)})
        Dim archivos = MenuClaro.Opcion("Archivos del equipo…", Simbolo.Carpeta, Dibujo.Azul,
                              Sub(o As Object, a As EventArgs) RaiseEvent PedirArchivos(Me, EventArgs.Empty))
        ' Files and APK installs stay visible but disabled until the device is ready.
        archivos.Enabled = _equipo.Listo
        _opciones.Items.Add(archivos)
        Dim instalar = MenuClaro.Opcion("Instalar APK…", Simbolo.Paquete, Dibujo.Azul,
                              Sub(o As Object, a As EventArgs) RaiseEvent PedirInstalar(Me, EventArgs.Empty))
        instalar.Enabled = _equipo.Listo
        _opciones.Items.Add(instalar)
        ' El par Wi-Fi bascula: desconectar si ya hay Wi-Fi, conectar si no.
        If Not _equipo.EsRemoto Then
            ' A device already on Wi-Fi, or also reachable by Wi-Fi, gets only the disconnect
            ' entry, and that entry is always enabled. Remote devices get neither Wi-Fi entry nor
            ' the prepare entry.
            If _equipo.EsWifi OrElse _equipo.TambienWifi <> "" Then
                Dim quitarWifi = MenuClaro.Opcion("Desconectar Wi-Fi", Simbolo.Wifi, Dibujo.Azul,
                                      Sub(o As Object, a As EventArgs) RaiseEvent PedirQuitarWifi(Me, EventArgs.Empty))
                _opciones.Items.Add(quitarWifi)
            Else
                Dim wifi = MenuClaro.Opcion("Conectar por Wi-Fi", Simbolo.Wifi, Dibujo.Azul,
                                      Sub(o As Object, a As EventArgs) RaiseEvent PedirWifi(Me, EventArgs.Empty))
                wifi.Enabled = _equipo.Listo
                _opciones.Items.Add(wifi)
            End If
        End If
        If Not _equipo.EsRemoto Then
            Dim preparar = MenuClaro.Opcion("Preparar para soporte remoto", Simbolo.Ajustes, Dibujo.Azul,
                                  Sub(o As Object, a As EventArgs) RaiseEvent PedirPreparar(Me, EventArgs.Empty))
            preparar.Enabled = _equipo.Listo
            _opciones.Items.Add(preparar)
        End If
        MenuClaro.AjustarAnchos(_opciones)
        ' Redondear runs on Opened, after the menu has been shown and sized.
        AddHandler _opciones.Opened, Sub(o As Object, a As EventArgs) MenuClaro.Redondear(_opciones)
        ' Anchored at the right edge of the "+" button, just below it. BelowLeft makes the menu
        ' extend leftward from that point.
        _opciones.Show(Me, New Point(CInt(Derecha - 16 * esc), CInt(56 * esc)), ToolStripDropDownDirection.BelowLeft)
    End Sub

    Private Function ZonaOpciones(punto As Point) As Boolean
        Dim p = Dpi / 96.0!
        ' Matches masRect in OnPaint (from 50 to 16 units from the right edge), and only when a
        ' device is shown.
        Return _equipo IsNot Nothing AndAlso
               punto.X >= Derecha - 50 * p AndAlso punto.X <= Derecha - 16 * p AndAlso
               punto.Y >= 18 * p AndAlso punto.Y <= 52 * p
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Releases the last options menu and the tooltip that this card created.
            _opciones?.Dispose()
            _ayuda.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
