Partial Public Class FrmConfigurar
    Inherits Form

#Region "Leer y mostrar"

    Private Sub MostrarPreferencias(p As Preferencias)
        ' Raised for the whole fill so that the profile combo is worked out only once, by the
        ' MarcarPerfil call at the end, against the final three values.
        _cargando = True
        _comboResolucion.Valor = Convert.ToString(p.Resolucion)
        _comboBitrate.Valor = Convert.ToString(p.VideoMbps)
        _comboCuadros.Valor = Convert.ToString(p.Cuadros)
        _comboVideoCodec.Valor = p.VideoCodec
        _interEscuchar.Encendido = p.EscucharAudio
        _comboAudioOrigen.Valor = p.AudioOrigen
        _comboAudioCodec.Valor = p.AudioCodec
        _comboAudioBitrate.Valor = Convert.ToString(p.AudioKbps)
        _comboFormato.Valor = p.FormatoVideo
        _interGrabarAudio.Encendido = p.GrabarAudio
        _interMostrar.Encendido = p.MostrarAlTerminar
        _interPortapapeles.Encendido = p.CapturaAlPortapapeles
        _interDespierto.Encendido = p.MantenerDespierto
        _interToques.Encendido = p.MostrarToques
        _interApagar.Encendido = p.ApagarPantalla
        _interApagarAlCerrar.Encendido = p.ApagarAlCerrar
        _interSoloVer.Encendido = p.SoloVer
        _carpeta = p.CarpetaDestino
        ' The tooltip and box get the default path when none is set, but _carpeta keeps "".
        PonerCarpeta(If(_carpeta = "", Ajustes.CarpetaPredeterminada, _carpeta))
        If _cajaServidor IsNot Nothing Then _cajaServidor.Text = p.Servidor
        _interPorEquipo.Encendido = p.CarpetaPorEquipo
        _comboActualizar.Valor = Convert.ToString(p.SegundosActualizar)
        _comboConservar.Valor = Convert.ToString(p.DiasConservar)
        _interOculto.Encendido = p.IniciarOculto
        _cargando = False
        MarcarPerfil()
    End Sub

    Private Function LeerPreferencias() As Preferencias
        ' Numeric combos go through NumeroDe, so a blank or non-numeric choice is stored as 0
        ' rather than failing.
        Return New Preferencias With {
            .Resolucion = NumeroDe(_comboResolucion),
            .VideoMbps = NumeroDe(_comboBitrate),
            .Cuadros = NumeroDe(_comboCuadros),
            .VideoCodec = _comboVideoCodec.Valor,
            .EscucharAudio = _interEscuchar.Encendido,
            .AudioOrigen = _comboAudioOrigen.Valor,
            .AudioCodec = _comboAudioCodec.Valor,
            .AudioKbps = NumeroDe(_comboAudioBitrate),
            .FormatoVideo = _comboFormato.Valor,
            .GrabarAudio = _interGrabarAudio.Encendido,
            .MostrarAlTerminar = _interMostrar.Encendido,
            .CapturaAlPortapapeles = _interPortapapeles.Encendido,
            .MantenerDespierto = _interDespierto.Encendido,
            .MostrarToques = _interToques.Encendido,
            .ApagarPantalla = _interApagar.Encendido,
            .ApagarAlCerrar = _interApagarAlCerrar.Encendido,
            .SoloVer = _interSoloVer.Encendido,
            .CarpetaDestino = _carpeta,
            .CarpetaPorEquipo = _interPorEquipo.Encendido,
            .SegundosActualizar = NumeroDe(_comboActualizar),
            .DiasConservar = NumeroDe(_comboConservar),
            .IniciarOculto = _interOculto.Encendido,
            .Servidor = If(_cajaServidor Is Nothing, "", _cajaServidor.Text.Trim())
        }
    End Function

    ' Número elegido en un desplegable de números (0 si no hay uno válido).
    Private Shared Function NumeroDe(lista As Desplegable) As Integer
        Dim n As Integer
        ' TryParse leaves n at 0 when it fails, e.g. "" or "auto" both give 0.
        Return If(Integer.TryParse(lista.Valor, n), n, 0)
    End Function

    ' Dato elegido en un desplegable con opciones de texto.
    Private Shared Function ValorDe(lista As Desplegable) As String
        Return lista.Valor
    End Function

    Private Sub MarcarPerfil()
        If _cargando Then Return
        ' Builds the same key the profile entries carry, resolution|bitrate|frames; for example
        ' 1080, 8 and 60 give "1080|8|60".
        Dim clavePerfil = ValorDe(_comboResolucion) & "|" & ValorDe(_comboBitrate) & "|" & ValorDe(_comboCuadros)
        Dim anterior = _cargando
        _cargando = True
        Dim marcado = ""
        ' Exact text match only: if no entry equals the key, marcado stays "" and the profile
        ' combo shows no profile, which is the custom case.
        For i = 0 To _comboPerfil.Cantidad - 1
            If _comboPerfil.ValorEn(i) = clavePerfil Then
                marcado = clavePerfil
                Exit For
            End If
        Next
        ' Setting the value here would run AplicarPerfil again if its change event is wired to it;
        ' the flag set just before makes that call return.
        _comboPerfil.Valor = marcado
        _cargando = anterior
    End Sub

    Private Sub AplicarPerfil()
        If _cargando Then Return
        Dim trozos = _comboPerfil.Valor.Split("|"c)
        ' An empty or malformed choice, such as the "" set by MarcarPerfil, splits into one
        ' piece and is ignored, so the three combos are left as they are.
        If trozos.Length <> 3 OrElse trozos(0) = "" Then Return
        Dim anterior = _cargando
        _cargando = True
        ' For "1280|4|30" this sets resolution 1280, bitrate 4 and frames 30, with the flag raised
        ' so MarcarPerfil does not run between the three assignments.
        _comboResolucion.Valor = trozos(0)
        _comboBitrate.Valor = trozos(1)
        _comboCuadros.Valor = trozos(2)
        _cargando = anterior
    End Sub

