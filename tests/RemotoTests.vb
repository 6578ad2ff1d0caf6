' Las vueltas de ServicioRemoto con el servidor de soporte stand-in (stubs/servidor).
Public Class RemotoTests : Implements IDisposable

    ''' <summary>
    ''' The same account the test server accepts, so logins here use its known password.
    ''' </summary>
    Private Const Correo As String = ServidorDePrueba.Correo
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts its own server process and
    ''' data copy, and Dispose shuts them down afterwards.
    ''' </summary>
    Private ReadOnly _servidor As New ServidorDePrueba()

    Public Sub Dispose() Implements IDisposable.Dispose
        _servidor.Dispose()
    End Sub

    <Fact>
    Public Async Function RegistroPendienteHastaQueElAdministradorApruebe() As Task
        ' Registering leaves the PC pending, with a code of three letters or digits, a dash and
        ' three more.
        Await _servidor.Registrar()
        Assert.Equal("pendiente", ServicioRemoto.Situacion)
        Assert.Matches("^[A-Z0-9]{3}-[A-Z0-9]{3}$", ServicioRemoto.Codigo)
        Assert.False(ServicioRemoto.SinCupo)
        ' The approval made on the server only shows after ConsultarAsync polls it; the approver
        ' and the client name saved in Ajustes then come from the server's reply.
        _servidor.Admin("aprobar?codigo=" & ServicioRemoto.Codigo)
        Await ServicioRemoto.ConsultarAsync()
        Assert.Equal("aprobada", ServicioRemoto.Situacion)
        Assert.Equal("Ana Gómez", ServicioRemoto.Aprobador)
        Assert.Equal("Clínica Andina", Ajustes.Cliente)
    End Function

    <Fact>
    Public Async Function ClaveDesconocidaDaElErrorDelServidor() As Task
        ' With any earlier registration dropped, an unknown client key raises FalloRemoto with the
        ' server's own message and leaves the state disconnected.
        ServicioRemoto.OlvidarAprobacion()
        Dim fallo = Await Assert.ThrowsAsync(Of FalloRemoto)(Function() ServicioRemoto.RegistrarAsync("NADA-0000-0000-0000", "Caja 3"))
        Assert.Equal("La clave del cliente no es válida.", fallo.Message)
        Assert.Equal("sinconectar", ServicioRemoto.Situacion)
    End Function

    <Fact>
    Public Async Function IngresoPideElCodigoDelCorreo() As Task
        Await _servidor.Registrar()
        _servidor.Admin("aprobar?codigo=" & ServicioRemoto.Codigo)
        Await ServicioRemoto.ConsultarAsync()
        ' Login runs in steps: a wrong password fails with 401; the right password without a code
        ' returns False, sets FaltaCodigo and warns that a code was sent; a malformed code returns
        ' False; the code fetched from the admin endpoint finally opens the session.
        Dim fallo = Await Assert.ThrowsAsync(Of FalloRemoto)(Function() ServicioRemoto.IngresarAsync(Correo, "otra", "", False))
        Assert.Equal(401, fallo.Codigo)
        Assert.False(Await ServicioRemoto.IngresarAsync(Correo, "Andina2024", "", False))
        Assert.True(ServicioRemoto.FaltaCodigo)
        Assert.StartsWith("Le enviamos un código", ServicioRemoto.Aviso)
        Assert.False(Await ServicioRemoto.IngresarAsync(Correo, "Andina2024", "000000x", False))
        Dim codigo = Json.Texto(_servidor.Admin("codigo?correo=" & Correo), "codigo")
        Assert.True(Await ServicioRemoto.IngresarAsync(Correo, "Andina2024", codigo, False))
        Assert.Equal("sesion", ServicioRemoto.Situacion)
        Assert.Equal("Ana Gómez", ServicioRemoto.Sesion.Nombre)
        Assert.Equal(2, ServicioRemoto.Sesion.Remotos)
    End Function

    <Fact>
    Public Async Function RecordarRecuperaLaSesionGuardada() As Task
        ' Ingresar(True) asks to remember the session, so a copy of it is kept in the saved state.
        Await _servidor.Ingresar(True)
        ' Apagar y encender el modo remoto deja solo la ficha guardada, como al reabrir el programa.
        ServicioRemoto.Activar(False)
        Assert.Null(ServicioRemoto.Sesion)
        ServicioRemoto.Activar(True)
        ' Activar(True) restores the saved session on the background heartbeat, so the test polls
        ' instead of checking at once.
        Await Esperar(Function() ServicioRemoto.EnSesion)
        Assert.Equal("Clínica Andina", ServicioRemoto.Sesion.Cliente)
        ' Dejar de recordarla borra la copia guardada, no la sesión de esta corrida.
        ServicioRemoto.RecordarAhora(False)
        ' The device list still loads, which shows that the session of this run survived
        ' RecordarAhora(False).
        Assert.Equal({"remoto-1", "remoto-2"}, (Await ServicioRemoto.EquiposAsync()).Select(Function(e) e.Serie))
    End Function

    <Fact>
    Public Async Function SalirTerminaLaSesionEnElServidor() As Task
        Await _servidor.Ingresar(True)
        ' The ficha is taken before logout so the test can later check that its text is gone from
        ' estado.txt.
        Dim ficha = ServicioRemoto.FichaActual()
        Assert.True(Await ServicioRemoto.SalirAsync())
        ' Leaving returns to the approved state: the registration stays, and only the session and
        ' its saved copy are cleared.
        Assert.Equal("aprobada", ServicioRemoto.Situacion)
        Assert.Equal("", ServicioRemoto.Actual.FichaCifrada)
        Assert.DoesNotContain(ficha, IO.File.ReadAllText(IO.Path.Combine(_servidor.Datos, "estado.txt")))
    End Function

    <Fact>
    Public Async Function EquiposRemotosDeLaEmpresa() As Task
        Await _servidor.Ingresar(False)
        Dim equipos = Await ServicioRemoto.EquiposAsync()
        Assert.Equal({"remoto-1", "remoto-2"}, equipos.Select(Function(e) e.Serie))
        Assert.Equal("87 %", equipos(0).Bateria)
        ' Free space for device 1 is 128,000,000,000 minus 21,500,000,000 minus the bytes of the
        ' files under its storage folder; with 1,000,000 bytes of files that gives
        ' 106,499,000,000.
        Dim usado = IO.Directory.GetFiles(IO.Path.Combine(_servidor.Datos, "remotos", "1", "almacenamiento"), "*", IO.SearchOption.AllDirectories).
            Sum(Function(a) New IO.FileInfo(a).Length)
        Assert.Equal(128000000000L - 21500000000L - usado, equipos(0).BytesLibres)
        ' The second device reports -1 for battery level and for total bytes.
        Assert.Equal(-1, equipos(1).NivelBateria)
        Assert.Equal(-1L, equipos(1).BytesTotales)
    End Function

    <Fact>
    Public Async Function RevocadaOlvidaElRegistroYLaSesion() As Task
        Await _servidor.Ingresar(True)
        ' After the server revokes this PC, reactivating lets the heartbeat notice: the state has
        ' to fall back to disconnected, with the session and its saved copy erased.
        _servidor.Admin("revocar?codigo=" & ServicioRemoto.Codigo)
        ServicioRemoto.Activar(True)
        Await Esperar(Function() ServicioRemoto.Situacion = "sinconectar")
        Assert.Null(ServicioRemoto.Sesion)
        Assert.Equal("", ServicioRemoto.Actual.FichaCifrada)
    End Function

    ' El latido del modo remoto corre aparte: espera hasta 10 segundos a que se cumpla la condición.
    Private Shared Async Function Esperar(condicion As Func(Of Boolean)) As Task
        ' Polls every 100 ms for up to 10 seconds, then asserts once more so that a timeout fails
        ' the test.
        Dim limite = Date.Now.AddSeconds(10)
        While Not condicion() AndAlso Date.Now < limite
            Await Task.Delay(100)
        End While
        Assert.True(condicion())
    End Function

End Class

' El servidor de soporte stand-in, en un puerto libre de localhost y con una copia propia de sus
' datos (SERVIDOR_DATOS); el programa queda apuntando a él hasta que se cierra.
Public Class ServidorDePrueba : Implements IDisposable

    Public Const Correo As String = "ana.gomez@andina.example"

    ''' <summary>
    ''' A folder name with a fresh GUID gives each instance its own copy of the server data.
    ''' </summary>
    Public ReadOnly Datos As String = IO.Path.Combine(IO.Path.GetTempPath(), "servidor-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Base As String
    Private ReadOnly _proceso As Process

    Public Sub New()
        ' The stubs folder is reached by going four levels up from the test output folder.
        Dim stubs = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "servidor")
        FileIO.FileSystem.CopyDirectory(IO.Path.Combine(stubs, "datos"), Datos)
        ' A listener on port 0 gets a free port from the system; it is stopped right away so the
        ' server can take that port.
        Dim libre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, Net.IPEndPoint).Port
        libre.Stop()
        ' Standard output is redirected and read asynchronously by BeginOutputReadLine.
        Dim info As New ProcessStartInfo(IO.Path.Combine(stubs, "bin", "Debug", "net48", "servidor.exe"), puerto.ToString()) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("SERVIDOR_DATOS") = Datos
        _proceso = Process.Start(info)
        _proceso.BeginOutputReadLine()
        Base = "http://localhost:" & puerto
        ' Listo cuando contesta, aunque sea con un error
        For intento = 1 To 100
            Try
                Admin("codigo?correo=nadie")
            Catch ex As Net.WebException When ex.Response IsNot Nothing
                Exit For
            Catch ex As Net.WebException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Set only after the readiness loop, so the program's calls go to this server.
        Preferencias.Actual.Servidor = Base
    End Sub

    ' Esta PC, registrada de nuevo con la clave del cliente (queda pendiente).
    Public Async Function Registrar() As Task
        ' Clears any previous registration in ServicioRemoto's shared state and turns remote mode
        ' on before registering with the client key.
        ServicioRemoto.OlvidarAprobacion()
        ServicioRemoto.Activar(True)
        Await ServicioRemoto.RegistrarAsync("ANDI-7Q4M-2KX9-B5TR", "Caja 3")
    End Function

    ' Registrada, aprobada por el administrador y con la técnica en sesión.
    Public Async Function Ingresar(Optional recordar As Boolean = False) As Task
        Await Registrar()
        Admin("aprobar?codigo=" & ServicioRemoto.Codigo)
        Await ServicioRemoto.ConsultarAsync()
        ' The first login without a code must return False, because that is the step after which
        ' the server has a code to hand out through the admin endpoint.
        Assert.False(Await ServicioRemoto.IngresarAsync(Correo, "Andina2024", "", recordar))
        Dim codigo = Json.Texto(Admin("codigo?correo=" & Correo), "codigo")
        Assert.True(Await ServicioRemoto.IngresarAsync(Correo, "Andina2024", codigo, recordar))
    End Function

    ' Un acto del administrador, como "aprobar?codigo=K7P-4Q2"; devuelve el json que contesta.
    Public Function Admin(orden As String) As String
        ' UTF-8 decoding keeps accented text intact; an error status raises WebException, which
        ' the constructor's loop relies on.
        Using cliente As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Return cliente.DownloadString(Base & "/admin/" & orden)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the server if it is still running and waits for it to exit before deleting the
        ' data copy with everything in it.
        If Not _proceso.HasExited Then _proceso.Kill()
        _proceso.WaitForExit()
        IO.Directory.Delete(Datos, True)
    End Sub

End Class
