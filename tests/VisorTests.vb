' VisorRemoto y ServicioArchivosRemoto con el navegador stand-in (stubs/WebView2) y la página del
' servidor de soporte stand-in, en una ventana con su propio hilo, como en FrmEquipo.
Public Class VisorTests : Implements IDisposable

    Private ReadOnly _servidor As New ServidorDePrueba()
    ''' <summary>
    ''' The viewers are created on the window's thread, and Dispose closes them there through Invoke
    ''' before stopping the server.
    ''' </summary>
    Private ReadOnly _visores As New List(Of VisorRemoto)
    ' El primer estado con video o la falla que avisó el visor al abrirse
    Private _aviso As String

    Public Sub Dispose() Implements IDisposable.Dispose
        HiloVentana.Ventana.Invoke(Sub() _visores.ForEach(Sub(v) v.Dispose()))
        _servidor.Dispose()
    End Sub

    ' El visor del equipo, abierto en la ventana de prueba
    Private Async Function Abrir(id As Integer) As Task(Of VisorRemoto)
        Dim visor As VisorRemoto = Nothing
        ' Whichever comes first settles the task, the first Cambio with video or a Fallo;
        ' TrySetResult ignores anything later.
        Dim aviso As New TaskCompletionSource(Of String)
        ' Creating the viewer, attaching the handlers and starting AbrirAsync all run in one
        ' Invoke on the window thread, and the opening task comes back to be awaited here.
        Await HiloVentana.Hacer(Function()
                                    visor = New VisorRemoto()
                                    _visores.Add(visor)
                                    AddHandler visor.Cambio, Sub(texto, video, controla) If video Then aviso.TrySetResult(texto)
                                    AddHandler visor.Fallo, Sub(texto) aviso.TrySetResult(texto)
                                    Return visor.AbrirAsync(HiloVentana.Ventana, id, False)
                                End Function)
        ' Pronto fails the test if neither event arrives within 10 seconds.
        _aviso = Await Pronto(aviso.Task)
        Return visor
    End Function

    <Fact>
    Public Async Function VisorMuestraElEquipoYLeContesta() As Task
        Await _servidor.Ingresar()
        Dim visor = Await Abrir(1)
        Assert.Equal("En línea", _aviso)
        ' UbicacionAsync returns the device's reply as pipe-separated text, so only its start is
        ' compared; InstaladaAsync gives Nothing for a package that is not installed.
        Assert.StartsWith("sdn:ubicacion|ok|-12.046374|-77.042793|12|", Await HiloVentana.En(Function() visor.UbicacionAsync()))
        Assert.Null(Await HiloVentana.En(Function() visor.InstaladaAsync("com.ejemplo.prueba")))
        ' The capture goes to a temporary file and must load as an image with a width above zero.
        Dim captura = IO.Path.GetTempFileName()
        Await HiloVentana.Hacer(Function() visor.CapturarAsync(captura))
        Using imagen As New Bitmap(captura)
            Assert.True(imagen.Width > 0)
        End Using
    End Function

    <Fact>
    Public Async Function ApkSeInstalaEnElEquipo() As Task
        Await _servidor.Ingresar()
        Dim visor = Await Abrir(1)
        Dim resultado As New TaskCompletionSource(Of String)
        ' The handler joins the success flag and the detail into one string so a single assertion
        ' checks both; each progress value lands in avances, and the last must be 100.
        AddHandler visor.Instalacion, Sub(correcto, detalle) resultado.TrySetResult(correcto & " " & detalle)
        Dim avances As New List(Of Integer)
        Dim apk = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "datos", "apk", "firmado-a.apk")
        Await HiloVentana.Hacer(Function() visor.EnviarApkAsync(apk, False, AddressOf avances.Add))
        Assert.Equal("True com.ejemplo.prueba 1.0", Await Pronto(resultado.Task))
        Assert.Equal(100, avances.Last())
        ' Once installed, the same package query returns data whose Codigo is 10.
        Assert.Equal(10L, (Await HiloVentana.En(Function() visor.InstaladaAsync("com.ejemplo.prueba"))).Codigo)
    End Function

    <Fact>
    Public Async Function GrabacionLlegaHastaElFin() As Task
        Await _servidor.Ingresar()
        Dim visor = Await Abrir(1)
        Dim fin As New TaskCompletionSource(Of Boolean)
        AddHandler visor.GrabacionTerminada, Sub() fin.TrySetResult(True)
        ' The recording path is passed without an extension and the returned path ends in .webm;
        ' after about 1.5 seconds of recording, stopping must raise GrabacionTerminada.
        Dim video = Await HiloVentana.En(Function() visor.EmpezarGrabacionAsync(IO.Path.Combine(IO.Path.GetTempPath(), "video-" & Guid.NewGuid().ToString("N"))))
        Await Task.Delay(1500)
        Await HiloVentana.Hacer(Function() visor.DetenerGrabacionAsync())
        Assert.True(Await Pronto(fin.Task))
        Assert.EndsWith(".webm", video)
        Assert.True(New IO.FileInfo(video).Length > 0)
    End Function

    <Fact>
    Public Async Function SesionVencidaNoAbreElEquipo() As Task
        Await _servidor.Ingresar()
        ' Revoking before the viewer opens makes it report the expired-session message through
        ' Fallo.
        _servidor.Admin("revocar?codigo=" & ServicioRemoto.Codigo)
        Await Abrir(1)
        Assert.Equal("La sesión venció. Vuelva a iniciar sesión en Configurar.", _aviso)
    End Function

    <Fact>
    Public Async Function ArchivosDeIdaYVuelta() As Task
        Await _servidor.Ingresar()
        ' 150 empty files are created directly in device 1's storage folder on the server side, to
        ' check that Listar returns every entry of a large folder.
        Dim muchos = IO.Path.Combine(_servidor.Datos, "remotos", "1", "almacenamiento", "Muchos")
        IO.Directory.CreateDirectory(muchos)
        For i = 1 To 150
            IO.File.WriteAllText(IO.Path.Combine(muchos, i & ".txt"), "")
        Next
        Dim visor = Await Abrir(1)
        ' The Equipo only needs RemotoId, Serie and Modelo; these file calls depend on the open
        ' viewer for device 1, and once it is disposed Listar throws IOException.
        Dim e As New Equipo With {.RemotoId = 1, .Serie = "remoto-1", .Modelo = "Samsung Galaxy A54"}
        Dim origen = IO.Path.GetTempFileName(), vuelta = IO.Path.GetTempFileName()
        ' VB array bounds are inclusive, so datos(120000) holds 120,001 bytes, hence the 120001
        ' expected in the listing; seed 7 gives the same bytes on every run.
        Dim datos(120000) As Byte
        Call New Random(7).NextBytes(datos)
        IO.File.WriteAllBytes(origen, datos)
        Dim nombre = IO.Path.GetFileName(origen)
        ' A /sdcard/ path maps to the device's storage folder, which is why Muchos, created under
        ' almacenamiento, lists as /sdcard/Muchos/.
        ServicioArchivosRemoto.Enviar(e, origen, "/sdcard/Download/", Nothing)
        Assert.Equal(120001L, ServicioArchivosRemoto.Listar(e, "/sdcard/Download/").Single(Function(a) a.Nombre = nombre).Bytes)
        Assert.Equal(150, ServicioArchivosRemoto.Listar(e, "/sdcard/Muchos/").Count)
        ServicioArchivosRemoto.Cambiar(e, "mover", "/sdcard/Download/" & nombre, "/sdcard/DCIM/" & nombre)
        Assert.False(ServicioArchivosRemoto.Existe(e, "/sdcard/Download/" & nombre))
        ServicioArchivosRemoto.Traer(e, "/sdcard/DCIM/" & nombre, vuelta, Nothing)
        Assert.Equal(datos, IO.File.ReadAllBytes(vuelta))
        ' A missing remote file raises IOException naming the path, and the local destination file
        ' is removed.
        Dim falla = Assert.Throws(Of IO.IOException)(Sub() ServicioArchivosRemoto.Traer(e, "/sdcard/nada.txt", vuelta, Nothing))
        Assert.Equal("No existe /sdcard/nada.txt.", falla.Message)
        Assert.False(IO.File.Exists(vuelta))
        ServicioArchivosRemoto.TraerRegistro(e, True, vuelta)
        ' Each line that TraerRegistro writes with True has to contain " E " or " F ".
        Assert.All(IO.File.ReadAllLines(vuelta), Sub(l) Assert.Matches(" [EF] ", l))
        ' LeerEspacio fills BytesTotales on the Equipo passed in, here 128,000,000,000.
        ServicioArchivosRemoto.LeerEspacio(e)
        Assert.Equal(128000000000L, e.BytesTotales)
        HiloVentana.Ventana.Invoke(Sub() visor.Dispose())
        Assert.Throws(Of IO.IOException)(Sub() ServicioArchivosRemoto.Listar(e, "/sdcard/"))
    End Function

    ' La tarea, que no debe tardar más de 10 segundos
    Private Shared Async Function Pronto(Of T)(tarea As Task(Of T)) As Task(Of T)
        ' WhenAny returns whichever task ends first; if it is the 10-second delay, Assert.Same
        ' fails, and the slow task is left running.
        Assert.Same(tarea, Await Task.WhenAny(tarea, Task.Delay(10000)))
        Return Await tarea
    End Function

