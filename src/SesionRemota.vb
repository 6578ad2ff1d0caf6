''' <summary>
''' La sesión del técnico en el servidor de soporte.
''' </summary>
Public Class SesionRemota
    Public Property Nombre As String = ""
    Public Property Rol As String = ""
    Public Property Cliente As String = ""
    Public Property Correo As String = ""
    Public Property Remotos As Integer
    Public Property EnLinea As Integer
    Public Property Vence As Long

    ' Cuándo empezó la sesión en esta PC.
    Public ReadOnly Property Iniciada As Date = Date.Now

    ' Las iniciales del nombre: "Ana Pérez" da "AP".
    Public ReadOnly Property Iniciales As String
        Get
            Return String.Concat(Nombre.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
                Take(2).Select(Function(parte) Char.ToUpper(parte(0)))).Trim()
        End Get
    End Property
End Class
