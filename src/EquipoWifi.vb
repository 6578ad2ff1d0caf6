''' <summary>
''' Dispositivo recordado para conectar otra vez por Wi-Fi.
''' </summary>
Public Class EquipoWifi

    ''' <summary>Dirección con la que se conectará (IP:puerto).</summary>
    Public Property Direccion As String = ""

    ''' <summary>Modelo del dispositivo.</summary>
    Public Property Modelo As String = ""

    ''' <summary>Última vez que se pudo verlo.</summary>
    Public Property Ultima As Date?

End Class
