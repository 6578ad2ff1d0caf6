''' <summary>
''' Aplicación instalada en un dispositivo.
''' </summary>
Public Class Aplicacion

    ''' <summary>Nombre con el que el equipo la conoce.</summary>
    Public Property Nombre As String = ""

    ''' <summary>Nombre del paquete (la identidad real, única).</summary>
    Public Property Paquete As String = ""

    ''' <summary>Versión instalada. Puede estar vacía.</summary>
    Public Property Version As String = ""

    ''' <summary>
    ''' The list entry is the name, then two spaces, a middle dot, two spaces and the version;
    ''' because Version defaults to an empty string, an app whose version was not read shows its
    ''' name alone.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Es lo que muestra la lista de aplicaciones.
        If Version <> "" Then Return Nombre & "  ·  " & Version
        Return Nombre
    End Function

End Class
