Imports Microsoft.Win32

Friend Module ServicioInicio

    ''' <summary>
    ''' The per-user Run key under HKEY_CURRENT_USER, which Windows reads at sign-in.
    ''' </summary>
    Private Const Clave = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const Nombre = "BriveRexSELBENOR"

    ' El valor del registro que hace que el programa arranque al iniciar sesión en Windows.
    Public Property ConWindows As Boolean
        Get
            Using llave = Registry.CurrentUser.OpenSubKey(Clave)
                ' OpenSubKey gives Nothing when the key is missing, which reads as False. Any
                ' value under the name counts as True.
                Return llave?.GetValue(Nombre) IsNot Nothing
            End Using
        End Get
        Set(value As Boolean)
            ' CreateSubKey creates the key if it is missing. The path is quoted so a location with
            ' spaces still starts.
            Using llave = Registry.CurrentUser.CreateSubKey(Clave)
                If value Then
                    llave.SetValue(Nombre, """" & Application.ExecutablePath & """")
                Else
                    ' False means no error when the value is already absent.
                    llave.DeleteValue(Nombre, False)
                End If
            End Using
        End Set
    End Property

End Module
