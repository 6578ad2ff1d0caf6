' La pantalla de un equipo local: nombres de archivo, scrcpy con las opciones de Configurar y el reporte.
Public Class PantallaTests

    <Fact>
    Public Sub NombreArchivoEsNuevoYLaLimpiezaLoReconoce()
        Dim e As New Equipo With {.Serie = "R58:12", .Modelo = "SM A5/x"}
        Dim primero = ServicioPantalla.NombreArchivo("Captura", e, ".png")
        IO.File.WriteAllText(primero, "x")
        ' The first file now exists, so the second call must give a different name.
        Dim segundo = ServicioPantalla.NombreArchivo("Captura", e, ".png")
        IO.File.WriteAllText(segundo, "x")
        Assert.NotEqual(primero, segundo)
        Assert.Equal(Ajustes.CarpetaDe(e), IO.Path.GetDirectoryName(segundo))
        ' Both files are backdated ten days, past the seven that Limpiar keeps.
        IO.File.SetLastWriteTime(primero, Date.Now.AddDays(-10))
        IO.File.SetLastWriteTime(segundo, Date.Now.AddDays(-10))
        Preferencias.Actual.DiasConservar = 7
        ServicioLimpieza.Limpiar()
        ' The setting is reset before the asserts, so a failing assert can't leave 7 for other
        ' tests.
        Preferencias.Actual.DiasConservar = 0
        Assert.False(IO.File.Exists(primero))
        Assert.False(IO.File.Exists(segundo))
    End Sub

    <Fact>
    Public Sub CapturarSinAutorizarLanzaElErrorDeAdbYNoDejaArchivo()
        Banco.Cambiar("ACX200A1B2C3", "estado", "unauthorized")
        Try
            Dim e As New Equipo With {.Serie = "ACX200A1B2C3", .Modelo = "X200 Pro"}
            ' The file count before the capture shows that a failed capture leaves nothing behind.
            Dim antes = IO.Directory.GetFiles(Ajustes.CarpetaDe(e)).Length
            Dim ex = Assert.Throws(Of IO.IOException)(Sub() ServicioPantalla.Capturar(e))
            ' The exception carries adb's own error text.
            Assert.StartsWith("error: device unauthorized", ex.Message)
            Assert.Equal(antes, IO.Directory.GetFiles(Ajustes.CarpetaDe(e)).Length)
        Finally
            Banco.Cambiar("ACX200A1B2C3", "estado", "device")
        End Try
    End Sub

    <Fact>
    Public Sub AbrirGrabaConLasOpcionesDeConfigurar()
        ' The saved preferences are what ServicioPantalla.Abrir reads.
        Call New Preferencias With {.Resolucion = 1280, .GrabarAudio = True, .MostrarToques = True, .FormatoVideo = "mkv"}.Guardar()
        Dim e As New Equipo With {.Serie = "ORB5NOVA7788", .Modelo = "Orbita Nova 5"}
        ' ExtensionVideo follows FormatoVideo, giving ".mkv" here.
        Dim video = ServicioPantalla.NombreArchivo("Video", e, ServicioPantalla.ExtensionVideo)
        ' The fixed options come first. Resolucion 1280 adds --max-size. GrabarAudio adds the
        ' audio options plus --no-audio-playback. MostrarToques adds --show-touches. The quoted
        ' --record path comes last.
        Assert.Equal("--serial=ORB5NOVA7788 --window-title=""SDN prueba"" --window-borderless --video-bit-rate=8M --max-fps=30 " &
                     "--video-codec=h264 --max-size=1280 --audio-source=output --audio-codec=opus --audio-bit-rate=128K " &
                     "--no-audio-playback --stay-awake --show-touches --record=""" & video & """", Abrir(e, video))
        Assert.EndsWith(".mkv", video)
        ' The recording file exists once scrcpy has been stopped.
        Assert.True(IO.File.Exists(video))
    End Sub

    <Fact>
    Public Sub AbrirSoloVerDejaLoQueScrcpyNoAceptaSinControl()
        ' Resolucion 0 leaves out --max-size. With SoloVer, --no-control replaces the touch and
        ' stay-awake options, and EscucharAudio keeps the audio options without
        ' --no-audio-playback.
        Call New Preferencias With {.Resolucion = 0, .SoloVer = True, .EscucharAudio = True, .MostrarToques = True,
                                    .ApagarPantalla = True, .ApagarAlCerrar = True}.Guardar()
        Dim e As New Equipo With {.Serie = "ACX200A1B2C3", .Modelo = "X200 Pro"}
        Assert.Equal("--serial=ACX200A1B2C3 --window-title=""SDN prueba"" --window-borderless --video-bit-rate=8M --max-fps=30 " &
                     "--video-codec=h264 --audio-source=output --audio-codec=opus --audio-bit-rate=128K --no-control", Abrir(e, Nothing))
    End Sub

    <Fact>
    Public Sub ReporteLlevaPantallaRegistrosYLaAplicacion()
        Banco.Equipos()
        ' The catalog entry lets the report tie the case's "ventas" application to its package.
        ServicioEquipos.GuardarCatalogo({New Aplicacion With {.Nombre = "Ventas", .Paquete = "com.sistemasejemplo.ventas"}})
        Dim e As New Equipo With {.Serie = "ACX200A1B2C3", .Modelo = "X200 Pro"}
        Dim zip = ServicioReporte.Generar(e, New DatosCaso With {.Cliente = "C1", .Caso = "7", .Descripcion = "Cobrando", .Aplicacion = "ventas"})
        Dim carpeta = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Compression.ZipFile.ExtractToDirectory(zip, carpeta)
        ' The report zip holds exactly these six files, compared in sorted order.
        Assert.Equal({"equipo.txt", "pantalla.png", "registro-aplicacion.txt", "registro-completo.txt", "registro-errores.txt", "reporte.html"},
                     IO.Directory.GetFiles(carpeta).Select(Function(x) IO.Path.GetFileName(x)).OrderBy(Function(x) x))
        Dim app = IO.File.ReadAllLines(IO.Path.Combine(carpeta, "registro-aplicacion.txt"))
        Assert.NotEmpty(app)
        ' Every line in the application log mentions the package, so the log was filtered to it.
        Assert.All(app, Sub(l) Assert.Contains("com.sistemasejemplo.ventas", l))
        Assert.Contains("FATAL EXCEPTION", IO.File.ReadAllText(IO.Path.Combine(carpeta, "registro-errores.txt")))
        Using imagen = Image.FromFile(IO.Path.Combine(carpeta, "pantalla.png"))
            Assert.True(imagen.Width > 0)
        End Using
    End Sub

    ' Abre scrcpy, espera a que muestre el equipo y lo termina; devuelve su línea de comandos.
    Private Function Abrir(e As Equipo, video As String) As String
        Banco.Equipos()
        Dim s = ServicioPantalla.Abrir(e, "SDN prueba", video)
        Dim limite = Date.Now.AddSeconds(20)
        ' Polls every 100 ms, for at most 20 seconds, until scrcpy logs "INFO: Video" or exits.
        While Not s.Mensajes.Contains("INFO: Video") AndAlso Not s.Proceso.HasExited AndAlso Date.Now < limite
            Threading.Thread.Sleep(100)
        End While
        ' The arguments are read before stopping the process.
        Dim argumentos = s.Proceso.StartInfo.Arguments
        ' Passing Mensajes as the failure text shows scrcpy's output if it quit early.
        Assert.False(s.Proceso.HasExited, s.Mensajes)
        ' Waiting on Terminar makes sure scrcpy is gone before the next test starts another one.
        s.Terminar(0).Wait()
        Return argumentos
    End Function

End Class
