Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Module ServicioInstalacion

    ''' <summary>
    ''' 600000 ms, ten minutes, is the limit for each run of Ejecutar.
    ''' </summary>
    Private Const MilisegundosInstalar = 600000

    ' Lo que trae instalado un paquete en el equipo.
    Public Function Instalada(e As Equipo, paquete As String) As DatosApk
        Dim salida = ServicioAdb.Ejecutar(ServicioEquipos.Shell(e, "dumpsys package " & paquete))

        ' Sin versión el paquete no está instalado.
        Dim versionCode = Regex.Match(salida, "versionCode=(\d+)")
        If Not versionCode.Success Then Return Nothing

        ' Version is empty when versionName is missing, because a failed match yields an empty
        ' group.
        Dim apk As New DatosApk With {
            .Paquete = paquete,
            .Codigo = Long.Parse(versionCode.Groups(1).Value),
            .Version = Regex.Match(salida, "versionName=(\S+)").Groups(1).Value}

        ' Only the date part of lastUpdateTime is kept; if it is absent or unparsable, Fecha is
        ' left unset.
        Dim fecha = Regex.Match(salida, "lastUpdateTime=(\d{4}-\d{2}-\d{2})")
        Dim f As DateTime
        If fecha.Success AndAlso DateTime.TryParseExact(fecha.Groups(1).Value,
            "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then _
            apk.Fecha = f

        ' This captures the bracketed hex list: "signatures:[5E3A, 7b10]" gives 5e3a and 7b10,
        ' lowercased so comparisons ignore case.
        Dim firmas = Regex.Match(salida, "signatures=PackageSignatures\{[^\[\}]*\[([0-9a-fA-F, ]*)\]")
        If firmas.Success Then
            For Each firma In firmas.Groups(1).Value.Split(","c)
                If firma.Trim() <> "" Then apk.Firmas.Add(firma.Trim().ToLowerInvariant())
            Next
        End If

        Return apk
    End Function

    ' ¿Firmada con la misma firma? Nothing si no se sabe: faltan firmas o coinciden solo en parte.
    Public Function MismaFirma(archivo As DatosApk, instalada As DatosApk) As Boolean?
        If archivo Is Nothing OrElse instalada Is Nothing _
        OrElse archivo.Firmas.Count = 0 OrElse instalada.Firmas.Count = 0 Then Return Nothing
        ' True when every installed signature is in the file: installed {a} against file {a, b}
        ' matches.
        If instalada.Firmas.TrueForAll(Function(f) archivo.Firmas.Contains(f)) Then Return True
        ' False when no signature is shared. Installed {a, b} against file {a} overlaps in part
        ' and falls through to Nothing.
        If Not instalada.Firmas.Exists(Function(f) archivo.Firmas.Contains(f)) Then Return False
        Return Nothing
    End Function


    Public Function Instalar(e As Equipo, archivo As String) As String
        ' -r replaces an installed app and keeps its data. The path is quoted so spaces survive.
        Return Ejecutar("-s " & e.Serie & " install -r """ & archivo & """")
    End Function

    Public Function Desinstalar(e As Equipo, paquete As String) As String
        Return Ejecutar("-s " & e.Serie & " uninstall " & paquete)
    End Function

    ' Abre la aplicación en el equipo simulando que el usuario le da al icono.
    Public Sub Abrir(e As Equipo, paquete As String)
        ' monkey sends a single launcher event to the package, and its output is ignored.
        ServicioAdb.Ejecutar(ServicioEquipos.Shell(e, "monkey -p " & paquete & " -c android.intent.category.LAUNCHER 1"))
    End Sub

    Public Function Correcto(salida As String) As Boolean
        ' Multiline lets Success match at the start of any line, because progress lines come
        ' first. Ejecutar joins stdout and stderr, so either one may carry it.
        Return Regex.IsMatch(salida, "^Success", RegexOptions.Multiline)
    End Function

    Public Function FirmaDistinta(salida As String) As Boolean
        Return salida.Contains("INSTALL_FAILED_UPDATE_INCOMPATIBLE") _
            OrElse salida.Contains("INSTALL_PARSE_FAILED_INCONSISTENT_CERTIFICATES") _
            OrElse salida.Contains("signatures do not match")
    End Function

    Public Function Motivo(salida As String) As String
        ' Checks run in order and the first match wins, so a signature conflict takes priority.
        If FirmaDistinta(salida) Then Return "La aplicación instalada está firmada con otra clave."
        If salida.Contains("VERSION_DOWNGRADE") Then Return "El equipo tiene una versión más nueva."
        If salida.Contains("INSUFFICIENT_STORAGE") Then Return "No hay espacio suficiente en el equipo."
        If salida.Contains("OLDER_SDK") Then Return "El Android del equipo es muy antiguo para esta aplicación."
        If salida.Contains("NO_MATCHING_ABIS") Then Return "La aplicación no sirve para el procesador de este equipo."
        If salida.Contains("TEST_ONLY") Then Return "Es un APK de prueba. Genere el APK firmado."
        If salida.Contains("USER_RESTRICTED") OrElse salida.Contains("VERIFICATION_FAILURE") Then _
            Return "El equipo bloqueó la instalación. Revise su pantalla."

        ' Unrecognised failures return adb's own output, trimmed.
        Return salida.Trim()
    End Function

    Private Function Ejecutar(argumentos As String) As String
        Dim info As New ProcessStartInfo(ServicioAdb.Ruta, argumentos) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True}

        Using proc = Process.Start(info)
            ' Both streams are read in the background before waiting, so a full pipe cannot stall
            ' the process during WaitForExit.
            Dim salida = proc.StandardOutput.ReadToEndAsync()
            Dim error_ = proc.StandardError.ReadToEndAsync()
            If Not proc.WaitForExit(MilisegundosInstalar) Then
                ' On timeout the process is killed and nothing is returned.
                proc.Kill()
                Throw New TimeoutException("El equipo no respondió a tiempo.")
            End If
            Return salida.Result & Environment.NewLine & error_.Result
        End Using
    End Function

End Module
