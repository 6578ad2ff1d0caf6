''' <summary>
''' Un botón cuadrado: solo su icono, centrado y compacto; al pasar el cursor
''' se le tiñe el fondo.
''' </summary>
Public Class BotonIcono
    Inherits Button

    ''' <summary>
    ''' Camara is the symbol shown until another is set.
    ''' </summary>
    Private _simbolo As Simbolo = Simbolo.Camara
    ''' <summary>
    ''' True from MouseEnter to MouseLeave; only OnPaint reads it.
    ''' </summary>
    Private _encima As Boolean

    Public Property Simbolo As Simbolo
        Get
            Return _simbolo
        End Get
        Set(ByVal value As Simbolo)
            _simbolo = value : Invalidate()
        End Set
    End Property

    ''' <summary>Sobre el fondo claro, el detalle en azul; sobre el oscuro, en blanco.</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property SobreClaro As Boolean

    ''' <summary>Si al cursor va hacia el rojo (el icono de cierre) en vez del azul.</summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property EsCerrar As Boolean

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        ' No se selecciona ni entra en el orden del tabulador.
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        _encima = True : MyBase.OnMouseEnter(e) : Invalidate()
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        _encima = False : MyBase.OnMouseLeave(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        Dim fondo = BackColor
        ' Con el cursor encima, el fondo entero cambia de color.
        If _encima Then fondo = If(EsCerrar, Dibujo.Rojo, If(SobreClaro, Dibujo.AzulClaro, Dibujo.AzulOscuro))
        g.Clear(fondo)
        ' The origin moves to the top-left of a 20-unit square centred on the button, then the
        ' symbol is shrunk to 0.84 of its size; at that factor a 24-unit span becomes about 20
        ' units.
        Dim esc = Dibujo.Preparar(g) : g.TranslateTransform(Width / esc / 2.0F - 10, Height / esc / 2.0F - 10) : g.ScaleTransform(0.84F, 0.84F)
        ' A disabled button overrides both tints: the symbol turns silver.
        Dim tinta = If(Not Enabled, Color.Silver, If(SobreClaro, Dibujo.Azul, Color.White))
        Dibujo.Pintar(g, _simbolo, 0, 0, tinta)
    End Sub
End Class
