Imports System.Runtime.InteropServices

''' <summary>
''' Hosts another program's window inside a control and releases it again through user32 calls.
''' Incrustar makes the window a borderless child of the container, Ajustar sizes it to fill the
''' container, and Cerrar undoes that before asking the window to close.
''' </summary>
Module Ventanas

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_CAPTION As Integer = &HC00000
    Private Const WS_THICKFRAME As Integer = &H40000
    Private Const WM_CLOSE As Integer = 16

    <DllImport("user32.dll")>
    Private Function SetParent(hijo As IntPtr, padre As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Function GetWindowLong(ventana As IntPtr, indice As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Function SetWindowLong(ventana As IntPtr, indice As Integer, valor As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Function MoveWindow(ventana As IntPtr, x As Integer, y As Integer, ancho As Integer, alto As Integer, repintar As Boolean) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function PostMessage(ventana As IntPtr, mensaje As Integer, w As IntPtr, l As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Function SetFocus(ventana As IntPtr) As IntPtr
    End Function

    '''Mueve la ventana con el mouse, como si arrastraran la barra de titulo.
    Public Sub Arrastrar(ventana As IntPtr)
        ' Without user32 (Mono) the calls throw, and the window just stays where it is.
        Try
            ReleaseCapture()
            SendMessage(ventana, &HA1, New IntPtr(2), IntPtr.Zero)
        Catch ex As Exception
        End Try
    End Sub

    <DllImport("user32.dll")>
    Private Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function SendMessage(ventana As IntPtr, mensaje As Integer, w As IntPtr, l As IntPtr) As IntPtr
    End Function

    '''Pone la ventana adentro de otra, sin barra de titulo ni borde.
    Public Sub Incrustar(ventana As IntPtr, contenedor As IntPtr)
        ' Not binds tighter than And, and And tighter than Or, so the popup, caption and frame bits
        ' are cleared and then the child bit set, before reparenting.
        SetWindowLong(ventana, GWL_STYLE, GetWindowLong(ventana, GWL_STYLE) And Not (WS_POPUP Or WS_CAPTION Or WS_THICKFRAME) Or WS_CHILD)
        SetParent(ventana, contenedor)
    End Sub

    Public Sub Ajustar(ventana As IntPtr, ancho As Integer, alto As Integer)
        ' A child's coordinates are relative to its parent, so 0,0 with the container's size fills
        ' it.
        MoveWindow(ventana, 0, 0, ancho, alto, True)
    End Sub

    '''Cierra la ventana sacandola del formulario y pidiendo que se cierre sola.
    Public Sub Cerrar(ventana As IntPtr)
        ' The window is moved off-screen and detached first so it doesn't linger over the form;
        ' WM_CLOSE is posted, so this returns without waiting.
        MoveWindow(ventana, -4000, -4000, 200, 200, False)
        SetParent(ventana, IntPtr.Zero)
        SetWindowLong(ventana, GWL_STYLE, GetWindowLong(ventana, GWL_STYLE) And Not WS_CHILD Or WS_POPUP)
        PostMessage(ventana, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
    End Sub
End Module
