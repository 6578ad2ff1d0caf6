''' <summary>
''' Archivo o carpeta leído del equipo.
''' </summary>
Public Class ArchivoEquipo

    ''' <summary>
    ''' Properties start as empty strings rather than Nothing.
    ''' </summary>
    Public Property Nombre As String = ""

    Public Property EsCarpeta As Boolean

    ''' <summary>
    ''' Size in bytes, held as a Long so files over 2 GB fit.
    ''' </summary>
    Public Property Bytes As Long

    Public Property Modificado As String = ""

End Class
