Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Builds one device's error report as a ZIP and returns its path. Generar fills a temporary folder
''' with the screenshot, the crash and full logs, a log filtered to the app, storage and network
''' text and an HTML summary, then zips the folder and deletes it. A remote device takes its
''' screenshot from the file the caller passes and its logs from ServicioArchivosRemoto. A local one
''' gets everything from adb. PaqueteDe decides whether the filtered log is written.
''' </summary>
Module ServicioReporte

    '''Arma un ZIP con la descripcion del caso, la pantalla y los registros del equipo.
    Public Function Generar(e As Equipo, caso As DatosCaso, Optional pantalla As String = "") As String
        Dim archivo = ServicioPantalla.NombreArchivo("Reporte", e, ".zip")
        ' The work folder takes the ZIP's name without extension inside the temp folder. Finally
        ' removes it even when a step throws, and then the exception reaches the caller with no
        ' path returned.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(archivo))
        Directory.CreateDirectory(dir)

        Try
            Dim prefijo = "-s " & e.Serie & " "
            Dim errores = Path.Combine(dir, "registro-errores.txt")
            Dim completo = Path.Combine(dir, "registro-completo.txt")

            If e.EsRemoto Then
                '--- En remoto todo viene del servidor ---
                File.Copy(pantalla, Path.Combine(dir, "pantalla.png"))
                ServicioArchivosRemoto.TraerRegistro(e, True, errores)
                ServicioArchivosRemoto.TraerRegistro(e, False, completo)
            Else
                ServicioAdb.GuardarSalida(prefijo & "exec-out screencap -p", Path.Combine(dir, "pantalla.png"))
                ServicioAdb.GuardarSalida(prefijo & "logcat -b crash -d -v time", errores)
                ' -d makes logcat dump and exit instead of streaming; the full log is capped by -t
                ' at its last 5000 lines.
                ServicioAdb.GuardarSalida(prefijo & "logcat -d -v time -t 5000", completo)
            End If

            '--- Solo las lineas que mencionan la app ---
            Dim paquete = PaqueteDe(caso.Aplicacion)
            ' An empty package means no registro-aplicacion.txt at all; otherwise every full-log
            ' line containing the package text, case-sensitively, is kept.
            If paquete <> "" Then
                File.WriteAllLines(Path.Combine(dir, "registro-aplicacion.txt"),
                    File.ReadLines(completo).Where(Function(l) l.Contains(paquete)).ToArray())
            End If

            '--- Espacio y red del equipo ---
            Dim equipoTxt As String
            If e.EsRemoto Then
                ' LeerEspacio must run first because it fills BytesLibres and BytesTotales on this
                ' same Equipo, which the text below reads.
                ServicioEquipos.LeerEspacio(e)
                equipoTxt = "--- Espacio ---" & Environment.NewLine &
                            "Libre: " & CStr(e.BytesLibres) & " de " & CStr(e.BytesTotales) & " bytes" & Environment.NewLine &
                            "--- Red ---" & Environment.NewLine & e.Red
            Else
                equipoTxt = "--- Espacio ---" & Environment.NewLine &
                            ServicioAdb.Ejecutar(ServicioEquipos.Shell(e, "df /data")) &
                            "--- Red ---" & Environment.NewLine &
                            ServicioAdb.Ejecutar(ServicioEquipos.Shell(e, "ip -f inet addr"))
            End If
            File.WriteAllText(Path.Combine(dir, "equipo.txt"), equipoTxt, System.Text.Encoding.UTF8)

            File.WriteAllText(Path.Combine(dir, "reporte.html"), Documento(e, caso), System.Text.Encoding.UTF8)

            ' CreateFromDirectory throws if a file already exists at archivo, so the name must be
            ' new.
            ZipFile.CreateFromDirectory(dir, archivo)
        Finally
            Directory.Delete(dir, True)
        End Try
        Return archivo
    End Function

    '''El texto de aplicación puede ser el nombre de la app o su paquete
    Private Function PaqueteDe(texto As String) As String
        ' A case-insensitive match on a catalog app name wins; otherwise the text itself is used
        ' only if PaqueteValido accepts it, and anything else gives "".
        Dim app = ServicioEquipos.Catalogo().
            FirstOrDefault(Function(a) String.Equals(a.Nombre, texto, StringComparison.OrdinalIgnoreCase))
        If app IsNot Nothing Then Return app.Paquete
        Return If(ServicioEquipos.PaqueteValido(texto), texto, "")
    End Function

    Private Function Fila(titulo As String, valor As String) As String
        ' Both cells are HTML-encoded, so customer text containing "<" or "&" shows literally
        ' instead of breaking the table.
        Return "<tr><th>" & Net.WebUtility.HtmlEncode(titulo) & "</th>" &
               "<td>" & Net.WebUtility.HtmlEncode(valor) & "</td></tr>"
    End Function

    Private Function Documento(e As Equipo, caso As DatosCaso) As String
        Dim programa = If(caso.Aplicacion = "", "No indicada", caso.Aplicacion)
        ' The image uses a relative path, which resolves because the page and pantalla.png sit in
        ' the same folder of the ZIP.
        Return "<!DOCTYPE html><html lang=""es""><head><meta charset=""utf-8"">" &
               "<title>Reporte de error</title><style>body{font-family:Segoe UI,Arial;margin:30px;color:#222}" &
               "h1{color:#007cb0;margin-bottom:0}table{border-collapse:collapse;margin:16px 0}" &
               "th,td{border:1px solid #ccc;padding:6px 12px;text-align:left}img{max-width:320px;border:1px solid #ccc}</style></head><body>" &
               "<h1>Servicios Técnicos Ejemplo</h1><div>Reporte de error · 5550-0100 · soporte@empresa.example</div>" &
               "<table>" &
               Fila("Cliente", caso.Cliente) & Fila("Caso", caso.Caso) &
               Fila("Fecha", Date.Now.ToString("dd/MM/yyyy HH:mm")) &
               Fila("Equipo", e.Modelo) & Fila("Serie", e.NumeroSerie) &
               Fila("Android", e.Android) & Fila("Compilación", e.Compilacion) &
               Fila("Batería", e.Bateria) & Fila("Aplicación", programa) &
               Fila("Qué estaba haciendo", caso.Descripcion) &
               "</table><h3>Pantalla al generar el reporte</h3>" &
               "<img src=""pantalla.png"" alt=""Pantalla"">" &
               "</body></html>"
    End Function

End Module
