''' <summary>
''' Lleva una ventana sin borde a toda el área de trabajo de su pantalla y la devuelve a su
''' tamaño anterior.
''' </summary>
Friend Class Maximizador

    Private ReadOnly _ventana As Form
    Private _anterior As Rectangle

    Public Sub New(ventana As Form)
        _ventana = ventana
    End Sub

    ' Si la ventana ocupa ahora el área de trabajo.
    Public ReadOnly Property Activa As Boolean

    Public Sub Alternar()
        If _ventana.WindowState = FormWindowState.Minimized Then _ventana.WindowState = FormWindowState.Normal
        ' Activa changes before the bounds, because the Resize handlers read it.
        If Activa Then
            _Activa = False
            _ventana.Bounds = _anterior
        Else
            _anterior = _ventana.Bounds
            _Activa = True
            _ventana.Bounds = Screen.FromControl(_ventana).WorkingArea
        End If
    End Sub

End Class
