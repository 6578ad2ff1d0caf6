''' <summary>
''' Campo de texto de la app. No deja ver el borde recto que trae la caja de Windows: la muestra
''' sin borde dentro de un marco propio, con el mismo anillo azul del portal al enfocarla. Lo
''' pintamos nosotros porque nace con el estilo de la marca, no con el que le pone el sistema.
''' </summary>
Public Class CampoTexto
    Inherits Control

    ''' <summary>Anillo azul al enfocar: el marco de caja del portal.</summary>
    Public Const Anillo As Single = 3

    Private _caja As TextBoxBase
    Private _multilinea As Boolean
    Private _mono As Boolean
    Private _desplegable As Boolean

    Public Event Desplegar As EventHandler

    Private Declare Function SendMessage Lib "user32.dll" (
        ventana As IntPtr, mensaje As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageW" (
        ventana As IntPtr, mensaje As Integer, wParam As IntPtr, ByRef formato As PARAFORMAT2) As IntPtr

    ''' <summary>
    ''' La caja de varias líneas: un RichTextBox con interlineado fijo, ajuste de línea y sólo el
    ''' scroll vertical, con su propio menú claro y que siempre pega como texto plano.
    ''' </summary>
    Private Class CajaLarga
        Inherits RichTextBox

        ''' <summary>
        ''' EM_SETPARAFORMAT acts on the paragraphs in the current selection, which is why Espaciar
        ''' selects all the text before sending it.
        ''' </summary>
        Private Const EM_SETPARAFORMAT As Integer = &H447
        ''' <summary>
        ''' With PFM_LINESPACING as the only bit in dwMask, the control reads only dyLineSpacing and
        ''' bLineSpacingRule and ignores every other field of the struct.
        ''' </summary>
        Private Const PFM_LINESPACING As Integer = &H100
        'salto sencillo en cuadros
        Private Const Interlineado As Integer = 294

        ''' <summary>El mismo menú claro de la barra y del Bloc, también para lo que se escribe.</summary>
        Public Sub New()
            Multiline = True
            ' With AcceptsTab off, Tab moves focus to the next control instead of inserting a tab
            ' character.
            AcceptsTab = False
            DetectUrls = False
            ScrollBars = RichTextBoxScrollBars.Vertical
            WordWrap = True

            ' The items are kept in locals so the Opening handler can set their Enabled state each
            ' time the menu opens.
            Dim mCortar, mCopiar, mPegar As ToolStripItem
            Dim mUndo As ToolStripItem
            Dim menu = New ContextMenuStrip With {
                .Renderer = New MenuClaro,
                .Font = New Font("Segoe UI", 10.0F),
                .Padding = New Padding(6),
                .ShowImageMargin = False
            }
            mUndo = menu.Items.Add("Deshacer", Nothing, Sub() Undo())
            menu.Items.Add(New ToolStripSeparator)
            mCortar = menu.Items.Add("Cortar", Nothing, Sub() Cut())
            mCopiar = menu.Items.Add("Copiar", Nothing, Sub() Copy())
            mPegar = menu.Items.Add("Pegar", Nothing, Sub() PegarTexto())
            menu.Items.Add(New ToolStripSeparator)
            menu.Items.Add("Seleccionar todo", Nothing, Sub() SelectAll())
            AddHandler menu.Opening,
                Sub()
                    ' The states are computed again on every opening: Undo needs something to
                    ' undo, Cut and Copy need a selection, and Paste needs text on the clipboard.
                    mUndo.Enabled = CanUndo
                    mCortar.Enabled = (SelectionLength > 0)
                    mCopiar.Enabled = (SelectionLength > 0)
                    mPegar.Enabled = Clipboard.ContainsText
                End Sub
            ' Redondear runs on Opened, once the menu window is on screen.
            AddHandler menu.Opened, Sub() MenuClaro.Redondear(menu)
            ' The menu belongs to this box and is disposed with it, so when CrearCaja disposes an
            ' old box, that box's menu goes too.
            AddHandler Disposed, Sub() menu.Dispose()
            ContextMenuStrip = menu
        End Sub

        ''' <summary>El formato sólo se puede aplicar con identificador: al crearlo se aplica el interlineado.</summary>
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            ' The base call comes first so the handle exists and HandleCreated listeners have run
            ' before the formatting message is sent.
            MyBase.OnHandleCreated(e)
            Espaciar()
        End Sub

        ''' <summary>
        ''' Aplica el interlineado fijo a todo el texto y deja la selección como estaba.
        ''' </summary>
        Public Sub Espaciar()
            ' Before the handle exists there is nothing to send the message to, and
            ' OnHandleCreated calls this again once it does, so early calls lose nothing.
            If Not IsHandleCreated Then Return
            ' Example: a caret at 12 with 5 characters selected is saved as (12, 5), everything is
            ' selected for the message, and then (12, 5) is restored.
            Dim pos = SelectionStart, r = SelectionLength
            Me.Select(0, TextLength)
            Dim pf As PARAFORMAT2
            ' Zeroing the whole struct leaves at zero every field that the mask does not name.
            pf = Nothing
            pf.dwMask = PFM_LINESPACING
            pf.bLineSpacingRule = 4 'interlineado en veinteavos de punto
            pf.dyLineSpacing = Interlineado
            ' The marshaler copies exactly 32 entries for this field, matching SizeConst, so the
            ' array is given that length.
            pf.rgxTabs = New Integer(31) {}
            ' cbSize is taken last, from the marshaled size; that size is how the control tells a
            ' PARAFORMAT2 from the smaller PARAFORMAT.
            pf.cbSize = Runtime.InteropServices.Marshal.SizeOf(pf)
            ' Without user32 (Mono) the call throws, and the box keeps its line spacing.
            Try
                SendMessage(Handle, EM_SETPARAFORMAT, IntPtr.Zero, pf)
            Catch ex As Exception
            End Try
            Me.Select(pos, r)
        End Sub

        ''' <summary>
        ''' Pega sólo el texto del portapapeles, sin el formato que traiga de otra parte.
        ''' </summary>
        Private Sub PegarTexto()
            ' Assigning SelectedText replaces the selection, or inserts at the caret, with the
            ' clipboard's plain text, so formatting from the source never enters the box.
            If Clipboard.ContainsText Then SelectedText = Clipboard.GetText
        End Sub

        ''' <summary>
        ''' Con Control sólo deja pasar los atajos de edición y de movimiento; lo que se pega entra
        ''' siempre como texto plano.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Ctrl together with Alt is left out because that is also how AltGr characters arrive,
            ' and those must still reach the box.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    ' Deleting, moving, select all, copy, cut, redo and undo keep their default
                    ' behavior; the modifier keys are listed so that pressing Ctrl or Shift alone
                    ' is not swallowed.
                    Case Keys.Back, Keys.ShiftKey, Keys.ControlKey,
                         Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down,
                         Keys.Insert, Keys.Delete, Keys.A, Keys.C, Keys.X, Keys.Y, Keys.Z
                        MyBase.OnKeyDown(e)
                    Case Keys.V
                        PegarTexto()
                        e.Handled = True
                        e.SuppressKeyPress = True
                    ' Every other Ctrl combination is suppressed, so none of the RichTextBox's
                    ' built-in Ctrl shortcuts can act on the text.
                    Case Else
                        e.Handled = True
                        e.SuppressKeyPress = True
                End Select
            ElseIf e.Shift AndAlso e.KeyCode = Keys.Insert Then
                PegarTexto()
                e.Handled = True
                e.SuppressKeyPress = True
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub
    End Class

    Public Sub New()
        'la pintamos del todo: fondo blanco y el marco. El control no toma foco (sólo la caja
        'de adentro), no lo necesita nunca.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        BackColor = Color.White
        ' CrearCaja runs while _multilinea is still False, so every field starts with a
        ' single-line TextBox; setting Multilinea afterwards swaps it.
        CrearCaja()
    End Sub

    ''' <summary>Varias líneas (la caja larga) o una sola. Al cambiar se vuelve a crear la caja.</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property Multilinea As Boolean
        Get
            Return _multilinea
        End Get
        Set(value As Boolean)
            ' Assigning the same value returns early, so repeated sets neither rebuild the box nor
            ' add its handlers again.
            If value = _multilinea Then Exit Property
            _multilinea = value
            ' The rebuild carries the text over, but not the selection or the undo history.
            CrearCaja()
        End Set
    End Property

    ''' <summary>En letra de ancho fijo: para lo que uno debe escribir exacto (códigos, referencias).</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property Mono As Boolean
        Get
            Return _mono
        End Get
        Set(value As Boolean)
            ' The font is applied to the current box right away; CrearCaja also calls Letra, so a
            ' later rebuild keeps the setting.
            _mono = value
            Dim anterior = _caja.Font
            _caja.Font = Letra()
            anterior.Dispose()
        End Set
    End Property

    ''' <summary>
    ''' Con flechita a la derecha: el valor sale de una lista, que se pide con un clic, con F4 o
    ''' con Alt+Abajo.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property Desplegable As Boolean
        Get
            Return _desplegable
        End Get
        Set(value As Boolean)
            _desplegable = value
            ' The right inset reserves room for the arrow, so the box must be laid out again as
            ' well as repainted.
            Acomodar()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' La caja por la que se escribe.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Caja As TextBoxBase
        Get
            ' This object is replaced each time Multilinea changes, so a reference taken earlier
            ' can point to a disposed box.
            Return _caja
        End Get
    End Property

    ''' <summary>Lo que se escribe va derecho a la caja que está adentro.</summary>
    Public Overrides Property Text As String
        Get
            ' The guards cover any call that reaches Text before the constructor has run
            ' CrearCaja.
            If _caja Is Nothing Then Return ""
            Return _caja.Text
        End Get
        Set(value As String)
            If _caja Is Nothing Then Return
            _caja.Text = value
            ' Only the multi-line box needs the spacing applied to new content; TryCast gives
            ' Nothing for the single-line TextBox, and ?. then skips the call.
            TryCast(_caja, CajaLarga)?.Espaciar()
        End Set
    End Property

    ''' <summary>Manda el cursor a la caja y lo deja al final de lo escrito.</summary>
    Public Sub Enfocar()
        _caja.Focus()
        ' Starting at TextLength with zero length puts the caret after the last character with
        ' nothing selected.
        _caja.Select(_caja.TextLength, 0)
    End Sub

    Private Function Letra() As Font
        ' Each call builds a new Font of 10.125 points, in Consolas or Segoe UI depending on Mono.
        Return New Font(If(_mono, "Consolas", "Segoe UI"), 10.125!, FontStyle.Regular, GraphicsUnit.Point)
    End Function

    Private Sub CrearCaja()
        ' The old box's text is kept, so switching between one and many lines keeps what was
        ' written.
        Dim anterior = ""
        If _caja IsNot Nothing Then
            anterior = _caja.Text
            ' The old box is removed and disposed before the new one is made, so there is only
            ' ever one inner box in Controls.
            Controls.Remove(_caja)
            Dim letraAnterior = _caja.Font
            _caja.Dispose()
            letraAnterior.Dispose()
        End If
        If _multilinea Then
            _caja = New CajaLarga
        Else
            Dim t = New TextBox
            ' The margin message needs the window handle, so it is sent when the handle is
            ' created, and again if the handle is ever created anew.
            AddHandler t.HandleCreated, Sub() QuitarMargenes(t)
            _caja = t
        End If
        _caja.BorderStyle = BorderStyle.None
        _caja.BackColor = Color.White
        _caja.ForeColor = Dibujo.TintaFuerte
        _caja.Font = Letra()
        _caja.Text = anterior
        ' The frame's ring depends on whether the inner box has focus, so that box's focus changes
        ' repaint the whole field.
        AddHandler _caja.GotFocus, Sub() Invalidate()
        AddHandler _caja.LostFocus, Sub() Invalidate()
        ' The inner box's changes are raised again as this control's TextChanged, so handlers
        ' attached to CampoTexto see typing.
        AddHandler _caja.TextChanged, Sub() OnTextChanged(EventArgs.Empty)
        AddHandler _caja.KeyDown, AddressOf Caja_KeyDown
        Controls.Add(_caja)
        Acomodar()
    End Sub

    Private Sub Caja_KeyDown(sender As Object, e As KeyEventArgs)
        ' Without Desplegable, these keys reach the box unchanged.
        If Not _desplegable Then Return
        ' F4 alone, or Alt+Down, asks for the list; the key is suppressed so the box does not also
        ' act on it.
        If e.KeyCode = Keys.F4 OrElse (e.Alt AndAlso e.KeyCode = Keys.Down) Then
            e.Handled = True
            e.SuppressKeyPress = True
            RaiseEvent Desplegar(Me, EventArgs.Empty)
        End If
    End Sub

    Private Function EscalaPantalla() As Single
        Using g = CreateGraphics()
            ' For example, 120 dpi gives 1.25 and 144 dpi gives 1.5.
            Return g.DpiX / 96.0!
        End Using
    End Function

    Private Sub Acomodar()
        'la caja va dentro del marco, dejando lugar a la flechita; la de una línea, centrada en alto
        If _caja Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return
        Dim esc = EscalaPantalla()
        Dim izq = CInt(16 * esc)
        ' Example at 144 dpi: izq = 24 and der = CInt(58.5) = 58, because CInt rounds halves to
        ' even; a field 300 pixels wide then gives ancho = 218.
        Dim der = CInt((16 + If(_desplegable, 23, 0)) * esc)
        ' Math.Max keeps the width at least 1 when the control is narrower than both insets
        ' together.
        Dim ancho = Math.Max(1, Width - izq - der)
        If _multilinea Then
            Dim margen = CInt(14 * esc)
            ' The multi-line box fills the height, less 14 logical units at the top and at the
            ' bottom.
            _caja.SetBounds(izq, margen, ancho, Math.Max(1, Height - margen * 2))
        Else
            ' The single-line box keeps the height its font gives it and is centered with integer
            ' division; in a field shorter than that, its top goes negative.
            _caja.SetBounds(izq, (Height - _caja.Height) \ 2, ancho, _caja.Height)
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Acomodar()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        ' Only clicks on the frame around the inner box arrive here, because the box takes its own
        ' clicks; with Desplegable on, such a click raises Desplegar instead of focusing the box.
        If _desplegable Then
            RaiseEvent Desplegar(Me, EventArgs.Empty)
        Else
            _caja.Focus()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Color.White)
        ' Width and Height are divided by the factor Dibujo.Preparar returns, so every coordinate
        ' below is in 96-dpi units.
        Dim esc = Dibujo.Preparar(g)
        Dim w = Width / esc
        Dim h = Height / esc
        'el anillo de foco, cuando la caja de adentro tiene el foco
        Dim foco = (_caja IsNot Nothing AndAlso _caja.Focused)
        If foco Then
            ' The ring is a translucent 3-unit stroke centered 1.5 units in, so it fills the outer
            ' 3 units that the frame at 3.5 leaves free.
            Using marco = Dibujo.Redondeado(New RectangleF(1.5!, 1.5!, w - 3, h - 3), 9.5!)
                Using n = New Pen(Color.FromArgb(38, Dibujo.Azul), Anillo)
                    g.DrawPath(n, marco)
                End Using
            End Using
        End If
        ' The frame turns blue together with the ring and uses the button border color otherwise;
        ' its fill turns gray when the field is disabled.
        Dim b = If(foco, Dibujo.Azul, Dibujo.BordeBoton)
        Dibujo.Caja(g, New RectangleF(3.5!, 3.5!, w - 6 - 1, h - 6 - 1),
                    If(Enabled, Color.White, Color.FromArgb(246, 248, 249)), b, 8)
        If _desplegable Then
            ' Example with w = 300: the 15-unit arrow spans 269 to 284, ending 16 units from the
            ' right edge, and is centered on h / 2.
            DialogoClaro.PintarIcono(g, Simbolo.Abajo, w - 3 - 1 - 12 - 15, h / 2 - 7.5!, 15, Dibujo.Tinta3)
        End If
    End Sub

    ''' <summary>Las cajas simples traen de fábrica un margencito a los lados: lo quitamos para que arranquen claras.</summary>
    Private Shared Sub QuitarMargenes(caja As TextBox)
        ' This reads the handle, so it must run only once the handle exists, which the
        ' HandleCreated hook in CrearCaja ensures.
        ' Without user32 (Mono) the call throws, and the box keeps its margins.
        Try
            SendMessage(caja.Handle, 211, New IntPtr(3), IntPtr.Zero)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The sequential layout, with fields in this order and of these sizes, mirrors the native
    ''' structure; the control reads it by offset, so no field may be moved, added or retyped.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure PARAFORMAT2
        Dim cbSize As Integer, dwMask As Integer, wNumbering As Short, wReserved As Short
        Dim dxStartIndent As Integer, dxRightIndent As Integer, dxOffset As Integer
        Dim wAlignment As Short, cTabCount As Short
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)>
        Dim rgxTabs() As Integer
        Dim dySpaceBefore As Integer, dySpaceAfter As Integer, dyLineSpacing As Integer
        Dim sStyle As Short, bLineSpacingRule As Byte, bOutlineLevel As Byte
        Dim wShadingWeight As Short, wShadingStyle As Short
        Dim wNumberingStart As Short, wNumberingStyle As Short, wNumberingTab As Short
        Dim wBorderSpace As Short, wBorderWidth As Short, wBorders As Short
    End Structure

