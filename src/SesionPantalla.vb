Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Runs an external process for a screen session, collects its output, and puts it in a Windows job
''' object so it dies if this tool exits. The constructor starts the process, assigns it to the job
''' from CrearTrabajo and starts async reading into Mensajes. Terminar later waits for or kills the
''' process on a background task, then closes the job and disposes the process. Those tasks sit in a
''' shared list so EsperarCierres can wait for pending shutdowns before the tool closes.
''' </summary>
Class SesionPantalla

    Private Const JobObjectExtendedLimitInformation As Integer = 9
    Private Const JOB_OBJECT_LIMIT_KILL_ON_JOB_CLOSE As Integer = &H2000

    Private ReadOnly _mensajes As New StringBuilder()
    ''' <summary>
    ''' Stays open for the whole session because closing the job handle ends every process still in
    ''' the job.
    ''' </summary>
    Private _trabajo As IntPtr

    <DllImport("kernel32.dll")>
    Private Shared Function CreateJobObject(seguridad As IntPtr, nombre As String) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function SetInformationJobObject(trabajo As IntPtr, clase As Integer, datos As IntPtr, tamano As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function AssignProcessToJobObject(trabajo As IntPtr, proceso As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function CloseHandle(objeto As IntPtr) As Boolean
    End Function

    Public ReadOnly Property Proceso As Process

    Public Sub New(info As ProcessStartInfo)
        '--- Se toma la salida y los errores, asi el programa no se traba.
        '--- El trabajo hace que se termine solo si se cerrara la aplicacion ---
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        _Proceso = Process.Start(info)

        ' Without job objects (Mono) the calls throw; the process then runs without a job.
        Try
            _trabajo = CrearTrabajo()
            AssignProcessToJobObject(_trabajo, Proceso.Handle)
        Catch ex As Exception
            Registro.Escribir("No se pudo atar el proceso al programa: " & ex.Message)
        End Try

        ' Handlers are attached before reading starts so no early line is missed.
        AddHandler Proceso.OutputDataReceived, AddressOf Anotar
        AddHandler Proceso.ErrorDataReceived, AddressOf Anotar
        Proceso.BeginOutputReadLine()
        Proceso.BeginErrorReadLine()
    End Sub

    Public ReadOnly Property Mensajes As String
        Get
            SyncLock _mensajes
                Return _mensajes.ToString()
            End SyncLock
        End Get
    End Property

    Private Sub Anotar(origen As Object, linea As DataReceivedEventArgs)
        ' A Nothing line marks the end of that stream; the lock is needed because output and error
        ' lines arrive on separate threads.
        If linea.Data Is Nothing Then Return
        SyncLock _mensajes
            _mensajes.AppendLine(linea.Data)
        End SyncLock
    End Sub

    Private Shared ReadOnly _cierres As New List(Of Task)

    '''Espera a que scrcpy se vaya a la fuerza, pero en segundo plano, para no trabar la ventana.
    Public Function Terminar(milisegundos As Integer) As Task
        Dim cierre As Task = Task.Run(Sub()
                                          Try
                                              ' The job handle is closed only after waiting or
                                              ' killing, in Finally, so it is released even when
                                              ' those steps fail.
                                              If Not Proceso.WaitForExit(milisegundos) Then Proceso.Kill()
                                          Catch ex As Exception
                                              Registro.Escribir(ex.ToString())
                                          Finally
                                              If _trabajo <> IntPtr.Zero Then CloseHandle(_trabajo)
                                              _trabajo = IntPtr.Zero
                                              Proceso.Dispose()
                                          End Try
                                      End Sub)
        SyncLock _cierres
            ' Finished tasks are dropped on every call, so the shared list keeps only pending
            ' shutdowns.
            _cierres.RemoveAll(Function(t) t.IsCompleted)
            _cierres.Add(cierre)
        End SyncLock
        Return cierre
    End Function

    '''Espera a todas las esperas del cierre de scrcpy que hayan quedado pendientes.
    Public Shared Sub EsperarCierres(milisegundos As Integer)
        Dim pendientes As Task()
        SyncLock _cierres
            pendientes = _cierres.ToArray()
        End SyncLock
        ' The list is copied under the lock and waited on outside it; after the timeout this
        ' returns even if some shutdowns are still running.
        Task.WaitAll(pendientes, milisegundos)
    End Sub

    '''Crea el trabajo que mata el proceso si el programa se cierra.
    Private Shared Function CrearTrabajo() As IntPtr
        Dim trabajo = CreateJobObject(IntPtr.Zero, Nothing)

        Const Tamano64 As Integer = 144 ' JOBOBJECT_EXTENDED_LIMIT_INFORMATION en 64 bits
        Const Tamano32 As Integer = 112 ' la misma estructura en 32 bits
        Dim tamano = If(IntPtr.Size = 8, Tamano64, Tamano32)
        ' AllocHGlobal memory is not zeroed, which is why every byte is cleared before the flag is
        ' written.
        Dim datos = Marshal.AllocHGlobal(tamano)

        Try
            ' Se dejan en cero todos los campos y se pone solo la bandera que cierra
            ' los procesos al cerrar el trabajo (LimitFlags, a 16 bytes del inicio)
            For i As Integer = 0 To tamano - 1
                Marshal.WriteByte(datos, i, 0)
            Next
            Marshal.WriteInt32(datos, 16, JOB_OBJECT_LIMIT_KILL_ON_JOB_CLOSE)
            SetInformationJobObject(trabajo, JobObjectExtendedLimitInformation, datos, tamano)
        Finally
            Marshal.FreeHGlobal(datos)
        End Try

        Return trabajo
    End Function

End Class
