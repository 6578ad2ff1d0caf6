''' <summary>
''' Los archivos de un equipo: recorrer sus carpetas, traer y enviar archivos, crear carpetas,
''' renombrar, copiar y eliminar. Una ventana por equipo; usa ServicioArchivos o, si el equipo es
''' remoto, ServicioArchivosRemoto, y el trabajo con el equipo corre fuera de la ventana.
''' </summary>
Partial Public Class FrmArchivos

    Private ReadOnly _equipo As Equipo
    ''' <summary>La carpeta que se ve; siempre termina en /.</summary>
    Private _carpeta As String = "/sdcard/"
    Private _ocupado As Boolean

    Private Sub New(e As Equipo)
        InitializeComponent()
        Icon = Recursos.Icono()
        _equipo = e
        Text = "Archivos de " & e.Nombre
        lblSubtitulo.Text = e.Nombre & " · " & e.NumeroSerie
        ' Los iconos de carpeta y archivo de la lista, pintados como el resto de la app.
        lstArchivos.SmallImageList = New ImageList With {.ImageSize = New Size(20, 20), .ColorDepth = ColorDepth.Depth32Bit}
        For Each s In {Simbolo.Carpeta, Simbolo.Archivo}
            Dim imagen As New Bitmap(20, 20)
            Using g = Graphics.FromImage(imagen)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.ScaleTransform(0.8F, 0.8F)
                Dibujo.Pintar(g, s, 0, 0, If(s = Simbolo.Carpeta, Colores.Azul, Colores.Texto3))
            End Using
            lstArchivos.SmallImageList.Images.Add(imagen)
        Next
    End Sub

    Public ReadOnly Property Serie As String
        Get
            Return _equipo.Serie
        End Get
    End Property

    ''' <summary>Abre la ventana de archivos del equipo, o trae al frente la que ya está abierta.</summary>
    Public Shared Sub AbrirPara(e As Equipo, dueno As Form)
        Dim abierta = Application.OpenForms.OfType(Of FrmArchivos)().FirstOrDefault(Function(a) a.Serie = e.Serie)
        If abierta Is Nothing Then
            ' Show(dueno): FrmPrincipal busca estas ventanas en sus OwnedForms.
            Dim ventana As New FrmArchivos(e)
            ventana.Show(dueno)
        Else
            abierta.WindowState = FormWindowState.Normal
            abierta.Activate()
        End If
    End Sub

    ''' <summary>Mueve o copia a otro nombre, sin pisar lo que ya esté con ese nombre.</summary>
    Friend Shared Sub Nombrar(e As Equipo, origen As String, destino As String, copiar As Boolean)
        If ServicioOperaciones.Existe(e, destino) Then _
            Throw New IO.IOException("Ya hay un archivo o una carpeta con el nombre " & IO.Path.GetFileName(destino) & ".")
        If copiar Then ServicioOperaciones.Duplicar(e, origen, destino) Else ServicioOperaciones.Mover(e, origen, destino)
    End Sub

    Private Async Sub FrmArchivos_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Await Abrir(_carpeta, True)
    End Sub

    ''' <summary>
    ''' Corre el trabajo con el equipo fuera de la ventana, con la botonera apagada; un error se
    ''' anota y se muestra. Devuelve si terminó bien.
    ''' </summary>
    Private Async Function Hacer(aviso As String, trabajo As Action) As Task(Of Boolean)
        If _ocupado Then Return False
        Ocupar(True, aviso)
        Try
            Await Task.Run(trabajo)
            Return True
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            If Not IsDisposed Then Mensajes.Falla(Me, ex.Message)
            Return False
        Finally
            If Not IsDisposed Then Ocupar(False, "")
        End Try
    End Function

    Private Sub Ocupar(ocupado As Boolean, aviso As String)
        _ocupado = ocupado
        pnlBarra.Enabled = Not ocupado
        UseWaitCursor = ocupado
        lblEstado.Text = aviso
    End Sub

    ' Muestra el avance desde el trabajo que corre fuera de la ventana.
    Private Sub Avanzar(texto As String)
        BeginInvoke(Sub() lblEstado.Text = texto)
    End Sub

    ' El avance de una copia de total bytes, en por ciento.
    Private Function Avance(accion As String, nombre As String, total As Long) As Action(Of Long)
        Return Sub(n) Avanzar(accion & " " & nombre & "… " & If(total > 0, Math.Min(100, n * 100 \ total), 100) & " %")
    End Function

    ''' <summary>Lee la carpeta y la muestra; si no se puede leer, lo avisa solo si se pide.</summary>
    Private Async Function Abrir(carpeta As String, avisar As Boolean) As Task
        Dim lista As List(Of ArchivoEquipo) = Nothing
        If Not Await Hacer("Leyendo " & carpeta & "…", Sub() lista = If(_equipo.EsRemoto,
                ServicioArchivosRemoto.Listar(_equipo, carpeta), ServicioArchivos.Listar(_equipo, carpeta))) Then Return
        If IsDisposed Then Return
        If lista Is Nothing Then
            If avisar Then Mensajes.Falla(Me, "No se pudo leer la carpeta " & carpeta & " del equipo.")
            Return
        End If
        _carpeta = carpeta
        txtRuta.Text = carpeta
        lstArchivos.BeginUpdate()
        lstArchivos.Items.Clear()
        For Each a In lista
            lstArchivos.Items.Add(New ListViewItem({a.Nombre, If(a.EsCarpeta, "", Tamano(a.Bytes)), a.Modificado},
                                                   If(a.EsCarpeta, 0, 1)) With {.Tag = a})
        Next
        lstArchivos.EndUpdate()
        lblEstado.Text = lista.Count & If(lista.Count = 1, " elemento", " elementos")
    End Function

    ' 900 B, 12.3 KB, 4.5 MB, 1.2 GB.
    Private Shared Function Tamano(bytes As Long) As String
        Dim valor As Double = bytes, i = 0
        Do While valor >= 1024 AndAlso i < 3
            valor /= 1024 : i += 1
        Loop
        Return valor.ToString(If(i = 0, "0", "0.0"), Globalization.CultureInfo.InvariantCulture) & " " & {"B", "KB", "MB", "GB"}(i)
    End Function

    Private Function Elegidos() As List(Of ArchivoEquipo)
        Return lstArchivos.SelectedItems.Cast(Of ListViewItem)().Select(Function(i) DirectCast(i.Tag, ArchivoEquipo)).ToList()
    End Function

    ' Pide un nombre con FrmNombre; "" si el usuario desiste.
    Private Function PedirNombre(titulo As String, mensaje As String, actual As String) As String
        Using pedir As New FrmNombre(titulo, mensaje, actual)
            Return If(pedir.ShowDialog(Me) = DialogResult.OK, pedir.Nombre, "")
        End Using
    End Function

    ' Trae los archivos de la carpeta a la de la PC; un nombre que Windows no admite cambia esos caracteres por "-".
    Private Sub TraerTodos(carpeta As String, archivos As List(Of ArchivoEquipo), destino As String)
        For Each a In archivos
            Dim local = IO.Path.Combine(destino, String.Join("-", a.Nombre.Split(IO.Path.GetInvalidFileNameChars())))
            If _equipo.EsRemoto Then
                ServicioArchivosRemoto.Traer(_equipo, carpeta & a.Nombre, local, Avance("Trayendo", a.Nombre, a.Bytes))
            Else
                ServicioArchivos.Traer(_equipo, carpeta & a.Nombre, local, Avance("Trayendo", a.Nombre, a.Bytes))
            End If
        Next
    End Sub

    Private Async Sub lstArchivos_ItemActivate(sender As Object, e As EventArgs) Handles lstArchivos.ItemActivate
        ' Un enlace (como /sdcard) puede ser una carpeta: se prueba a abrirlo sin avisar.
        Dim marcados = Elegidos()
        If marcados.Count = 1 Then Await Abrir(_carpeta & marcados(0).Nombre & "/", marcados(0).EsCarpeta)
    End Sub

    Private Async Sub btnSubir_Click(sender As Object, e As EventArgs) Handles btnSubir.Click
        ' /sdcard/DCIM/ sube a /sdcard/; la raíz se queda en /.
        Dim arriba = _carpeta.Substring(0, _carpeta.TrimEnd("/"c).LastIndexOf("/"c) + 1)
        Await Abrir(If(arriba = "", "/", arriba), True)
    End Sub

    Private Async Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles btnActualizar.Click
        Await Abrir(_carpeta, True)
    End Sub

    Private Async Sub btnTraer_Click(sender As Object, e As EventArgs) Handles btnTraer.Click
        Dim archivos = Elegidos().Where(Function(a) Not a.EsCarpeta).ToList()
        If archivos.Count = 0 Then
            Mensajes.Aviso(Me, "Traer a la PC", "Elija en la lista uno o más archivos.")
            Return
        End If
        Dim carpeta = _carpeta, destino = Ajustes.CarpetaDe(_equipo)
        If Await Hacer("Trayendo…", Sub() TraerTodos(carpeta, archivos, destino)) Then _
            lblEstado.Text = archivos.Count & If(archivos.Count = 1, " archivo traído a ", " archivos traídos a ") & destino & "."
    End Sub

    Private Async Sub btnEnviar_Click(sender As Object, e As EventArgs) Handles btnEnviar.Click
        Dim archivos As String()
        Using elegir As New OpenFileDialog With {.Multiselect = True, .Title = "Enviar al equipo"}
            If elegir.ShowDialog(Me) <> DialogResult.OK Then Return
            archivos = elegir.FileNames
        End Using
        Dim carpeta = _carpeta
        Dim estan As New List(Of String)
        If Not Await Hacer("Revisando…", Sub() estan = archivos.Where(Function(f) _
                ServicioOperaciones.Existe(_equipo, carpeta & IO.Path.GetFileName(f))).ToList()) Then Return
        ' Se pregunta por cada archivo que ya está en el equipo.
        Dim enviar = archivos.Where(Function(f) Not estan.Contains(f) OrElse Mensajes.Confirmar(Me, "¿Reemplazar el archivo?",
            "Ya hay un archivo " & IO.Path.GetFileName(f) & " en " & carpeta & " del equipo. Se reemplazará por el de esta PC.", "Reemplazar")).ToList()
        If enviar.Count = 0 Then Return
        Await Hacer("Enviando…", Sub()
                                     For Each f In enviar
                                         Dim progreso = Avance("Enviando", IO.Path.GetFileName(f), New IO.FileInfo(f).Length)
                                         progreso(0)
                                         If _equipo.EsRemoto Then ServicioArchivosRemoto.Enviar(_equipo, f, carpeta, progreso) Else ServicioArchivos.Enviar(_equipo, f, carpeta, progreso)
                                     Next
                                 End Sub)
        Await Abrir(carpeta, True)
    End Sub

    Private Async Sub btnCarpeta_Click(sender As Object, e As EventArgs) Handles btnCarpeta.Click
        Dim nombre = PedirNombre("Nueva carpeta", "Nombre de la carpeta nueva en " & _carpeta & ":", "")
        If nombre = "" Then Return
        Dim carpeta = _carpeta
        If Await Hacer("Creando la carpeta…", Sub() ServicioOperaciones.CrearCarpeta(_equipo, carpeta & nombre)) Then Await Abrir(carpeta, True)
    End Sub

    Private Async Sub btnRenombrar_Click(sender As Object, e As EventArgs) Handles btnRenombrar.Click, btnCopiar.Click
        Dim copiar = (sender Is btnCopiar)
        Dim marcados = Elegidos()
        ' Copiar es para un archivo (cp sin -r); Renombrar vale también para una carpeta.
        If marcados.Count <> 1 OrElse (copiar AndAlso marcados(0).EsCarpeta) Then
            Mensajes.Aviso(Me, If(copiar, "Copiar", "Renombrar"), If(copiar, "Elija en la lista un solo archivo.", "Elija en la lista un solo archivo o carpeta."))
            Return
        End If
        Dim a = marcados(0), carpeta = _carpeta
        Dim nombre = PedirNombre(If(copiar, "Copiar", "Renombrar"), If(copiar, "Nombre de la copia de ", "Nombre nuevo de ") & a.Nombre & ":",
                                 If(copiar, "Copia de " & a.Nombre, a.Nombre))
        If nombre = "" OrElse nombre = a.Nombre Then Return
        If Await Hacer(If(copiar, "Copiando…", "Renombrando…"), Sub() Nombrar(_equipo, carpeta & a.Nombre, carpeta & nombre, copiar)) Then _
            Await Abrir(carpeta, True)
    End Sub

    Private Async Sub btnEliminar_Click(sender As Object, e As EventArgs) Handles btnEliminar.Click
        Dim marcados = Elegidos()
        If marcados.Count = 0 Then
            Mensajes.Aviso(Me, "Eliminar", "Elija en la lista lo que quiere eliminar.")
            Return
        End If
        Dim copia As Boolean
        Using confirmar As New FrmEliminar(_equipo.Nombre, marcados.Select(Function(a) a.Nombre & If(a.EsCarpeta, "/", "")))
            If confirmar.ShowDialog(Me) <> DialogResult.OK Then Return
            copia = confirmar.GuardarCopia
        End Using
        ' Con copia, los archivos vienen antes a esta PC; las carpetas, que solo se borran si están
        ' vacías, van al final.
        Dim carpeta = _carpeta, destino = Ajustes.CarpetaDe(_equipo)
        Await Hacer("Eliminando…", Sub()
                                       If copia Then TraerTodos(carpeta, marcados.Where(Function(a) Not a.EsCarpeta).ToList(), destino)
                                       For Each a In marcados.OrderBy(Function(m) m.EsCarpeta)
                                           If a.EsCarpeta Then ServicioOperaciones.EliminarCarpetaVacia(_equipo, carpeta & a.Nombre) _
                                               Else ServicioOperaciones.Eliminar(_equipo, carpeta & a.Nombre)
                                       Next
                                   End Sub)
        Await Abrir(carpeta, True)
    End Sub

    Private Sub Barra_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlTitulo.MouseDown, lblTitulo.MouseDown, lblSubtitulo.MouseDown
        If e.Button = MouseButtons.Left Then Ventanas.Arrastrar(Handle)
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Close()
    End Sub

End Class
