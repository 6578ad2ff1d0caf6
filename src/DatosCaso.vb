''' <summary>
''' Identificación del caso del usuario.
''' </summary>
Public Class DatosCaso

    ''' <summary>
    ''' Cliente, Caso and Descripcion all start as empty strings, never Nothing, so callers can
    ''' compare them with "" without checking for null.
    ''' </summary>
    Public Property Cliente As String = ""

    Public Property Caso As String = ""

    Public Property Descripcion As String = ""

    ''' <summary>Aplicación del caso. Opcional: vacía donde no aplique.</summary>
    Public Property Aplicacion As String = ""

End Class
