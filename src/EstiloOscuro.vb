''' <summary>
''' Variantes de estilo disponibles en la paleta oscura.
''' </summary>
Public Enum EstiloOscuro
    Herramienta
    Peligro
    Grupo
    Contorno
    Pildora
    Segmento
    ''' <summary>
    ''' Enlace is 6, the highest value; Herramienta, listed first, is 0.
    ''' </summary>
    Enlace
End Enum
