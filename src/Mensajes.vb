''' <summary>
''' Avisos y confirmaciones con la imagen de la aplicación.
''' Sustituyen a los cuadros de mensaje del sistema.
''' </summary>
Friend Module Mensajes

    ''' <summary>
    ''' Every public helper goes through Mostrar. Only Confirmar shows a cancel button, so the
    ''' others ignore the result.
    ''' </summary>
    Public Sub Aviso(dueno As IWin32Window, titulo As String, texto As String, Optional icono As Simbolo = Simbolo.Informacion)
        Mostrar(dueno, titulo, texto, icono, "Aceptar", False, False)
    End Sub

    Public Sub Exito(dueno As IWin32Window, titulo As String, texto As String)
        Mostrar(dueno, titulo, texto, Simbolo.Correcto, "Aceptar", False, False)
    End Sub

    Public Sub Falla(dueno As IWin32Window, texto As String)
        Mostrar(dueno, "No se pudo completar", texto, Simbolo.Alerta, "Aceptar", False, False)
    End Sub

    ''' <summary>
    ''' With delicada True, which is the default, the Octagono icon is used and the flag is
    ''' passed on to FrmMensaje. The result is True only when the dialog closes with OK.
    ''' </summary>
    Public Function Confirmar(dueno As IWin32Window, titulo As String, texto As String,
                           accion As String, Optional delicada As Boolean = True) As Boolean
        Return Mostrar(dueno, titulo, texto,
                       If(delicada, Simbolo.Octagono, Simbolo.Alerta), accion, True, delicada)
    End Function

    Private Function Mostrar(dueno As IWin32Window, titulo As String, texto As String,
                             icono As Simbolo, accion As String, conCancelar As Boolean,
                             delicada As Boolean) As Boolean
        Using mensaje As New FrmMensaje(titulo, texto, icono, accion, conCancelar, delicada)
            ' Without an owner, as in the unhandled-error message from Main, the dialog is
            ' centred on the screen. The Using block disposes it once ShowDialog returns.
            If dueno Is Nothing Then mensaje.StartPosition = FormStartPosition.CenterScreen
            Return mensaje.ShowDialog(dueno) = DialogResult.OK
        End Using
    End Function

End Module
