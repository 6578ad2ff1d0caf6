''' <summary>
''' Dispositivo Android visto por adb.
''' </summary>
Public Class Equipo

    ''' <summary>Número de serie que adb conoce.</summary>
    Public Property Serie As String = ""

    ''' <summary>Modelo del dispositivo.</summary>
    Public Property Modelo As String = ""

    ''' <summary>Estado adb tal como lo devuelve: device,
    ''' unauthorized u offline.</summary>
    Public Property Estado As String = ""

    ''' <summary>Versión de Android.</summary>
    Public Property Android As String = ""

    ''' <summary>La carga de la batería como texto, por ejemplo «87 %».</summary>
    Public Property Bateria As String = ""

    ''' <summary>Nivel de batería en porcentaje. -1 si se desconoce.</summary>
    Public Property NivelBateria As Integer = -1

    ''' <summary>True mientras el equipo se está cargando.</summary>
    Public Property Cargando As Boolean

    ''' <summary>Número de compilación del sistema.</summary>
    Public Property Compilacion As String = ""

    ''' <summary>Nombre de la red Wi-Fi en uso.</summary>
    Public Property Red As String = ""

    ''' <summary>Dirección IP del dispositivo.</summary>
    Public Property Ip As String = ""

    ''' <summary>Espacio libre del almacenamiento, en bytes.
    ''' -1 si no se ha podido leer.</summary>
    Public Property BytesLibres As Long = -1

    ''' <summary>Capacidad total del almacenamiento, en bytes.
    ''' -1 si no se ha podido leer.</summary>
    Public Property BytesTotales As Long = -1

    ''' <summary>Número de serie físico del dispositivo, para los que
    ''' se ven a través de Wi-Fi.</summary>
    Public Property SerieFisica As String = ""

    ''' <summary>Dirección Wi-Fi del mismo dispositivo.</summary>
    Public Property TambienWifi As String = ""

    ''' <summary>Marca del fabricante.</summary>
    Public Property Marca As String = ""

    ''' <summary>Identificador en el servidor remoto. 0 si no es remoto.</summary>
    Public Property RemotoId As Integer

    ''' <summary>Alias que el usuario pone al dispositivo.</summary>
    Public Property Alias_ As String = ""

    ''' <summary>Si el equipo es remoto.</summary>
    Public ReadOnly Property EsRemoto As Boolean
        Get
            ' Only a positive RemotoId counts as remote. The default 0 and any negative value
            ' both count as local.
            Return RemotoId > 0
        End Get
    End Property

    ''' <summary>Nombre legible del dispositivo: el alias, si existe; si no,
    ''' la marca seguida del modelo sin repetirse.</summary>
    Public ReadOnly Property Nombre As String
        Get
            ' An alias wins over everything else, even when Marca and Modelo are both set.
            If Alias_ <> "" Then Return Alias_
            ' If either part is missing, the model alone is returned. That result is empty
            ' when only Marca is known.
            If Marca = "" OrElse Modelo = "" Then Return Modelo

            ' La mayoría de modelos ya llevan la marca dentro.
            If Modelo.StartsWith(Marca, StringComparison.OrdinalIgnoreCase) Then Return Modelo

            ' The brand is added only when the model does not already start with it, ignoring
            ' case. Marca "Acme" with Modelo "X200" gives "Acme X200", while Modelo "ACME
            ' X200" is returned unchanged.
            Return Marca & " " & Modelo
        End Get
    End Property

    ''' <summary>Si el equipo se ve a través de Wi-Fi.</summary>
    Public ReadOnly Property EsWifi As Boolean
        Get
            ' The serial must be exactly four dot-separated groups of one to three digits,
            ' then a colon and a port number. A serial without a port, with a host name or
            ' with extra text around it does not count as Wi-Fi.
            Return System.Text.RegularExpressions.Regex.IsMatch(Serie, "^(\d{1,3}\.){3}\d{1,3}:\d+$")
        End Get
    End Property

    ''' <summary>Número de serie del dispositivo: el físico si se le ha
    ''' visto por Wi-Fi, o el que adb conoce en todos los demás casos.</summary>
    Public ReadOnly Property NumeroSerie As String
        Get
            ' Over Wi-Fi the adb serial is the address and port, so the physical serial is
            ' preferred when one is known. When SerieFisica is empty, the Wi-Fi serial is
            ' returned.
            If EsWifi AndAlso SerieFisica <> "" Then Return SerieFisica
            Return Serie
        End Get
    End Property

    ''' <summary>True cuando adb lo tiene emparejado y listo.</summary>
    Public ReadOnly Property Listo As Boolean
        Get
            ' The comparison is exact and case-sensitive. "unauthorized", "offline", an empty
            ' state or any other value is not ready.
            Return Estado = "device"
        End Get
    End Property

    ''' <summary>Estado adb explicado para quien lo mira.</summary>
    Public ReadOnly Property EstadoTexto As String
        Get
            ' The three known adb states are turned into text for the user.
            Select Case Estado
                Case "device"
                    Return "Conectado"
                Case "unauthorized"
                    Return "Falta autorizar: acepte la depuración USB en el equipo"
                Case "offline"
                    Return "Sin conexión"
                Case Else
                    ' Any other state, including an empty one, is shown exactly as adb
                    ' reported it.
                    Return Estado
            End Select
        End Get
    End Property

End Class
