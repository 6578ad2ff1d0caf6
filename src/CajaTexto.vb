''' <summary>
''' Caja de texto: un marco que acoge la escritura. Por DENTRO es un TextBox
''' de Windows sin borde; CajaTexto no hace mas que vestirlo y darle corona.
''' </summary>
Public Class CajaTexto
    Inherits Control

    ''' <summary>
    ''' The real Windows edit box that takes the typing; this control only paints the frame around
    ''' it and passes on its text, focus and clicks.
    ''' </summary>
    Private ReadOnly _caja As New TextBox()
    ''' <summary>
    ''' Follows the inner box's focus, not this control's, since the keyboard lands on _caja;
    ''' OnPaint reads it to choose the halo and the border colour.
    ''' </summary>
    Private _conFoco As Boolean
    Private _soloLectura As Boolean
    Private _esContrasena As Boolean

    ''' <summary>Le cambia el texto: lo ata al del TextBox de dentro.</summary>
    Public Event Escrito As EventHandler

    Public Sub New()
        ' ResizeRedraw repaints the frame on every size change; the other styles let OnPaint draw
        ' the whole surface itself, double-buffered.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        BackColor = Color.White
        _caja.BorderStyle = BorderStyle.None
        _caja.BackColor = Color.White
        _caja.ForeColor = Colores.Texto
        Controls.Add(_caja)
        ' Raised on every change of the inner text, including changes made through the Text
        ' property.
        AddHandler _caja.TextChanged, Sub(o, a) RaiseEvent Escrito(Me, EventArgs.Empty)
        AddHandler _caja.GotFocus, Sub(o, a) PonerFoco(True)
        AddHandler _caja.LostFocus, Sub(o, a) PonerFoco(False)
        ' El clic del raton cae sobre la caja de dentro: se reenvia como propio.
        AddHandler _caja.MouseDown, Sub(o, a) OnMouseDown(a)
    End Sub

    ''' <summary>Solo lectura: se ve, no se teclea (un campo que no se puede tocar).</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property SoloLectura As Boolean
        Get
            Return _soloLectura
        End Get
        Set(ByVal value As Boolean)
            _soloLectura = value
            _caja.ReadOnly = value
            ' Un campo que no se puede tocar no se toca ni con el tabulador.
            _caja.TabStop = (Not value)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Text is not kept in the base Control: both accessors go straight to the inner TextBox, so
    ''' the two cannot disagree.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Overrides Property Text As String
        Get
            Return _caja.Text
        End Get
        Set(ByVal value As String)
            _caja.Text = value
        End Set
    End Property

    ''' <summary>Pone el cursor en la caja, para poder teclear ya.</summary>
    Public Sub Enfocar()
        _caja.Focus()
    End Sub

    ''' <summary>Una contraseña: enmascara lo escrito.</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property EsContrasena As Boolean
        Get
            Return _esContrasena
        End Get
        Set(ByVal value As Boolean)
            _esContrasena = value
            _caja.UseSystemPasswordChar = value
        End Set
    End Property

    ''' <summary>Cuantos caracteres admite como mucho.</summary>
    <System.ComponentModel.DefaultValue(0)>
    Public Property Limite As Integer
        Get
            Return _caja.MaxLength
        End Get
        Set(ByVal value As Integer)
            ' Negative limits become 0, which a TextBox treats as no explicit limit.
            _caja.MaxLength = Math.Max(0, value)
        End Set
    End Property

    Private Sub PonerFoco(ByVal si As Boolean)
        _conFoco = si
        Invalidate()
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Font and placement depend on the screen DPI, which needs a handle to read; OnResize
        ' repeats the adjustment for each new size.
        AjustarLetra()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        AjustarLetra()
    End Sub

    Private Sub AjustarLetra()
        ' CreateGraphics needs a window handle, so before one exists the adjustment is skipped and
        ' OnHandleCreated runs it later.
        If Not IsHandleCreated Then Return
        Using g = CreateGraphics()
            Dim esc = Colores.Escala(g)
            _caja.Font = Dibujo.Fuente(13.5F * esc, 400, "Segoe UI")
            ' At factor 1.5 on a 300-pixel-wide control: Left = CInt(19.5) = 20 and Width = 300 −
            ' 39 = 261; Max(8, …) keeps a minimum width when the control is narrower than the side
            ' padding.
            _caja.Left = CInt(13 * esc)
            _caja.Width = Math.Max(8, Width - CInt(26 * esc))
            ' Halving the spare height with integer division centres the box vertically in the
            ' frame.
            _caja.Top = (Height - _caja.PreferredHeight) \ 2
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Clearing to the parent's colour makes the 3-unit margin outside the frame blend in when
        ' no halo is drawn.
        Dim g = e.Graphics : g.Clear(If(Parent Is Nothing, Color.White, Parent.BackColor))
        Dim esc = Dibujo.Preparar(g), w = Width / esc, h = Height / esc
        Dim m As Single = Colores.AltoHalo
        Dim caja = New RectangleF(m, m, w - m * 2, h - m * 2)
        ' Con el foco la recuadra un halo azul claro y el borde se vuelve azul.
        If _conFoco Then Dibujo.Caja(g, New RectangleF(caja.X - m, caja.Y - m, caja.Width + m * 2, caja.Height + m * 2), Colores.AzulClaro, Colores.AzulClaro, 8)
        ' Drawn after the halo so the white frame sits on top of it.
        Dibujo.Caja(g, caja, Color.White, If(_conFoco, Colores.Azul, Colores.Borde2), 6)
    End Sub

End Class
