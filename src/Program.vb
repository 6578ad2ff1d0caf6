Imports System.Threading

Module Program

    ''' <summary>
    ''' Named event in the session-local namespace. A second start of the program sets it to
    ''' wake the copy that is already running.
    ''' </summary>
    Private Const SenalMostrar = "Local\DortaRix.BriveRex.Mostrar"

    Private Declare Auto Function AllowSetForegroundWindow Lib "user32.dll" (proceso As Integer) As Boolean

    Private Declare Auto Function SetProcessDpiAwarenessContext Lib "user32.dll" (valor As IntPtr) As Boolean

    Private Declare Function SetProcessDpiAwareness Lib "shcore.dll" (valor As Integer) As Integer

    Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    Private ReadOnly DpiDelSistema As New IntPtr(-2)

    ''' <summary>
    ''' Tries three DPI calls from newest to oldest and stops at the first that reports success.
    ''' An exception from either of the first two, such as a missing entry point on older
    ''' Windows, is ignored so the next call can run. Only a failure of the last call is logged.
    ''' </summary>
    Private Sub AvisarDelDpi()
        Try
            If SetProcessDpiAwarenessContext(DpiDelSistema) Then Return
        Catch ex As Exception
        End Try

        Try
            ' SetProcessDpiAwareness returns an HRESULT, so 0 means success.
            If SetProcessDpiAwareness(1) = 0 Then Return
        Catch ex As Exception
        End Try

        Try
            SetProcessDPIAware()
        Catch ex As Exception
            Registro.Escribir("No se pudo avisar del DPI: " & ex.Message)
        End Try
    End Sub

    <STAThread>
    Sub Main()
        ' DPI awareness has to be set before any window is created, so it is the first step.
        AvisarDelDpi()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim esPrimera As Boolean
        ' esPrimera is True only when this call created the mutex, which marks the first instance.
        ' The mutex is held until Main leaves the Using block.
        Using vigilante As New Mutex(True, "Local\DortaRix.BriveRex", esPrimera)
            Using despertador As New EventWaitHandle(False, EventResetMode.AutoReset, SenalMostrar)

                If Not esPrimera Then
                    ' Ya hay otra instancia abierta: se le pide que se muestre.
                    AllowSetForegroundWindow(-1)
                    ' Setting the event wakes the callback registered in the running instance.
                    ' This copy then returns without creating a window.
                    despertador.Set()
                    Return
                End If

                ' An unhandled exception on the UI thread is logged in full, and only its
                ' message is shown, with no owner window.
                AddHandler Application.ThreadException,
                    Sub(origen As Object, e As ThreadExceptionEventArgs)
                        Registro.Escribir(e.Exception.ToString)
                        Mensajes.Falla(Nothing, e.Exception.Message)
                    End Sub

                Dim principal As New FrmPrincipal
                ServicioRemoto.Iniciar()

                ' The wait repeats on a pool thread with no timeout. Because that is not the
                ' UI thread, the form is reached through BeginInvoke, and only once its handle
                ' exists; a signal that arrives earlier is dropped.
                Dim espera = ThreadPool.RegisterWaitForSingleObject(despertador,
                    New WaitOrTimerCallback(
                        Sub(estado As Object, vencido As Boolean)
                            If principal.IsHandleCreated Then
                                principal.BeginInvoke(New Action(AddressOf principal.MostrarVentana))
                            End If
                        End Sub),
                    Nothing, -1, False)

                Application.Run(principal)
                ' After the main window closes, the wait is unregistered first so no late
                ' signal reaches the form. SesionPantalla.EsperarCierres is then given 7000
                ' before the mutex and event are released.
                espera.Unregister(Nothing)
                SesionPantalla.EsperarCierres(7000)
            End Using
        End Using
    End Sub

End Module
