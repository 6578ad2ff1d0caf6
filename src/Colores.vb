Imports System.Drawing.Drawing2D

''' <summary>
''' Medidas y paleta clara de las celdas, compartidas por los controles.
''' </summary>
Friend Class Colores
    ''' <summary>
    ''' Medidas de las celdas a su altura nativa.
    ''' </summary>
    Public Const AltoCampo As Single = 34
    ''' <summary>
    ''' Measurements are in unscaled units; multiplying by Escala gives pixels on the current
    ''' screen, so AltoCampo 34 becomes 51 pixels at 144 ppp.
    ''' </summary>
    Public Const AnchoCampo As Single = 300
    Public Const AnchoCampoCambiar As Single = 208
    ''' <summary>
    ''' Matches the 3-unit margin CajaTexto leaves around its frame, where its focus halo is
    ''' painted.
    ''' </summary>
    Public Const AltoHalo As Single = 3
    Public Const AltoFila As Single = 52
    Public Const AnchoTarjeta As Single = 652
    Public Const ColumnaEtiqueta As Single = 292
    Public Const ColumnaEtiquetaInterruptor As Single = 552
    Public Const HuecoColumnas As Single = 24
    Public Const RellenoLateral As Single = 18

    ''' <summary>Paleta clara de las celdas.</summary>
    Public Shared ReadOnly Azul As Color = Color.FromArgb(0, 124, 176)
    Public Shared ReadOnly AzulOscuro As Color = Color.FromArgb(0, 95, 135)
    ''' <summary>
    ''' Fills the focus halo that CajaTexto draws outside its frame.
    ''' </summary>
    Public Shared ReadOnly AzulClaro As Color = Color.FromArgb(225, 241, 248)
    Public Shared ReadOnly Fondo As Color = Color.FromArgb(245, 247, 248)
    ''' <summary>
    ''' Colour of the characters typed in CajaTexto's inner box.
    ''' </summary>
    Public Shared ReadOnly Texto As Color = Color.FromArgb(31, 42, 48)
    Public Shared ReadOnly Texto2 As Color = Color.FromArgb(85, 99, 107)
    Public Shared ReadOnly Texto3 As Color = Color.FromArgb(133, 146, 154)
    Public Shared ReadOnly Borde As Color = Color.FromArgb(225, 231, 235)
    ''' <summary>
    ''' Border of CajaTexto while unfocused; Azul replaces it when the inner box has focus.
    ''' </summary>
    Public Shared ReadOnly Borde2 As Color = Color.FromArgb(207, 216, 222)
    Public Shared ReadOnly Linea As Color = Color.FromArgb(238, 241, 243)
    Public Shared ReadOnly Cabecera As Color = Color.FromArgb(250, 251, 252)
    Public Shared ReadOnly Apagado As Color = Color.FromArgb(180, 190, 196)
    Public Shared ReadOnly Verde As Color = Color.FromArgb(27, 127, 51)
    Public Shared ReadOnly VerdeFondo As Color = Color.FromArgb(227, 243, 231)
    Public Shared ReadOnly Neutro As Color = Color.FromArgb(95, 94, 90)
    Public Shared ReadOnly NeutroFondo As Color = Color.FromArgb(236, 238, 239)
    Public Shared ReadOnly Ambar As Color = Color.FromArgb(154, 91, 0)
    Public Shared ReadOnly AmbarFondo As Color = Color.FromArgb(253, 241, 220)
    Public Shared ReadOnly AmbarBorde As Color = Color.FromArgb(241, 210, 155)

    ''' <summary>Factor de escala de la pantalla (ppp / 96); 1 si no hay superficie.</summary>
    Public Shared Function Escala(ByVal g As Graphics) As Single
        ' With no surface there is no DPI to read, so drawing stays at native size.
        If g Is Nothing Then Return 1
        Dim f = g.DpiX / 96.0F
        ' A zero or negative DpiX would shrink or flip every measurement, so any non-positive
        ' factor falls back to 1.
        Return If(f <= 0.0F, 1.0F, f)
    End Function

End Class
