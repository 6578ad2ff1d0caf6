Friend Module ServicioOperaciones

    Private Const Correcto = "SELBENOR_OK"

    ' ¿Está el archivo o la carpeta en el equipo?
    Public Function Existe(e As Equipo, ruta As String) As Boolean
        If e.EsRemoto Then Return ServicioArchivosRemoto.Existe(e, ruta)
        ' "; true" makes the shell succeed either way, so only the printed SI gives the answer.
        Return Ejecutar(e, "[ -e " & Comillas(ruta) & " ] && echo SI; true").Contains("SI")
    End Function

    ' Mueve un archivo de un lugar a otro del equipo.
    Public Sub Mover(e As Equipo, origen As String, destino As String)
        ' Remote devices go through the agent under its own operation name; only local devices use
        ' shell commands.
        If e.EsRemoto Then ServicioArchivosRemoto.Cambiar(e, "mover", origen, destino) : Exit Sub
        Cambiar(e, "mv -f " & Comillas(origen) & " " & Comillas(destino), "Mover " & origen & " -> " & destino)
    End Sub

    ' Igual que Mover pero sin borrar el original.
    Public Sub Duplicar(e As Equipo, origen As String, destino As String)
        If e.EsRemoto Then ServicioArchivosRemoto.Cambiar(e, "copiar", origen, destino) : Exit Sub
        Cambiar(e, "cp -f " & Comillas(origen) & " " & Comillas(destino), "Copiar " & origen & " -> " & destino)
    End Sub

    Public Sub Eliminar(e As Equipo, ruta As String)
        If e.EsRemoto Then ServicioArchivosRemoto.Cambiar(e, "borrar", ruta) : Exit Sub
        Cambiar(e, "rm -f " & Comillas(ruta), "Eliminar " & ruta)
    End Sub

    Public Sub EliminarCarpetaVacia(e As Equipo, ruta As String)
        ' rmdir solo borra carpetas vacías.
        If e.EsRemoto Then ServicioArchivosRemoto.Cambiar(e, "borrar_carpeta", ruta) : Exit Sub
        Try
            Cambiar(e, "rmdir " & Comillas(ruta), "Eliminar carpeta vacía " & ruta)
        Catch ex As IO.IOException When ex.Message.Contains("not empty")
            Throw New IO.IOException("La carpeta no está vacía: " & ruta &
                                     Environment.NewLine & "Elimine primero lo que tiene dentro.")
        End Try
    End Sub

    Public Sub CrearCarpeta(e As Equipo, ruta As String)
        If e.EsRemoto Then ServicioArchivosRemoto.Cambiar(e, "carpeta", ruta) : Exit Sub
        Cambiar(e, "mkdir " & Comillas(ruta), "Crear carpeta " & ruta)
    End Sub

    ' Comillas sencillas para un comando de shell.
    Friend Function Comillas(ruta As String) As String
        ' Each ' becomes '\'' (close, escaped quote, reopen), so a'b turns into 'a'\''b'.
        Return "'" & ruta.Replace("'", "'\''") & "'"
    End Function

    ' Ejecuta el cambio en el equipo; si no confirma con la marca de éxito, falla.
    Private Sub Cambiar(e As Equipo, comando As String, anotacion As String)
        ' The marker is echoed only if the command succeeds, and 2>&1 puts its error text into the
        ' same output for the exception.
        Dim salida = Ejecutar(e, comando & " 2>&1 && echo " & Correcto)
        If Not salida.Contains(Correcto) Then _
            Throw New IO.IOException("El equipo no permitió el cambio: " & salida.Trim())
        ' The change is logged only after the marker is seen.
        Registro.Escribir("[" & e.Modelo & " " & e.Serie & "] " & anotacion)
    End Sub

    Private Function Ejecutar(e As Equipo, comando As String) As String
        ' The whole command is wrapped in double quotes after shell.
        Return ServicioArchivos.Correr("-s " & e.Serie & " shell """ & comando & """", Nothing, False)
    End Function

End Module
