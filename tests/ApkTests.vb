' LectorApk con los APK de prueba (tests/datos/apk) contra lo que el adb de prueba muestra al instalarlos.
Public Class ApkTests

    ''' <summary>
    ''' Resolves a test APK by name by climbing three folders up from the test binaries' folder into
    ''' tests/datos/apk, so the output folder must stay that deep under tests.
    ''' </summary>
    Private Shared Function Apk(nombre As String) As String
        Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "datos", "apk", nombre & ".apk"))
    End Function

    <Fact>
    Public Sub LeeElApkComoLoMuestraElEquipo()
        ' Banco.Equipos must run before any adb call: it points the stub adb, through ADB_EQUIPOS,
        ' at this run's private copy of the sample devices.
        Banco.Equipos()
        Dim eq As New Equipo With {.Serie = "ACX200A1B2C3"}
        Dim a = LectorApk.Leer(Apk("firmado-a"))
        Assert.Equal({"com.ejemplo.prueba", "1.0", "10", "Prueba", "False", "False"},
                     {a.Paquete, a.Version, a.Codigo.ToString(), a.Nombre, a.DePrueba.ToString(), a.Dividido.ToString()})
        ' The install goes through the stub adb, so Instalada below reads what the device reports,
        ' not what LectorApk parsed.
        Assert.True(ServicioInstalacion.Correcto(ServicioInstalacion.Instalar(eq, Apk("firmado-a"))))
        Dim instalada = ServicioInstalacion.Instalada(eq, a.Paquete)
        Assert.Equal({"a85bfb49"}, a.Firmas)
        Assert.Equal(a.Firmas, instalada.Firmas)
        Assert.True(ServicioInstalacion.MismaFirma(a, instalada))
        ' La misma clave por cada camino: v1 (META-INF), solo v2 y v3.
        For Each nombre In {"solo-v1", "solo-v2", "mayor"}
            Dim otro = LectorApk.Leer(Apk(nombre))
            Assert.True(ServicioInstalacion.Correcto(ServicioInstalacion.Instalar(eq, Apk(nombre))))
            Assert.Equal(ServicioInstalacion.Instalada(eq, otro.Paquete).Firmas, otro.Firmas)
        Next
        ' The last install, "mayor", leaves version code 20 on the device, over the 10 read from
        ' firmado-a.
        Assert.Equal(20, ServicioInstalacion.Instalada(eq, a.Paquete).Codigo)
    End Sub

    <Fact>
    Public Sub ElEquipoRechazaConSuMotivo()
        Banco.Equipos()
        Dim eq As New Equipo With {.Serie = "ORB5NOVA7788"}
        ' Seeds the device with the higher version, so the later attempts fail on the signature
        ' and on a downgrade.
        ServicioInstalacion.Instalar(eq, Apk("mayor"))
        Dim instalada = ServicioInstalacion.Instalada(eq, "com.ejemplo.prueba")
        Dim b = LectorApk.Leer(Apk("firmado-b"))
        Assert.Equal({"e705071b"}, b.Firmas)
        ' Both sides have signatures and they differ, so MismaFirma gives False rather than
        ' Nothing.
        Assert.False(ServicioInstalacion.MismaFirma(b, instalada))
        Assert.Equal("La aplicación instalada está firmada con otra clave.",
                     ServicioInstalacion.Motivo(ServicioInstalacion.Instalar(eq, Apk("firmado-b"))))
        Assert.Equal("El equipo tiene una versión más nueva.",
                     ServicioInstalacion.Motivo(ServicioInstalacion.Instalar(eq, Apk("menor"))))
        Assert.True(LectorApk.Leer(Apk("de-prueba")).DePrueba)
        Assert.Equal("Es un APK de prueba. Genere el APK firmado.",
                     ServicioInstalacion.Motivo(ServicioInstalacion.Instalar(eq, Apk("de-prueba"))))
    End Sub

    <Fact>
    Public Sub SinFirmaDivididoYNoApk()
        Dim sinFirma = LectorApk.Leer(Apk("sinfirma"))
        Assert.Empty(sinFirma.Firmas)
        ' With no signatures on one side, MismaFirma returns Nothing, which tells "cannot compare"
        ' apart from a mismatch.
        Assert.Null(ServicioInstalacion.MismaFirma(sinFirma, New DatosApk With {.Firmas = New List(Of String) From {"a85bfb49"}}))
        Assert.True(LectorApk.Leer(Apk("dividido")).Dividido)
        ' The reader reports a non-APK file as InvalidDataException carrying this user-facing
        ' message.
        Assert.Equal("El archivo no es un APK válido o está dañado.",
                     Assert.Throws(Of IO.InvalidDataException)(Function() LectorApk.Leer(Apk("no-es-apk"))).Message)
    End Sub

End Class
