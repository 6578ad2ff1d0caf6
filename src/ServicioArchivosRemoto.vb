' Archivos del equipo a través del agente remoto (modo remoto), sin adb en el celular.
' Cada pedido va por la pantalla abierta del equipo y los datos viajan por tandas.
Friend Module ServicioArchivosRemoto
    ''' <summary>
    ''' Size of each piece sent by Enviar: a 100000-byte file goes as pieces at 0, 49152 and 98304,
    ''' and the last piece is 1696 bytes long.
    ''' </summary>
    Private Const Pedazo = 49152  ' 48 KB por pedazo

    ' Una petición al agente remoto: hay que tener abierta la pantalla del equipo (una conexión).
    Private Function Pedir(e As Equipo, op As String, ruta As String, Optional mas As String = "") As String
        ' Every request needs the viewer open for this device's remote id. Without one, this
        ' throws an IOException, so every operation in this module fails the same way.
        Dim visor = VisorRemoto.De(e.RemotoId)
        ' Extra fields in mas are appended as they stand, so callers must start mas with a comma.
        If visor IsNot Nothing Then Return visor.PedirArchivo("op:'" & op & "',ruta:" & Json.Cadena(ruta) & mas)
        Throw New IO.IOException("Abra la pantalla del equipo (botón Ver) para usar sus archivos.")
    End Function

    ''' <summary>
    ''' Carpeta del equipo, pedida por tandas: cada respuesta trae el total y una tanda de líneas.
    ''' </summary>
    Public Function Listar(e As Equipo, carpeta As String) As List(Of ArchivoEquipo)
        ' Each answer has the total count on its first line, then one entry per line: type, size,
        ' Unix milliseconds and name, separated by tabs.
        Dim todas As New List(Of ArchivoEquipo)
        Dim desde As Integer = 0
        Dim partes As String()
        Dim total As Integer
        Do
            ' desde is the number of entries already received, so each request asks for the next
            ' batch.
            partes = Pedir(e, "listar", carpeta, ",desde:" & desde).Split({vbLf}, StringSplitOptions.None)
            total = Integer.Parse(partes(0), Globalization.CultureInfo.InvariantCulture)
            ' A negative total means the folder could not be listed, and the caller gets Nothing
            ' rather than an empty list.
            If total < 0 Then Return Nothing
            For Each linea In partes.Skip(1)
                Dim c = linea.Split({vbTab}, StringSplitOptions.None)
                ' Lines with fewer than four fields, such as an empty line, are skipped.
                If c.Length < 4 Then Continue For
                Dim fecha = DateTimeOffset.FromUnixTimeMilliseconds(Long.Parse(c(2),
                    Globalization.CultureInfo.InvariantCulture)).LocalDateTime
                todas.Add(New ArchivoEquipo With {.EsCarpeta = (c(0) = "d"),
                    .Bytes = Long.Parse(c(1), Globalization.CultureInfo.InvariantCulture),
                    .Modificado = fecha.ToString("dd/MM/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture),
                    .Nombre = c(3)})
            Next
            ' With a total of 250 in batches of 100, desde goes 100, 200, 250 and the loop stops.
            ' It also stops if a batch brings no lines.
            desde += partes.Length - 1
        Loop While partes.Length > 1 AndAlso desde < total
        ' Folders come first, then everything is sorted by name ignoring case.
        Return todas.OrderByDescending(Function(a) a.EsCarpeta).ThenBy(Function(a) a.Nombre,
                                                                       StringComparer.CurrentCultureIgnoreCase).ToList
    End Function

    ''' <summary>
    ''' Manda el archivo al equipo, pedazo a pedazo; el último pedazo lleva fin:true.
    ''' </summary>
    Public Sub Enviar(e As Equipo, origen As String, carpeta As String, avance As Action(Of Long))
        ' carpeta is joined directly to the file name, so it must already end with the separator.
        Dim ruta As String = carpeta & IO.Path.GetFileName(origen)
        Dim bufer(Pedazo - 1) As Byte
        Using fs As IO.FileStream = IO.File.OpenRead(origen)
            Dim rodando As Boolean
            Do
                Dim pos As Long = fs.Position
                Dim n As Integer = fs.Read(bufer, 0, bufer.Length)
                ' rodando is checked after the read, so the piece that reaches the end goes with
                ' fin:true. An empty file still sends one empty piece with fin:true.
                rodando = (fs.Position < fs.Length)
                ' desde carries this piece's offset so the agent writes it in place.
                Pedir(e, "escribir", ruta, ",desde:" & pos & ",datos:'" &
                     Convert.ToBase64String(bufer, 0, n) & "',fin:" & If(rodando, "false", "true"))
                avance?.Invoke(fs.Position)
            Loop While rodando
        End Using
    End Sub

    ''' <summary>
    ''' Trae un archivo del equipo al destino del PC: el agente lo manda por turnos y cada
    ''' respuesta dice cuántos bytes son en total. Si falla, no queda un archivo a medias.
    ''' </summary>
    Public Sub Traer(e As Equipo, ruta As String, destino As String, avance As Action(Of Long),
                     Optional op As String = "leer")
        Dim listo As Boolean = False
        Try
            ' File.Create truncates any file already at destino.
            Using fs As IO.FileStream = IO.File.Create(destino)
                Do
                    ' Each answer is the total size and base64 data, separated by a tab. desde is
                    ' the number of bytes already written, so each request continues from there.
                    Dim partes = Pedir(e, op, ruta, ",desde:" & fs.Position).Split({vbTab}, StringSplitOptions.None)
                    Dim total = Long.Parse(partes(0), Globalization.CultureInfo.InvariantCulture)
                    Dim datos = Convert.FromBase64String(partes(1))
                    fs.Write(datos, 0, datos.Length)
                    avance?.Invoke(fs.Position)
                    ' The loop ends when the written bytes reach the announced total. A total of 0
                    ' ends it after the first answer.
                    If fs.Position >= total Then Exit Do
                    ' Pidió más pero vino vacío: el archivo cambió o se cortó. No repetir.
                    If datos.Length = 0 Then Throw New IO.IOException("El archivo cambió mientras se traía. Intente otra vez.")
                Loop
            End Using
            ' This is set only after the stream closes without error; any exception leaves it
            ' False.
            listo = True
        Finally
            ' On failure the partial file is deleted, and the exception keeps propagating.
            If Not listo AndAlso IO.File.Exists(destino) Then IO.File.Delete(destino)
        End Try
    End Sub

    ''' <summary>Trae el registro del equipo, todo o solo los errores.</summary>
    Public Sub TraerRegistro(e As Equipo, soloErrores As Boolean, destino As String)
        Traer(e, If(soloErrores, "errores", "todo"), destino, Nothing, "registro")
    End Sub

    ' ¿Está el archivo o la carpeta en el equipo?
    Public Function Existe(e As Equipo, ruta As String) As Boolean
        ' Only the exact answer SI counts as present.
        Return Pedir(e, "existe", ruta) = "SI"
    End Function

    ' Mueve, duplica, borra o crea en el equipo remoto, y lo anota en el registro.
    Public Sub Cambiar(e As Equipo, op As String, ruta As String, Optional destino As String = "")
        Pedir(e, op, ruta, If(destino = "", "", ",destino:" & Json.Cadena(destino)))
        ' The log line is written only after Pedir returns; a failed request throws first.
        Registro.Escribir("[" & e.Modelo & " " & e.Serie & "] " & op & " " & ruta &
                          If(destino = "", "", " -> " & destino))
    End Sub

    ' Espacio del almacén, según el agente remoto: libres y totales.
    Public Sub LeerEspacio(e As Equipo)
        ' The answer is free bytes and total bytes, separated by a tab.
        Dim partes = Pedir(e, "espacio", "").Split({vbTab}, StringSplitOptions.None)
        e.BytesLibres = Long.Parse(partes(0), Globalization.CultureInfo.InvariantCulture)
        e.BytesTotales = Long.Parse(partes(1), Globalization.CultureInfo.InvariantCulture)
    End Sub
End Module
