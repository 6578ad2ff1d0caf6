''' <summary>
''' Holds EquipoDeLaWeb device records whose battery, free and total fields are nullable, so a
''' missing value stays Nothing rather than zero; the constructor creates an empty list, so a new
''' instance enumerates safely.
''' </summary>
Class ListaRemota
    Public Sub New()
        Me.equipos = New List(Of EquipoDeLaWeb)()
    End Sub

    Public Property equipos As List(Of EquipoDeLaWeb)
End Class

Class EquipoDeLaWeb
    Public Property id As Integer
    Public Property nombre As String
    Public Property modelo As String
    Public Property bateria As Integer?
    Public Property cargando As Boolean
    Public Property red As String
    Public Property android As String
    Public Property ip As String
    Public Property compilacion As String
    Public Property libre As Long?
    Public Property total As Long?
End Class
