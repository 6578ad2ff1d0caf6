' Reglas del primer commit que no necesitan ningún equipo ni servidor.
Public Class ReglasTests

    <Fact>
    Public Sub JsonLeeCamposEscapadosYNulos()
        ' The text mixes escaped quotes and a newline, a value equal to another key's name, spaces
        ' around a number, a null and a boolean, so each reader has to find the right key and
        ' decode its value rather than take the first match.
        Dim texto = "{""nombre"":""Ana \""P\""\n"", ""dato"":""nombre"", ""vence"": 1700000000000 , ""x"":null, ""ok"":true}"
        Assert.Equal("Ana ""P""" & vbLf, Json.Texto(texto, "nombre"))
        ' The number for vence is larger than an Int32 can hold: NumeroLargo returns it whole,
        ' while Numero yields 0 for it.
        Assert.Equal(1700000000000L, Json.NumeroLargo(texto, "vence"))
        Assert.Equal(0, Json.Numero(texto, "vence"))
        ' A JSON null reads as an empty string, not Nothing.
        Assert.Equal("", Json.Texto(texto, "x"))
        Assert.True(Json.Booleano(texto, "ok"))
        ' Cadena wraps the text in quotes and escapes the inner quote, so it can be pasted
        ' straight into a JSON object.
        Assert.Equal(texto.Substring(0, 0) & "{""a"":" & Json.Cadena("x""y") & "}", "{""a"":""x\""y""}")
    End Sub

    <Fact>
    Public Sub EquipoNombreYWifi()
        ' Nombre joins Marca and Modelo with a space unless Modelo already starts with the brand,
        ' even in other case (Acme against ACME X200), and a set Alias_ wins over both.
        Assert.Equal("Acme X200", New Equipo With {.Marca = "Acme", .Modelo = "X200"}.Nombre)
        Assert.Equal("ACME X200", New Equipo With {.Marca = "Acme", .Modelo = "ACME X200"}.Nombre)
        Assert.Equal("Caja", New Equipo With {.Marca = "Acme", .Modelo = "X", .Alias_ = "Caja"}.Nombre)
        ' A serial in the form IP:port marks a Wi-Fi connection, and NumeroSerie then comes from
        ' SerieFisica instead of the address.
        Dim wifi As New Equipo With {.Serie = "127.0.0.1:5555", .SerieFisica = "R58"}
        Assert.True(wifi.EsWifi)
        Assert.Equal("R58", wifi.NumeroSerie)
        ' A host name with a port does not count as Wi-Fi, only a numeric address.
        Assert.False(New Equipo With {.Serie = "equipo:5555"}.EsWifi)
    End Sub

    <Fact>
    Public Sub DireccionWifiCompletaElPuerto()
        ' Direccion trims spaces and adds port 5555 when none is given, keeps an explicit port,
        ' and returns an empty string for an address with only three parts; DireccionVisible drops
        ' the port again.
        Assert.Equal("127.0.0.1:5555", ServicioWifi.Direccion(" 127.0.0.1 "))
        Assert.Equal("127.0.0.1:6000", ServicioWifi.Direccion("127.0.0.1:6000"))
        Assert.Equal("", ServicioWifi.Direccion("127.0.0"))
        Assert.Equal("127.0.0.1", ServicioWifi.DireccionVisible("127.0.0.1:5555"))
    End Sub

    <Fact>
    Public Sub MotivoYMismaFirma()
        ' The first text contains both the incompatible-update and the downgrade codes and gets
        ' the signature message, so that code is matched before the downgrade one.
        Assert.Equal("La aplicación instalada está firmada con otra clave.",
                     ServicioInstalacion.Motivo("Failure [INSTALL_FAILED_UPDATE_INCOMPATIBLE: x VERSION_DOWNGRADE]"))
        Assert.Equal("El equipo tiene una versión más nueva.", ServicioInstalacion.Motivo("Failure [INSTALL_FAILED_VERSION_DOWNGRADE]"))
        ' An unknown failure comes back only trimmed.
        Assert.Equal("Failure [RARO]", ServicioInstalacion.Motivo(" Failure [RARO] "))
        ' MismaFirma has three results: True when every signature of the second APK is among the
        ' first's, False when they share none, and Nothing when they overlap only partly or the
        ' second has no signatures.
        Dim a = New DatosApk With {.Firmas = New List(Of String) From {"a", "b"}}
        Assert.True(ServicioInstalacion.MismaFirma(a, New DatosApk With {.Firmas = New List(Of String) From {"a"}}))
        Assert.False(ServicioInstalacion.MismaFirma(a, New DatosApk With {.Firmas = New List(Of String) From {"c"}}))
        Assert.Null(ServicioInstalacion.MismaFirma(a, New DatosApk With {.Firmas = New List(Of String) From {"a", "c"}}))
        Assert.Null(ServicioInstalacion.MismaFirma(a, New DatosApk))
    End Sub

    <Fact>
    Public Sub ServidorSoloHttpsOLocal()
        ' BaseDe falls back to a default server for blank input and drops a trailing slash.
        Assert.Equal("https://panel.example", ServicioRemoto.BaseDe(" "))
        Assert.Equal("http://localhost:5080", ServicioRemoto.BaseDe("http://localhost:5080/"))
        ' RevisarServidor returns an empty string for an acceptable address (http to localhost, or
        ' a bare name) and a message for spaces, for empty input or for plain http to another
        ' host.
        Assert.Equal("", ServicioRemoto.RevisarServidor("http://127.0.0.1:5080"))
        Assert.Equal("", ServicioRemoto.RevisarServidor("soporte.example"))
        Assert.Equal("La dirección no puede tener espacios.", ServicioRemoto.RevisarServidor("a b"))
        Assert.StartsWith("La dirección debe empezar con https", ServicioRemoto.RevisarServidor("http://soporte.example"))
        Assert.Equal("Escriba la dirección del servidor.", ServicioRemoto.RevisarServidor(""))
    End Sub

    <Fact>
    Public Sub EstadoRemotoSeGuardaYSeLee()
        ServicioRemoto.Actual.Correo = "ana@ejemplo.test"
        ServicioRemoto.Actual.Recordar = True
        ' Guardar writes Actual to the state file, which assigns the Identificador read next.
        ServicioRemoto.Guardar()
        Dim id = ServicioRemoto.Actual.Identificador
        ' Sin la copia en memoria, Actual vuelve a leer el archivo.
        GetType(EstadoRemoto).Assembly.GetType("BriveRex.ServicioRemoto").
            GetField("_estado", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        ' Since the cached object was cleared, these values can only come from the file, which
        ' proves the save-and-load round trip.
        Assert.Equal("ana@ejemplo.test", ServicioRemoto.Actual.Correo)
        Assert.True(ServicioRemoto.Actual.Recordar)
        Assert.Equal(id, ServicioRemoto.Actual.Identificador)
        Assert.NotEqual("", id)
    End Sub

End Class
