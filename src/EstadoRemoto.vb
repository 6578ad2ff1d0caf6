''' <summary>
''' Lo que se guarda del modo remoto. ServicioRemoto lo escribe y lo lee por sus propiedades
''' públicas, una línea "Nombre=Valor" por cada una.
''' </summary>
Public Class EstadoRemoto
    Public Property Activo As Boolean
    Public Property Identificador As String = ""
    Public Property ClaveEquipoCifrada As String = ""
    Public Property ClaveFinal As String = ""
    Public Property NombrePc As String = ""
    Public Property Correo As String = ""
    Public Property Recordar As Boolean
    Public Property FichaCifrada As String = ""
End Class