End Class

' Una ventana con su hilo y su bucle de mensajes, donde viven los visores de las pruebas.
Friend Module HiloVentana

    ''' <summary>
    ''' The form is created on the first access to Ventana, and every later call reuses it.
    ''' </summary>
    Private _ventana As Form

    Public ReadOnly Property Ventana As Form
        Get
            If _ventana Is Nothing Then
                Dim lista As New Threading.ManualResetEventSlim()
                ' The first access starts a background STA thread running the form's message loop
                ' and blocks until Shown fires, so Invoke has a live window to run on.
                Dim hilo As New Threading.Thread(Sub()
                                                     _ventana = New Form()
                                                     AddHandler _ventana.Shown, Sub() lista.Set()
                                                     Application.Run(_ventana)
                                                 End Sub) With {.IsBackground = True}
                hilo.SetApartmentState(Threading.ApartmentState.STA)
                hilo.Start()
                lista.Wait()
            End If
            Return _ventana
        End Get
    End Property

    ' Corre en el hilo de la ventana lo que devuelve una tarea con resultado
    Public Function En(Of T)(trabajo As Func(Of Task(Of T))) As Task(Of T)
        ' Invoke runs the delegate synchronously on the window thread and returns the task it
        ' started as Object; the cast gives it back so the caller can await it while the work
        ' continues on that thread.
        Return DirectCast(Ventana.Invoke(trabajo), Task(Of T))
    End Function

    Public Function Hacer(trabajo As Func(Of Task)) As Task
        Return DirectCast(Ventana.Invoke(trabajo), Task)
    End Function

End Module