End Class

''' <summary>
''' La casilla de la app: el cuadrito lo pintamos nosotros, con el azul de la marca al marcarla y
''' la paloma en blanco, porque el del sistema no trae esos colores.
''' </summary>
Public Class Casilla
    Inherits CheckBox

    ''' <summary>El fondo sobre el que se pinta la casilla.</summary>
    Private _fondo As Color = Color.White
    ''' <summary>
    ''' This is True while the pointer is over the checkbox; it darkens a checked box and turns an
    ''' empty box's border blue.
    ''' </summary>
    Private _encima As Boolean

    Public Sub New()
        'pintamos nosotros; la mano indica que se puede marcar
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Cursor = Cursors.Hand
        ' With AutoSize off, the size comes from the caller, for example from AnchoIdeal.
        AutoSize = False
    End Sub

    ''' <summary>El color de fondo de la casilla; al cambiarlo se vuelve a pintar.</summary>
    Public Property Fondo As Color
        Get
            Return _fondo
        End Get
        Set(value As Color)
            _fondo = value
            Invalidate()
        End Set
    End Property

    Private Shared ReadOnly Property Letra As Font
        Get
            ' This is the same 13.5, weight 400 Segoe UI that Desplegable uses for its value.
            Return Dibujo.Fuente(13.5!, 400, "Segoe UI")
        End Get
    End Property

    ''' <summary>El ancho de cajita más letras ya en pixeles de la pantalla.</summary>
    Public Function AnchoIdeal() As Integer
        Using g = CreateGraphics()
            Dim esc = g.DpiX / 96.0!
            g.ScaleTransform(esc, esc)
            ' The text is measured after the scale transform, in the same 96-dpi units as OnPaint;
            ' example at 120 dpi with text 100 units wide: (27 + 100 + 4) * 1.25 = 163.75, rounded
            ' up to 164 pixels.
            Return CInt(Math.Ceiling((27 + Dibujo.Medir(g, Text, Letra) + 4) * esc))
        End Using
    End Function

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _encima = True
        MyBase.OnMouseEnter(e)
        ' The repaint makes the hover colors follow the pointer.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _encima = False
        MyBase.OnMouseLeave(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' The hand cursor shows only while the box can be clicked.
        Cursor = If(Enabled, Cursors.Hand, Cursors.Default)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(_fondo)
        Dim esc = Dibujo.Preparar(g)
        ' centro is half the height in 96-dpi units: the vertical center that the square, the check
        ' and the text all line up on.
        Dim centro As Single = Height / esc / 2.0!
        ' The square runs from centro - 8.2 to centro + 8.2, so it is centered on centro; the 0.8 offset
        ' keeps the 1.6-unit border inside the left edge.
        Dim cuadro As New RectangleF(0.8!, centro - 9 + 0.8!, 16.4!, 16.4!)
        Dim relleno, trazo As Color
        If Not Enabled Then
            ' When disabled, a checked box is solid gray with a border of the same color, and an
            ' unchecked one is pale with a gray border.
            relleno = If(Checked, Color.FromArgb(165, 175, 181), Color.FromArgb(238, 241, 243))
            trazo = If(Checked, relleno, Dibujo.BordeBoton)
        ElseIf Checked Then
            'lo prendido se queda fuerte, para que se vea que se marcó la cajita.
            relleno = If(_encima, Dibujo.AzulTinta, Dibujo.Azul)
            trazo = relleno
        Else
            relleno = Color.White
            ' An unchecked box turns its border blue on hover.
            trazo = If(_encima, Dibujo.Azul, Color.FromArgb(169, 181, 188))
        End If
        Using marco = Dibujo.Redondeado(cuadro, 3.2!)
            Using cepillo = New SolidBrush(relleno), lapiz = New Pen(trazo, 1.6!)
                g.FillPath(cepillo, marco)
                g.DrawPath(lapiz, marco)
            End Using
        End Using
        'con teclado, le ponemos el anillo azul de siempre.
        If Focused AndAlso ShowFocusCues Then
            ' The ring is 20 by 21 units and starts one unit left of the square, so it surrounds
            ' the 16.4-unit box with a small gap.
            Using marco = Dibujo.Redondeado(New RectangleF(-1, centro - 10.5!, 20, 21), 5)
                Using pluma = New Pen(Color.FromArgb(110, Dibujo.Azul), 1.5!)
                    g.DrawPath(pluma, marco)
                End Using
            End Using
        End If
        'la paloma en blanco, trazada: es a prueba de escalas, en cualquier pantalla luce igual.
        If Checked Then
            ' The check is designed on a 24-unit grid and scaled by 13/24, so the pen is 3 *
            ' 13/24, about 1.63 units wide.
            Dim esp = 13 / 24.0!
            Dim x! = 2.5!, y! = centro - 6.5!
            Using paloma = New Pen(Color.White, 3 * esp)
                paloma.StartCap = Drawing2D.LineCap.Round
                paloma.EndCap = Drawing2D.LineCap.Round
                paloma.LineJoin = Drawing2D.LineJoin.Round
                ' Example: the first point is at x = 2.5 + 20 * 13/24, about 13.33, and y = centro -
                ' 3.25; the stroke runs down-left to the corner near centro + 2.71 and back up to
                ' the short end at centro.
                g.DrawLines(paloma, New PointF() {New PointF(x + 20 * esp, y + 6 * esp),
                                                  New PointF(x + 9 * esp, y + 17 * esp),
                                                  New PointF(x + 4 * esp, y + 12 * esp)})
            End Using
        End If
        ' The text starts at 27 units, just past the square and its gap, and is cut with an
        ' ellipsis when it is wider than the rest of the control.
        Dibujo.Poner(g, Text, Letra, If(Enabled, Dibujo.TintaFuerte, Dibujo.Tinta3),
                     27, centro, Width / esc - 27, StringAlignment.Near, StringTrimming.EllipsisCharacter)
    End Sub

End Class

''' <summary>El campo desplegable: una cajita con su flechita hacia abajo, a la derecha. En ella no
''' se escribe: el valor se elige de la lista, que muestra un texto y guarda un valor aparte.
''' </summary>
Public Class Desplegable
    Inherits Control

    ''' <summary>
    ''' _textos and _valores run in parallel: the same index holds an option's shown text and its
    ''' stored value, and every change adds to or clears both lists.
    ''' </summary>
    Private ReadOnly _textos As New List(Of String)
    Private ReadOnly _valores As New List(Of String)
    ''' <summary>
    ''' -1 means nothing is chosen; Texto and Valor then return an empty string.
    ''' </summary>
    Private _indice As Integer = -1
    ''' <summary>
    ''' Both flags light the frame in OnPaint, as an open list does.
    ''' </summary>
    Private _conFoco, _encima As Boolean
    ''' <summary>
    ''' This holds the open list, or Nothing; it is cleared when an option is chosen or the window
    ''' closes.
    ''' </summary>
    Private _ventana As VentanaDesplegable

    ''' <summary>Cuando se elige una opción de la lista.</summary>
    Public Event Cambiar As EventHandler

    Public Sub New()
        'lo pintamos nosotros: el marco, el valor y la flechita
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                       ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.White
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>Una opción más a la lista: su letra es la que se mostrará, el valor lo que se guarda.</summary>
    Public Sub Agregar(texto As String, valor As String)
        _textos.Add(texto)
        _valores.Add(valor)
        ' The first option added becomes the chosen one, and later additions leave the choice
        ' alone; Cambiar is not raised.
        If _indice < 0 Then _indice = 0
        Invalidate()
    End Sub

    ''' <summary>Vacía la lista.</summary>
    Public Sub Limpiar()
        _textos.Clear()
        _valores.Clear()
        _indice = -1
        Invalidate()
    End Sub

    ''' <summary>El texto de la opción elegida, tal como se muestra en la lista.</summary>
    Public ReadOnly Property Texto As String
        Get
            If _indice < 0 OrElse _indice >= _textos.Count Then Return ""
            Return _textos(_indice)
        End Get
    End Property

    ''' <summary>
    ''' El valor que se está guardando. Al ponérselo, se busca entre las opciones y se queda
    ''' elegida; si no está, se agrega como opción nueva.
    ''' </summary>
    Public Property Valor As String
        Get
            If _indice < 0 OrElse _indice >= _valores.Count Then Return ""
            Return _valores(_indice)
        End Get
        Set(nuevo As String)
            ' Nothing is treated as an empty string.
            Dim v = If(nuevo, "")
            ' The first option with an equal value wins, so when values repeat, the later ones
            ' can't be chosen through Valor.
            Dim pos = _valores.FindIndex(Function(s) s = v)
            ' An unknown value is added with itself as its text; for example, setting "X" on a
            ' list without it adds the option "X"/"X" and selects it. Neither path raises Cambiar.
            If pos < 0 Then
                _textos.Add(v)
                _valores.Add(v)
                pos = _valores.Count - 1
            End If
            _indice = pos
            Invalidate()
        End Set
    End Property

    ''' <summary>Cuántas opciones trae la lista.</summary>
    Public ReadOnly Property Cantidad As Integer
        Get
            Return _textos.Count
        End Get
    End Property

    ''' <summary>El valor de la opción en la posición dada.</summary>
    Public Function ValorEn(indice As Integer) As String
        ' A position out of range gives an empty string instead of an exception.
        If indice < 0 OrElse indice >= _valores.Count Then Return ""
        Return _valores(indice)
    End Function

    ''' <summary>La posición de la opción elegida.</summary>
    Public ReadOnly Property Indice As Integer
        Get
            Return _indice
        End Get
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _encima = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _encima = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left Then Abrir()
    End Sub

    ''' <summary>La lista se abre debajo del campo (o encima, si abajo no cabe).</summary>
    Public Sub Abrir()
        ' With an empty list there is nothing to show, so no window opens.
        If _textos.Count = 0 Then Return
        ' Any list already open is closed first, so a field never has more than one window.
        Cerrar()
        Dim padre = FindForm()
        _ventana = New VentanaDesplegable(_textos, _indice)
        Using g = CreateGraphics()
            Dim esc = Colores.Escala(g)
            'debajo del campo, dentro del área de trabajo; si no cabe, encima
            Dim pies = PointToScreen(New Point(0, CInt(40 * esc)))
            Dim tam = _ventana.Tamano(esc)
            Dim area = Screen.FromControl(Me).WorkingArea
            ' Example at scale 1 with the field at screen point (1000, 500): the list goes to y
            ' 540, and if 540 plus its height passes the work area's bottom, it goes above, ending
            ' at y 500; x is pulled left to keep the right edge inside, then held at the left
            ' edge.
            Dim x = Math.Min(pies.X, area.Right - tam.Width)
            Dim y = pies.Y
            If y + tam.Height > area.Bottom Then y = PointToScreen(Point.Empty).Y - tam.Height
            _ventana.StartPosition = FormStartPosition.Manual
            _ventana.Location = New Point(Math.Max(area.Left, x), y)
            _ventana.Size = tam
        End Using
        AddHandler _ventana.Elegido,
            Sub(o, indice)
                ' The handler stores the chosen index, forgets the window and raises Cambiar, even
                ' when the same option is chosen again.
                _indice = indice
                _ventana = Nothing
                Invalidate()
                RaiseEvent Cambiar(Me, EventArgs.Empty)
            End Sub
        ' This covers closing without choosing, so _ventana never points to a closed window.
        AddHandler _ventana.FormClosed, Sub() _ventana = Nothing
        ' When there is a form, the list is shown owned by it, so it stays above that form.
        If padre IsNot Nothing Then _ventana.Show(padre) Else _ventana.Show()
        _ventana.BringToFront()
    End Sub

    Private Sub Cerrar()
        If _ventana Is Nothing Then Return
        ' The field is cleared before Close, so any code that runs while the window closes, the
        ' FormClosed handler included, finds no open list.
        Dim v = _ventana
        _ventana = Nothing
        v.Close()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' The parent's color is used outside the rounded frame, so the corners blend with whatever
        ' the field sits on.
        g.Clear(If(Parent Is Nothing, Color.White, Parent.BackColor))
        Dim esc = Dibujo.Preparar(g)
        Dim ancho = Width / esc, alto = Height / esc
        Dim margen = 3.0!
        Dim cuadro As New RectangleF(margen, margen, ancho - margen * 2, alto - margen * 2)
        Dim prendido = _conFoco OrElse _encima OrElse Not (_ventana Is Nothing)
        If prendido Then
            ' The halo covers the full bounds, filling the 3-unit margin around the frame with
            ' light blue.
            Dibujo.Caja(g, New RectangleF(cuadro.X - margen, cuadro.Y - margen, cuadro.Width + margen * 2, cuadro.Height + margen * 2),
                        Colores.AzulClaro, Colores.AzulClaro, 8)
        End If
        Dibujo.Caja(g, cuadro, Color.White, If(prendido, Colores.Azul, Colores.Borde2), 6)
        'el valor que está escogido, a la izquierda, la flechita hacia abajo a la derecha
        Dim cy = cuadro.Y + cuadro.Height / 2
        ' The text starts 10 units inside the frame and gets cuadro.Width - 34 units, which leaves
        ' room for the arrow's 26 units plus a gap; longer texts end in an ellipsis.
        Dibujo.Poner(g, Texto, Dibujo.Fuente(13.5!, 400, "Segoe UI"), Colores.Texto,
                     cuadro.X + 10, cy, cuadro.Width - 34, StringAlignment.Near, StringTrimming.EllipsisCharacter)
        Dim flecha = cuadro.Right - 10 - 16
        Dim yFlecha = cy - 8
        ' The icon is drawn at 0,0 on a 24-unit grid; translating and then scaling by 16/24 makes
        ' it a 16-unit arrow 10 units from the right and centered in height, and Restore puts the
        ' transform back for anything drawn later.
        Dim previo = g.Save()
        g.TranslateTransform(flecha, yFlecha)
        g.ScaleTransform(16 / 24.0!, 16 / 24.0!)
        Dibujo.Pintar(g, Simbolo.Abajo, 0, 0, Colores.Texto2)
        g.Restore(previo)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        _conFoco = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        _conFoco = False
        Invalidate()
    End Sub

End Class
