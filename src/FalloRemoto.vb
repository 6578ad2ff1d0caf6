''' <summary>
''' Falla que informa el servidor de soporte, con el código HTTP (0 sin conexión).
''' </summary>
Public Class FalloRemoto
    Inherits Exception

    Public ReadOnly Property Codigo As Integer

    Public Sub New(mensaje As String, codigo As Integer)
        MyBase.New(mensaje)
        Me.Codigo = codigo
    End Sub
End Class
