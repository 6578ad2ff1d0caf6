Public Class FrmNombre
    Public Sub New(titulo As String, mensaje As String, actual As String)
        InitializeComponent()
        Me.Icon = Recursos.Icono()
        Me.Text = titulo
        lblMensaje.Text = mensaje
        txtNombre.Text = actual
    End Sub
    Public ReadOnly Property Nombre As String
        Get
            Return txtNombre.Text.Trim()
        End Get
    End Property
    Private Sub txtNombre_TextChanged(sender As Object, e As EventArgs) Handles txtNombre.TextChanged
        ' Checks the trimmed name: an empty name, ".", "..", or any / or double quote disables
        ' Accept. The constructor's text assignment also runs this check, so a valid current name
        ' starts enabled.
        Dim nombre = Me.Nombre
        btnAceptar.Enabled = (nombre <> "" AndAlso nombre <> "." AndAlso nombre <> ".." AndAlso Not nombre.Contains("/") AndAlso Not nombre.Contains(""""))
    End Sub
End Class