#End Region

#Region "Aplicaciones"

    ' Muestra en las cajas la aplicación elegida de la lista.
    Private Sub MostrarAppElegida()
        Dim i = _listaApps.Indice
        ' A selection past the end of the catalogue still enables removal, but the boxes are left
        ' untouched; QuitarAplicacion checks the range itself.
        _btnQuitarApp.Enabled = i >= 0
        If i >= 0 AndAlso i < _aplicaciones.Count Then
            _cajaNombre.Text = _aplicaciones(i).Nombre
            _cajaPaquete.Text = _aplicaciones(i).Paquete
        End If
    End Sub

    ' Refresca la lista visible a partir de la biblioteca interna.
    Private Sub MostrarAplicaciones()
        Dim nombres As New List(Of String)()
        Dim paquetes As New List(Of String)()
        For Each a In _aplicaciones
            nombres.Add(a.Nombre)
            paquetes.Add(a.Paquete)
        Next
        ' The current selection is passed through so a refresh keeps the chosen row.
        _listaApps.Fijar(nombres, paquetes, _listaApps.Indice)
        ' After a removal the old index may point past the last row, so the selection is dropped.
        If _listaApps.Indice >= _aplicaciones.Count Then _listaApps.Elegir(-1)
        _btnQuitarApp.Enabled = _listaApps.Indice >= 0
    End Sub

    ' Agrega la aplicación de las cajas y, si había una elegida, la reemplaza.
    Private Sub AgregarAplicacion()
        ' The name loses every | and # character, so the stored name never contains them.
        Dim nombre = _cajaNombre.Text.Replace("|", "").Replace("#", "").Trim()
        Dim paquete = _cajaPaquete.Text.Trim()
        If nombre = "" OrElse Not ServicioEquipos.PaqueteValido(paquete) Then
            Mensajes.Aviso(Me, "Faltan datos", "Escriba el nombre y el paquete de Android (por ejemplo com.pridara.sim).", Simbolo.Informacion)
            Return
        End If
        Dim i = _listaApps.Indice
        ' With nothing selected, an app whose package matches ignoring case is replaced instead of
        ' added twice, so "Com.Ejemplo.App" overwrites "com.ejemplo.app".
        If i < 0 Then i = _aplicaciones.FindIndex(
            Function(x) x.Paquete.Equals(paquete, StringComparison.OrdinalIgnoreCase))
        Dim app As New Aplicacion With {.Nombre = nombre, .Paquete = paquete}
        If i < 0 Then
            _aplicaciones.Add(app)
            i = _aplicaciones.Count - 1
        Else
            ' With a row selected, that row is overwritten even when the package differs, so
            ' editing a package renames the entry instead of adding one.
            _aplicaciones(i) = app
        End If
        ' Nada queda elegido, como las cajas vacías: la próxima se agrega en vez de reemplazar esta.
        _listaApps.Elegir(-1)
        MostrarAplicaciones()
        _cajaNombre.Text = ""
        _cajaPaquete.Text = ""
    End Sub

    Private Sub QuitarAplicacion()
        Dim i = _listaApps.Indice
        If i < 0 OrElse i >= _aplicaciones.Count Then Return
        _aplicaciones.RemoveAt(i)
        ' Deselecting first keeps MostrarAplicaciones from highlighting the row that slid into the
        ' removed position.
        _listaApps.Elegir(-1)
        MostrarAplicaciones()
        _cajaNombre.Text = ""
        _cajaPaquete.Text = ""
    End Sub

