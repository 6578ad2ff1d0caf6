' Placeholder until issue 5 writes FrmArchivos.
Public Class FrmArchivos
    Inherits Form
    Public ReadOnly Property Serie As String
    Public Shared Sub AbrirPara(e As Equipo, dueno As Form)
        Throw New NotImplementedException("FrmArchivos (issue 5)")
    End Sub
End Class
