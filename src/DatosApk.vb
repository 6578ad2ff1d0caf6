''' <summary>
''' Información de un apk leída sin instalarlo.
''' </summary>
Public Class DatosApk

    ''' <summary>Paquete del apk.</summary>
    Public Property Paquete As String = ""

    ''' <summary>Versión del apk. Vacía si no se pudo leer.</summary>
    Public Property Version As String = ""

    ''' <summary>Código numérico de la versión. Sirve para comparar.</summary>
    Public Property Codigo As Long = -1

    ''' <summary>Nombre de la aplicación.</summary>
    Public Property Nombre As String = ""

    ''' <summary>Huellas de las claves que lo han firmado.</summary>
    Public Property Firmas As New List(Of String)

    ''' <summary>Fecha del apk, si se conoce.</summary>
    Public Property Fecha As Date?

    ''' <summary>Si va marcado para pruebas.</summary>
    Public Property DePrueba As Boolean

    ''' <summary>Si el apk viene separado en varios (App Bundle).</summary>
    Public Property Dividido As Boolean

    ''' <summary>La versión y el código del apk en texto.</summary>
    Public ReadOnly Property Texto As String
        Get
            ' An empty Version prints as a question mark, and Codigo is always appended in
            ' parentheses, so version 2.1 with code 31 gives "2.1 (31)". An apk whose details
            ' could not be read keeps the defaults and shows "? (-1)". The -1 stays visible,
            ' so the text alone is enough to tell that the code was never filled in.
            Return (If(Version = "", "?", Version)) & " (" & Codigo & ")"
        End Get
    End Property

End Class