#End Region

#Region "Carpeta Windows"

    Private Sub CambiarCarpeta()
        Dim inicio = If(_carpeta = "", Ajustes.CarpetaPredeterminada, _carpeta)
        Using d As New FolderBrowserDialog()
            d.Description = "Carpeta de destino"
            d.SelectedPath = inicio
            ' Cancelling leaves _carpeta and the box unchanged.
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            _carpeta = d.SelectedPath
            PonerCarpeta(_carpeta)
        End Using
    End Sub

    ' Pone en la caja el final de la ruta (para que no se salga); la ruta
    ' completa queda en el aviso que sale al acercarse.
    Private Sub PonerCarpeta(ruta As String)
        _cajaCarpeta.Text = FinalDeRuta(ruta)
        _ayudaCajas.SetToolTip(_cajaCarpeta, ruta)
    End Sub

    ' Parte una ruta por sus partes y deja solo la última, así
    ' "C:\Datos\BriveRex" queda como "…\BriveRex".
    Private Shared Function FinalDeRuta(ruta As String) As String
        ' Trailing backslashes are dropped first so "C:\Datos\" still ends in "Datos"; Nothing is
        ' treated as empty.
        Dim r = If(ruta, "").TrimEnd("\"c)
        If r = "" Then Return ""
        Dim partes = r.Split("\"c)
        Dim final = partes(partes.Length - 1)
        ' A path with one part comes back bare: "C:\" trims to "C:" and is shown as "C:".
        Return If(partes.Length <= 1, final, "…\" & final)
    End Function

#End Region

#Region "Exportar, importar y guardar"

    ' Guarda en un archivo lo que hay ahora elegido (aún sin guardar del todo).
    Private Sub Exportar()
        Using d As New SaveFileDialog()
            d.Filter = "Configuración|*.txt"
            d.FileName = "configuracion-briverex.txt"
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Only the preferences built from the controls are written; the app catalogue, the
                ' client, startup with Windows and the remote PC name are not part of the file.
                LeerPreferencias().Escribir(d.FileName)
            Catch ex As Exception
                Informar(ex)
            End Try
        End Using
    End Sub

    ' Carga un archivo exportado y pone en la ventana lo que traiga.
    Private Sub Importar()
        Using d As New OpenFileDialog()
            d.Filter = "Configuración|*.txt"
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' If reading the file throws, the window keeps its current values.
                MostrarPreferencias(Preferencias.Leer(d.FileName))
                ' _aplicaciones is not changed by the import; this only redraws the list.
                MostrarAplicaciones()
            Catch ex As Exception
                Informar(ex)
            End Try
        End Using
    End Sub

    Private Sub Guardar()
        Try
            ' A non-empty answer is the message shown to the user, and nothing is saved in that
            ' case.
            Dim mal = ServicioRemoto.RevisarServidor(If(_cajaServidor Is Nothing, "", _cajaServidor.Text))
            If mal <> "" Then
                Mensajes.Aviso(Me, "Servidor", mal, Simbolo.Informacion)
                Return
            End If
            LeerPreferencias().Guardar()
            ' The client box is only written while the remote service is not active.
            If Not ServicioRemoto.Actual.Activo Then Ajustes.Cliente = _cajaCliente.Text
            ServicioEquipos.GuardarCatalogo(_aplicaciones)
            ServicioInicio.ConWindows = _interConWindows.Encendido
            If _cajaNombrePcRemota IsNot Nothing Then
                ServicioRemoto.Actual.NombrePc = _cajaNombrePcRemota.Text.Trim()
                ServicioRemoto.Guardar()
            End If
            ' Set last, after every save has succeeded, so the modal window closes with OK only on
            ' full success; an exception keeps it open with the earlier steps already saved.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Informar(ex)
        End Try
    End Sub

#End Region

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' components is disposed only on an explicit Dispose, not from the finalizer path.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
