' Lo que ServicioEquipos, ServicioWifi y ServicioInstalacion sacan de las respuestas de adb,
' contra el adb de prueba (stubs/adb) y una copia de sus dos equipos de muestra.
Public Class EquiposTests

    ' ---- ServicioEquipos ----

    <Fact>
    Public Sub BuscarLeeCadaEquipoConSusDatos()
        Banco.Equipos()
        Dim lista = ServicioEquipos.Buscar()
        ' Devices come back in serial order, which the tests below rely on when they index the
        ' list.
        Assert.Equal({"ACX200A1B2C3", "ORB5NOVA7788"}, lista.Select(Function(x) x.Serie))
        Dim acme = lista(0), orbita = lista(1)
        Assert.Equal("Acme X200 Pro", acme.Nombre)
        Assert.Equal("9", acme.Android)
        Assert.Equal("64 %", acme.Bateria)
        Assert.False(acme.Cargando)
        ' The first device has no Wi-Fi, so both Ip and Red are empty.
        Assert.Equal("", acme.Ip & acme.Red)
        ' The expected total is a 1 KiB block count times 1024: 29360128 × 1024 = 30064771072
        ' bytes.
        Assert.Equal(29360128L * 1024, acme.BytesTotales)
        ' Free space is only checked to be between 1 and one byte less than the total.
        Assert.InRange(acme.BytesLibres, 1, acme.BytesTotales - 1)
        ' Sin fabricante ("unknown") vale la marca comercial.
        Assert.Equal("Orbita Nova 5", orbita.Nombre)
        ' NivelBateria is the number, while Bateria is the display text such as "64 %".
        Assert.Equal(87, orbita.NivelBateria)
        Assert.True(orbita.Cargando)
        Assert.Equal("Oficina Central", orbita.Red)
        Assert.Equal("127.0.0.1", orbita.Ip)
    End Sub

    <Fact>
    Public Sub EquipoSinAutorizarSoloMuestraSuEstado()
        ' Cambiar works on the shared copy, which stays the same for the whole run, so the Finally
        ' puts the state back even when an assertion fails.
        Cambiar("ACX200A1B2C3", "estado", "unauthorized")
        Try
            Dim acme = ServicioEquipos.Buscar()(0)
            Assert.False(acme.Listo)
            ' An unauthorized device can't be queried: Modelo falls back to the serial, and
            ' Android is empty.
            Assert.Equal("ACX200A1B2C3", acme.Modelo)
            Assert.Equal("", acme.Android)
            Assert.Equal("Falta autorizar: acepte la depuración USB en el equipo", acme.EstadoTexto)
        Finally
            Cambiar("ACX200A1B2C3", "estado", "device")
        End Try
    End Sub

    <Fact>
    Public Sub RedWifiSaleDeDumpsysEnAndroidViejo()
        ' Android 9 no tiene "cmd wifi status".
        Cambiar("ACX200A1B2C3", "ip", "127.0.0.1")
        Cambiar("ACX200A1B2C3", "red", "Taller Norte")
        Try
            Assert.Equal("Taller Norte", ServicioEquipos.Buscar()(0).Red)
            ' An empty network name on the device gives an empty Red, not the earlier value.
            Cambiar("ACX200A1B2C3", "red", "")
            Assert.Equal("", ServicioEquipos.Buscar()(0).Red)
        Finally
            Cambiar("ACX200A1B2C3", "ip", "")
        End Try
    End Sub

    <Fact>
    Public Sub AplicacionesSonLasDelCatalogoInstaladas()
        Banco.Equipos()
        ' Catalog lines have the form Nombre|Paquete. Only packages installed on the device come
        ' back, with the version the device reports. The line whose package is not valid is
        ' dropped.
        IO.File.WriteAllLines(IO.Path.Combine(Ajustes.CarpetaDatos, "aplicaciones.txt"),
            {"Ventas|com.sistemasejemplo.ventas", "Otra|com.ejemplo.ninguna", "Mala|no es paquete"})
        Dim apps = ServicioEquipos.Aplicaciones(New Equipo With {.Serie = "ACX200A1B2C3"})
        Assert.Equal({"Ventas 1.4.2"}, apps.Select(Function(a) a.Nombre & " " & a.Version))
    End Sub

    ' ---- ServicioWifi ----

    <Fact>
    Public Sub WifiActivarUneLasTarjetasYDesconectarLasSepara()
        Banco.Equipos()
        Try
            ' Index 1 is the second device in serial order.
            Dim orbita = ServicioEquipos.Buscar()(1)
            Assert.True(ServicioWifi.Activar(orbita))
            Dim lista = ServicioEquipos.Buscar()
            Assert.Equal(2, lista.Count)
            ' The Wi-Fi connection joins the USB card as TambienWifi instead of adding a third
            ' entry.
            Assert.Equal("127.0.0.1:5555", lista(1).TambienWifi)
            Assert.Equal("127.0.0.1:5555|Orbita Nova 5", ServicioWifi.Recordados().Select(Function(x) x.Direccion & "|" & x.Modelo).Single())
            Assert.Equal("Orbita Nova 5", ServicioWifi.LeerModelo("127.0.0.1:5555"))
            ' Sin el cable queda solo la tarjeta de Wi-Fi, con la serie del equipo.
            Cambiar("ORB5NOVA7788", "cable", "no")
            ' With the cable gone, only the Wi-Fi card remains, and NumeroSerie still carries the
            ' device's serial.
            Dim wifi = ServicioEquipos.Buscar().Single(Function(x) x.EsWifi)
            Assert.Equal("ORB5NOVA7788", wifi.NumeroSerie)
            Cambiar("ORB5NOVA7788", "cable", "si")
            ServicioWifi.Desconectar("127.0.0.1:5555")
            Assert.Equal("", ServicioEquipos.Buscar()(1).TambienWifi)
            ' Connecting to an address where nothing answers returns False.
            Assert.False(ServicioWifi.Conectar("127.0.0.1:5599"))
        Finally
            Cambiar("ORB5NOVA7788", "cable", "si")
            ' The cable state and the adb service are reset here, so a failure midway doesn't
            ' leave the Wi-Fi link for later tests.
            ServicioAdb.Reiniciar()
        End Try
    End Sub

    ' ---- ServicioInstalacion ----

    <Fact>
    Public Sub InstaladaLeeElPaqueteYUnArchivoMaloDaLaSalidaDeAdb()
        Banco.Equipos()
        Dim orbita As New Equipo With {.Serie = "ORB5NOVA7788"}
        Dim ventas = ServicioInstalacion.Instalada(orbita, "com.sistemasejemplo.ventas")
        ' Texto joins versionName with versionCode in parentheses.
        Assert.Equal("1.5.0 (45)", ventas.Texto)
        Assert.Equal(New Date(2024, 5, 12), ventas.Fecha.Value)
        Assert.Equal({"4e2f9a1c"}, ventas.Firmas)
        ' A package that isn't installed gives Nothing.
        Assert.Null(ServicioInstalacion.Instalada(orbita, "com.ejemplo.ninguna"))
        Dim noApk = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "datos", "apk", "no-es-apk.apk")
        Dim salida = ServicioInstalacion.Instalar(orbita, noApk)
        Assert.False(ServicioInstalacion.Correcto(salida))
        ' With no message of its own for this failure, Motivo passes adb's failure code through.
        Assert.Contains("INSTALL_PARSE_FAILED_NOT_APK", ServicioInstalacion.Motivo(salida))
        ' Uninstalling a package that isn't there is not Correcto.
        Assert.False(ServicioInstalacion.Correcto(ServicioInstalacion.Desinstalar(orbita, "com.ejemplo.ninguna")))
    End Sub

    ' Cambia una línea clave= del propiedades.txt de un equipo de la copia.
End Class
