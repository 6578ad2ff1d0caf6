''' <summary>
''' Conectar por Wi-Fi un equipo que ya se preparó una vez con cable. Las IP recordadas quedan
''' en una lista con botones para conectar y quitar.
''' </summary>
Partial Public Class FrmWifi

    ''' <summary>
    ''' Drawn by PintarCabeza in Pintar under the dialog title.
    ''' </summary>
    Private Const Subtitulo As String = "Para equipos que ya se prepararon una vez con cable."

    ''' <summary>
    ''' The notice starts with this text, so the first Distribuir already measures its wrapped
    ''' height.
    ''' </summary>
    Private Const Ayuda As String = "Después de reiniciar el equipo hay que repetir con cable: tres puntos › Conectar por Wi-Fi. Úselo solo en redes de confianza."

    ''' <summary>
    ''' Shown when ServicioWifi.Conectar returns False without throwing; an exception shows its own
    ''' message instead.
    ''' </summary>
    Private Const SinConexion As String = "No se pudo conectar. Revise que la PC y el equipo estén en la misma red. La primera vez, y después de reiniciar el equipo, hay que conectarlo por cable y usar Conectar por Wi-Fi en sus tres puntos."

    ''' <summary>
    ''' Drawn in the footer and wrapped to the width left of the Cerrar button.
    ''' </summary>
    Private Const NotaPie As String = "El código de emparejamiento de Android 11 no está incluido"

    ''' <summary>
    ''' Built in the constructor rather than by InitializeComponent, so its events are wired with
    ''' AddHandler instead of Handles.
    ''' </summary>
    Private ReadOnly lstAntes As ListaWifi

    ''' <summary>
    ''' Listar replaces this list and hands the same instance to lstAntes, so an index in
    ''' lstAntes.Seleccion is an index into this list.
    ''' </summary>
    Private _recordados As New List(Of EquipoWifi)
    ''' <summary>
    ''' Set by Ocupar while a connection runs; Conectar and lstAntes_PedirQuitar return early while
    ''' it is True, so only one operation runs at a time.
    ''' </summary>
    Private _ocupado As Boolean

    ''' <summary>
    ''' Avisar changes this kind and text together and then relays out, because the notice height
    ''' feeds into Distribuir.
    ''' </summary>
    Private _avisoTipo As TipoAviso = TipoAviso.Ambar
    Private _avisoTexto As String = Ayuda


    ''' <summary>
    ''' Filled by Distribuir and read by Ubicar and Pintar, so they always reflect the last
    ''' Distribuir.
    ''' </summary>
    Private _anchoConectar As Single
    Private _anchoCerrar As Single
    Private _yEtiqueta As Single
    Private _yFila As Single
    Private _yAyuda As Single
    Private _yTitulo As Single
    Private _yLista As Single
    Private _altoLista As Single
    Private _yAviso As Single

    Public Sub New()
        InitializeComponent()

        Icon = Recursos.Icono()
        ' Replaces the literal background set at design time with the footer color shared through
        ' DialogoClaro.
        btnCerrar.Fondo = DialogoClaro.FondoPie

        ' La lista se fabrica aquí mismo: visual, atada a la ventana, y sin tocar el Designer.
        lstAntes = New ListaWifi() With {
            .Name = "lstAntes",
            .TabIndex = 2
        }
        Controls.Add(lstAntes)


        AddHandler lstAntes.Elegido, AddressOf lstAntes_Elegido
        AddHandler lstAntes.PedirConectar, AddressOf lstAntes_PedirConectar
        AddHandler lstAntes.PedirQuitar, AddressOf lstAntes_PedirQuitar

        ' Listar has to run first so that _recordados is filled; the first remembered address then
        ' prefills the IP box.
        Listar()
        If _recordados.Count > 0 Then txtIp.Text = ServicioWifi.DireccionVisible(_recordados(0).Direccion)
    End Sub


    ''' <summary>
    ''' Stacks the sections from top to bottom, storing each top edge, and returns the total height
    ''' including the footer.
    ''' </summary>
    Protected Overrides Function Distribuir() As Single
        _anchoConectar = AnchoDe(btnConectar)
        _anchoCerrar = AnchoDe(btnCerrar)

        ' With two remembered devices the list height is 1 + 2 × 56.7 = 114.4, so the label lands
        ' at 92.05, the IP row at 116.9, the help line at 160.9, the heading at 193.025, the list
        ' at 217.7 and the notice at 217.7 + 114.4 + 14 = 346.1.
        Dim y As Single = 92.05F
        _yEtiqueta = y : y += 24.85F
        _yFila = y : y += 44.0F
        _yAyuda = y : y += 32.125F
        _yTitulo = y : y += 24.675F
        ' Through ListaWifi.AltoPara the list grows with the count up to three rows and scrolls
        ' beyond that.
        _yLista = y : _altoLista = ListaWifi.AltoPara(_recordados.Count) : y += _altoLista + 14.0F
        ' The notice height depends on its text wrapped to 400 units, so each Avisar can change
        ' the dialog's height.
        _yAviso = y : y += AltoAviso(_avisoTexto, 400.0F) + 16.0F

        Return y + AltoPie
    End Function

    Protected Overrides Sub Ubicar()
        Dim forro As Single = CampoTexto.Anillo
        ' The text box is widened by 3 units on every side so its visible box lines up with the
        ' 38-high button; if AnchoDe gives 89, this yields 17, 113.9, 309 × 44, leaving an 8-unit
        ' gap before Conectar at 331.
        Colocar(txtIp, 20.0F - forro, _yFila - forro, 392.0F - _anchoConectar + forro * 2, 38.0F + forro * 2)
        ' Conectar is right-aligned at x = 420 with its measured width, so the longer
        ' "Conectando…" label pushes it left and narrows the text box.
        Colocar(btnConectar, 420.0F - _anchoConectar, _yFila, _anchoConectar, 38.0F)

        Colocar(lstAntes, 20.0F, _yLista, 400.0F, _altoLista)
        ' Must follow Colocar, because Ajustar reads the list's new Width and Height to decide
        ' whether the scroll bar shows.
        lstAntes.Ajustar()


        ' Cerrar is placed from the bottom of the current height, so it follows the footer when
        ' the list or the notice changes size.
        Colocar(btnCerrar, 420.0F - _anchoCerrar, AltoActual - AltoPie + 13.0F, _anchoCerrar, 38.0F)
        Colocar(btnX, AnchoDialogo - 44.0F, 10.0F, 30.0F, 30.0F)

    End Sub

    ''' <summary>
    ''' Paints the static texts at the positions Distribuir stored; only the controls are placed by
    ''' Ubicar.
    ''' </summary>
    Protected Overrides Sub Pintar(g As Graphics)
        PintarCabeza(g, Simbolo.Wifi, Dibujo.AzulClaro, Dibujo.Azul, Text, Subtitulo)

        PintarEtiqueta(g, "Dirección IP del equipo", 20.0F, _yEtiqueta, 0.0F)
        PintarAyuda(g, "La PC y el equipo deben estar en la misma red.", 20.0F, _yAyuda, 0.0F)

        Dibujo.Espaciado(g, "CONECTADOS ANTES", Dibujo.Fuente(11.5F, 600, "Segoe UI"), Dibujo.Tinta3, 20.0F, _yTitulo + 8.3375F, 0.6F)

        PintarAviso(g, _avisoTipo, 20.0F, _yAviso, 400.0F, _avisoTexto, Nothing)
        ' The footnote gets the width left of Cerrar minus a 10-unit gap, so a wider button leaves
        ' it less room.
        PintarNotaPie(g, NotaPie, 400.0F - _anchoCerrar - 10.0F)
    End Sub

    ''' <summary>
    ''' Recomponer is needed rather than a plain repaint, because a longer or shorter text changes
    ''' the notice height and so the dialog layout.
    ''' </summary>
    Private Sub Avisar(tipo As TipoAviso, texto As String)
        _avisoTipo = tipo
        _avisoTexto = texto
        Recomponer()
    End Sub

    ''' <summary>
    ''' The Equipos setter clears the selection, so Marcar runs afterwards to mark again the row
    ''' that matches the IP box.
    ''' </summary>
    Private Sub Listar()
        _recordados = ServicioWifi.Recordados()
        lstAntes.Equipos = _recordados
        Marcar()
    End Sub

    ''' <summary>
    ''' Normalises the typed text through ServicioWifi.Direccion and looks for an exact match with a
    ''' stored address; an empty result or no match gives -1, which clears the mark.
    ''' </summary>
    Private Sub Marcar()
        Dim direccion = ServicioWifi.Direccion(txtIp.Text)
        lstAntes.Seleccion = If(direccion = "", -1, _recordados.FindIndex(Function(x) x.Direccion = direccion))
    End Sub

    Private Sub txtIp_TextChanged(sender As Object, e As EventArgs) Handles txtIp.TextChanged
        Marcar()
    End Sub

    ''' <summary>
    ''' Only fills the box; the row mark follows through txtIp_TextChanged.
    ''' </summary>
    Private Sub lstAntes_Elegido(equipo As EquipoWifi)
        txtIp.Text = ServicioWifi.DireccionVisible(equipo.Direccion)
    End Sub

    ''' <summary>
    ''' Ignored while a connection runs; on failure the error is logged, shown in red, and the list
    ''' is left as it was.
    ''' </summary>
    Private Sub lstAntes_PedirQuitar(equipo As EquipoWifi)
        If _ocupado Then Exit Sub
        Try
            ServicioWifi.Olvidar(equipo.Direccion)
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            Avisar(TipoAviso.Rojo, "No se pudo quitar. " & ex.Message)
            Exit Sub
        End Try
        ' After a successful removal the list is reloaded and the dialog relaid out, because the
        ' list height can shrink by a row.
        Listar()
        Recomponer()
    End Sub

    ''' <summary>
    ''' Formats the last-use time: empty when missing, "hoy HH:mm" for today, "ayer HH:mm" for
    ''' yesterday, day/month within the current year, and day/month/year otherwise; a use at 9:05
    ''' today gives "hoy 09:05".
    ''' </summary>
    Private Shared Function Cuando(fecha As Date?) As String
        If Not fecha.HasValue Then Return ""
        Dim f As Date = fecha.Value
        Dim hoy As Date = Date.Today
        Dim hora As String = f.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
        If f.Date = hoy Then Return "hoy " & hora
        If f.Date = hoy.AddDays(-1) Then Return "ayer " & hora
        Return f.ToString(If(f.Year = hoy.Year, "dd/MM", "dd/MM/yyyy"), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Also relays out, since Distribuir measures btnConectar, and its label changes between
    ''' "Conectar" and "Conectando…".
    ''' </summary>
    Private Sub Ocupar(si As Boolean)
        _ocupado = si
        btnConectar.Enabled = Not si
        btnConectar.Text = If(si, "Conectando…", "Conectar")
        lstAntes.Enabled = Not si
        Recomponer()
    End Sub

    Private Sub FrmWifi_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        txtIp.Enfocar()
    End Sub

    Private Sub btnX_Click(sender As Object, e As EventArgs) Handles btnX.Click
        Close()
    End Sub


    ''' <summary>
    ''' Async Sub because it is an event handler; an unusable address stops with a red notice before
    ''' anything is started.
    ''' </summary>
    Private Async Sub btnConectar_Click(sender As Object, e As EventArgs) Handles btnConectar.Click
        Dim direccion As String = ServicioWifi.Direccion(txtIp.Text)
        If direccion = "" Then
            Avisar(TipoAviso.Rojo, "Escriba una IP válida, por ejemplo 192.168.1.40")
            txtIp.Enfocar()
            Exit Sub
        End If
        ' A remembered model is reused so that Conectar only reads the model from the device when
        ' none is known.
        Dim r = _recordados.FirstOrDefault(Function(x) x.Direccion = direccion)
        Await Conectar(direccion, If(r?.Modelo, ""))
    End Sub

    Private Async Sub lstAntes_PedirConectar(equipo As EquipoWifi)
        Await Conectar(equipo.Direccion, equipo.Modelo)
    End Sub

    ''' <summary>
    ''' Marks the dialog busy, runs the blocking connect off the UI thread and, on success, records
    ''' the device and closes the dialog; on failure it shows a red notice and frees the dialog
    ''' again.
    ''' </summary>
    Private Async Function Conectar(direccion As String, modelo As String) As Task
        If _ocupado Then Exit Function
        Ocupar(True)
        Avisar(TipoAviso.Azul, "Conectando con " & ServicioWifi.DireccionVisible(direccion) & "…")

        Try
            ' After each Await, execution resumes on the UI thread under the Windows Forms
            ' synchronization context, so controls can be touched below.
            Dim ok As Boolean = Await Task.Run(Function() ServicioWifi.Conectar(direccion))
            If ok Then
                ' "Equipo" is the fallback stored when no model could be read, so those entries
                ' try reading it again on every successful connection.
                If modelo = "" OrElse modelo = "Equipo" Then
                    Dim real As String = Await Task.Run(Function() ServicioWifi.LeerModelo(direccion))
                    modelo = If(real <> "", real, "Equipo")
                End If
                ' Runs before the IsDisposed check, so a successful connection is remembered even
                ' if the dialog was closed while waiting.
                ServicioWifi.Recordar(modelo, direccion)
            End If
            ' The user can close the dialog during an Await; after that, no control may be
            ' touched.
            If IsDisposed Then Exit Function
            If ok Then
                ' On success the dialog closes without calling Ocupar(False).
                Close()
                Exit Function
            End If
            Avisar(TipoAviso.Rojo, SinConexion)
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
            If IsDisposed Then Exit Function
            Avisar(TipoAviso.Rojo, "No se pudo conectar. " & ex.Message)
        End Try
        ' Reached only after a failure with the dialog still open, so the button and list become
        ' usable again.
        Ocupar(False)
    End Function

    ''' <summary>La lista con los equipos recordados, pintada igual que el resto de la app.</summary>
    Private Class ListaWifi
        Inherits Control

        ''' <summary>
        ''' Row pitch in logical units: a 55.7-high row plus a 1-unit divider gap; row i starts at 1
        ''' + i × Paso, after a 1-unit top border.
        ''' </summary>
        Public Const Paso As Single = 56.7F


        ''' <summary>
        ''' The 1-unit difference from Paso is the gap where PintarFila draws the divider and where
        ''' Buscar finds no row.
        ''' </summary>
        Private Const AltoFila As Single = 55.7F


        ''' <summary>
        ''' Number of rows AltoPara makes room for; more rows than this need the scroll bar.
        ''' </summary>
        Private Const Visibles As Integer = 3

        Private Const Vacia As String = "Todavía no se ha conectado ningún equipo por Wi-Fi."

        Private Shared ReadOnly Resaltado As Color = Color.FromArgb(241, 248, 252)

        ''' <summary>
        ''' The scroll bar's Value is in device pixels, not logical units, which is why OnPaint and
        ''' Buscar divide it by the screen scale.
        ''' </summary>
        Private ReadOnly _barra As New VScrollBar()
        Private _equipos As New List(Of EquipoWifi)
        Private _seleccion As Integer = -1
        Private _filaEncima As Integer = -1
        ''' <summary>
        ''' Hover target as Buscar reports it: 0 for none, 1 for Conectar, 2 for Quitar.
        ''' </summary>
        Private _botonEncima As Integer


        ''' <summary>
        ''' Starting widths used until MedirBotones measures the real labels.
        ''' </summary>
        Private _anchoConectar As Single = 79.0F, _anchoQuitar As Single = 64.0F


        Public Event Elegido(equipo As EquipoWifi)
        Public Event PedirConectar(equipo As EquipoWifi)
        Public Event PedirQuitar(equipo As EquipoWifi)

        Public Sub New()
            ' Selectable and TabStop let the list take focus, so it gets keyboard and wheel input.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            TabStop = True
            _barra.Visible = False
            _barra.TabStop = False
            AddHandler _barra.ValueChanged, Sub(o, a) Invalidate()
            Controls.Add(_barra)
        End Sub

        ''' <summary>Lo que debe medir la lista para los equipos dados.</summary>
        Public Shared Function AltoPara(cantidad As Integer) As Single
            ' At least one row so the empty message has room, at most Visibles rows: 0 devices
            ' gives 57.7, 2 give 114.4, and 5 give 171.1 and scroll.
            Return 1.0F + Math.Max(1, Math.Min(cantidad, Visibles)) * Paso
        End Function

        Public Property Equipos() As List(Of EquipoWifi)
            Get
                Return _equipos
            End Get
            Set
                ' Nothing becomes an empty list; selection and hover are reset because old indexes
                ' may not fit the new list.
                _equipos = If(Value, New List(Of EquipoWifi))
                _seleccion = -1
                _filaEncima = -1
                _botonEncima = 0
                Invalidate()
            End Set
        End Property


        Public Property Seleccion() As Integer
            Get
                Return _seleccion
            End Get
            Set
                ' Any out-of-range index becomes -1; a valid one is scrolled into view.
                _seleccion = If(Value >= 0 AndAlso Value < _equipos.Count, Value, -1)
                AsegurarVisible(_seleccion)
                Invalidate()
            End Set
        End Property


        ''' <summary>
        ''' Ratio between device pixels and logical units; at 144 DPI it is 1.5.
        ''' </summary>
        Private Function EscalaPantalla() As Single
            Using g = CreateGraphics()
                Return g.DpiX / 96.0F
            End Using
        End Function


        ''' <summary>
        ''' Each button is its label width at 13-unit semibold plus 26 units of padding;
        ''' BotonConectar and BotonQuitar use these widths.
        ''' </summary>
        Private Sub MedirBotones(g As Graphics)
            Dim f = Dibujo.Fuente(13.0F, 600, "Segoe UI")
            _anchoConectar = 26.0F + Dibujo.Medir(g, "Conectar", f)
            _anchoQuitar = 26.0F + Dibujo.Medir(g, "Quitar", f)
        End Sub


        ''' <summary>
        ''' Measures the buttons and shows the scroll bar only when the content is taller than the
        ''' control; with 4 rows at 96 DPI the content is ceil(4 × 56.7 + 1) = 228 pixels, so a
        ''' 171-pixel list scrolls, with Maximum 227, LargeChange 171 and reachable values 0 to 57.
        ''' </summary>
        Public Sub Ajustar()
            Dim escala As Single = EscalaPantalla()
            Using g = CreateGraphics()
                Dibujo.Preparar(g)
                MedirBotones(g)
            End Using

            Dim total As Integer = CInt(Math.Ceiling((_equipos.Count * Paso + 1.0F) * escala))
            Dim conBarra As Boolean = total > Height

            _barra.Visible = conBarra
            If conBarra Then
                Dim ancho As Integer = SystemInformation.VerticalScrollBarWidth
                _barra.SetBounds(Width - 1 - ancho, 1, ancho, Math.Max(0, Height - 2))
                _barra.Minimum = 0
                _barra.Maximum = Math.Max(0, total - 1)
                _barra.LargeChange = Math.Max(1, Height)
                _barra.SmallChange = Math.Max(1, CInt(Math.Round(Paso * escala)))
                ' Clamps the current position so that a shorter list does not stay scrolled past
                ' its end; total − Height equals Maximum − LargeChange + 1.
                _barra.Value = Math.Min(_barra.Value, Math.Max(0, total - Height))
            Else
                _barra.Value = 0
            End If

            AsegurarVisible(_seleccion)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Scrolls the least needed so that the row's pixel span fits the view: up if the row
        ''' starts above it, down if it ends below it, never past the last reachable position.
        ''' </summary>
        Private Sub AsegurarVisible(fila As Integer)
            If fila < 0 OrElse Not _barra.Visible Then Exit Sub
            Dim escala As Single = EscalaPantalla()
            Dim arriba As Integer = CInt(Math.Round((1.0F + fila * Paso) * escala))
            Dim abajo As Integer = CInt(Math.Ceiling((1.0F + fila * Paso + AltoFila) * escala))
            ' A scroll bar only reaches Maximum − LargeChange + 1 through user input, so
            ' programmatic moves are clamped to the same bound.
            Dim maxima As Integer = Math.Max(0, _barra.Maximum - _barra.LargeChange + 1)
            If arriba < _barra.Value Then
                _barra.Value = Math.Max(0, arriba)
            ElseIf abajo > _barra.Value + Height Then
                _barra.Value = Math.Min(maxima, abajo - Height)
            End If
        End Sub

        ''' <summary>
        ''' Right edge of the row area in logical units: the scroll bar's left edge when it shows,
        ''' otherwise the width minus the 1-unit border.
        ''' </summary>
        Private Function Limite(escala As Single) As Single
            Return If(_barra.Visible, _barra.Left / escala, Width / escala - 1.0F)
        End Function

        ''' <summary>
        ''' Both buttons are 32 high and centred in the row; Quitar sits 12 units from the right
        ''' edge, and Conectar 6 units to its left.
        ''' </summary>
        Private Function BotonQuitar(arriba As Single, fin As Single) As RectangleF
            Return New RectangleF(fin - 12.0F - _anchoQuitar, arriba + (AltoFila / 2) - 16.0F, _anchoQuitar, 32.0F)
        End Function

        Private Function BotonConectar(arriba As Single, fin As Single) As RectangleF
            Return New RectangleF(fin - 12.0F - _anchoQuitar - 6.0F - _anchoConectar, arriba + (AltoFila / 2) - 16.0F, _anchoConectar, 32.0F)
        End Function


        ''' <summary>
        ''' Hit test: converts the point into logical content coordinates, adding the scroll offset,
        ''' and returns the row or -1. At 96 DPI with no scrolling, y = 60 gives row 1, while y =
        ''' 57.5 lands in the divider gap after row 0 and gives -1.
        ''' </summary>
        Private Function Buscar(punto As Point, ByRef boton As Integer) As Integer
            boton = 0
            Dim escala As Single = EscalaPantalla()
            Dim x As Single = punto.X / escala
            Dim y As Single = (punto.Y + _barra.Value) / escala
            If _equipos.Count = 0 OrElse y < 1.0F Then Return -1
            Dim i As Integer = CInt(Math.Floor((y - 1.0F) / Paso))
            If i < 0 OrElse i >= _equipos.Count Then Return -1
            If (y - 1.0F) - i * Paso >= AltoFila Then Return -1
            If _barra.Visible AndAlso punto.X >= _barra.Left Then Return -1


            Dim arriba As Single = 1.0F + i * Paso
            Dim fin As Single = Limite(escala)
            If BotonConectar(arriba, fin).Contains(x, y) Then
                boton = 1
            ElseIf BotonQuitar(arriba, fin).Contains(x, y) Then
                boton = 2
            End If
            Return i
        End Function

        ''' <summary>
        ''' Claims these keys so they reach OnKeyDown instead of being used for dialog navigation;
        ''' otherwise Enter would press the AcceptButton.
        ''' </summary>
        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Select Case keyData
                Case Keys.Down, Keys.Up, Keys.Enter, Keys.Delete : Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If _equipos.Count = 0 Then Exit Sub
            Select Case e.KeyCode
                Case Keys.Up, Keys.Down
                    ' With no selection, either arrow picks the first row; the result is clamped
                    ' at both ends.
                    Dim i As Integer = If(_seleccion < 0, 0, _seleccion + If(e.KeyCode = Keys.Up, -1, 1))
                    i = Math.Max(0, Math.Min(_equipos.Count - 1, i))
                    Seleccion = i
                    RaiseEvent Elegido(_equipos(i))
                    e.Handled = True
                Case Keys.Enter
                    If _seleccion >= 0 Then RaiseEvent PedirConectar(_equipos(_seleccion))
                    e.Handled = True
                Case Keys.Delete
                    If _seleccion >= 0 Then RaiseEvent PedirQuitar(_equipos(_seleccion))
                    e.Handled = True
            End Select
        End Sub

        ''' <summary>
        ''' On a double click the second press has Clicks = 2, so Quitar and Conectar are requested
        ''' only once, while a press anywhere else on a row just selects it.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then
                Focus()
                Dim boton As Integer
                Dim i As Integer = Buscar(e.Location, boton)
                If i >= 0 Then
                    Dim equipo = _equipos(i)
                    If boton = 2 Then
                        If e.Clicks = 1 Then RaiseEvent PedirQuitar(equipo)
                    Else
                        Seleccion = i
                        RaiseEvent Elegido(equipo)
                        If boton = 1 AndAlso e.Clicks = 1 Then RaiseEvent PedirConectar(equipo)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Double-clicking the row body, outside both buttons, connects.
        ''' </summary>
        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            If e.Button = MouseButtons.Left Then
                Dim boton As Integer
                Dim i As Integer = Buscar(e.Location, boton)
                If i >= 0 AndAlso boton = 0 Then RaiseEvent PedirConectar(_equipos(i))
            End If
        End Sub

        ''' <summary>
        ''' Repaints only when the hovered row or button changes, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim boton As Integer
            Dim i As Integer = Buscar(e.Location, boton)
            Cursor = If(boton <> 0 AndAlso Enabled, Cursors.Hand, Cursors.Default)
            If i <> _filaEncima OrElse boton <> _botonEncima Then
                _filaEncima = i
                _botonEncima = boton
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            _filaEncima = -1
            _botonEncima = 0
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If _barra.Visible Then
                Dim maxima As Integer = Math.Max(0, _barra.Maximum - _barra.LargeChange + 1)
                ' Each wheel notch moves one row step, SmallChange, in the direction of Delta's
                ' sign, within the reachable range.
                _barra.Value = Math.Max(0, Math.Min(maxima, _barra.Value - Math.Sign(e.Delta) * _barra.SmallChange))
            End If
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            If _barra.Visible AndAlso Not ContainsFocus Then Focus() ' Rueda sin hacer clic.
        End Sub

        ''' <summary>
        ''' Repaints so PintarBoton can switch to the disabled colours.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Dibujo.Preparar returns the scale, and the drawing happens in logical units clipped to
        ''' the rounded border, with rows shifted up by the scroll offset converted back from
        ''' pixels.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(Color.White)
            Dim escala As Single = Dibujo.Preparar(g)
            MedirBotones(g)
            Dim ancho As Single = Width / escala
            Dim alto As Single = Height / escala

            Using ruta = Dibujo.Redondeado(New RectangleF(0.5F, 0.5F, ancho - 1.0F, alto - 1.0F), 10.0F)
                Dim estado = g.Save()
                g.SetClip(ruta)

                If _equipos.Count = 0 Then
                    Dibujo.Poner(g, Vacia, Dibujo.Fuente(13.0F, 400, "Segoe UI"), Dibujo.Tinta3, 0, alto / 2, ancho, StringAlignment.Center, StringTrimming.EllipsisCharacter)
                Else
                    g.TranslateTransform(0, -_barra.Value / escala)
                    Dim fin As Single = Limite(escala)

                    ' Every row is painted, and the clip hides those outside the view.
                    For i = 0 To _equipos.Count - 1
                        PintarFila(g, i, 1.0F + i * Paso, ancho, fin)
                    Next
                End If

                ' The state is restored before the border is drawn, so the border is neither
                ' clipped nor shifted by the scroll.
                g.Restore(estado)
                Using p As New Pen(Dibujo.LineaFicha)
                    g.DrawPath(p, ruta)
                End Using
            End Using
        End Sub


        Private Sub PintarFila(g As Graphics, i As Integer, arriba As Single, ancho As Single, fin As Single)
            Dim equipo = _equipos(i)
            Dim resaltada As Boolean = (i = _seleccion)

            If resaltada Then
                Using b As New SolidBrush(Resaltado)
                    g.FillRectangle(b, 0, arriba, ancho, AltoFila)
                End Using
                ' The focus rectangle appears only on the selected row while the list has focus
                ' and focus cues are on.
                If Focused AndAlso ShowFocusCues Then
                    Using p As New Pen(Color.FromArgb(110, Dibujo.Azul))
                        g.DrawRectangle(p, 2.5F, arriba + 1.5F, fin - 5.0F, AltoFila - 3.0F)
                    End Using
                End If
            End If

            Dim centro As Single = arriba + (AltoFila / 2)
            DialogoClaro.PintarIcono(g, Simbolo.Telefono, 13.0F, centro - 7.5F, 15.0F, If(resaltada, Dibujo.Azul, Dibujo.Tinta3))

            Dim boton As RectangleF = BotonConectar(arriba, fin)

            ' Text runs from x = 38, after the icon, to 10 units before the Conectar button, and
            ' is cut with an ellipsis.
            Dim anchoTexto As Single = boton.X - 10.0F - 38.0F
            Dim titulo As String = If(equipo.Modelo = "", "Equipo", equipo.Modelo)
            Dim desde As String = Cuando(equipo.Ultima)

            Dim detalle As String = ServicioWifi.DireccionVisible(equipo.Direccion) & If(desde = "", "", " · " & desde)
            Dibujo.Poner(g, titulo, Dibujo.Fuente(13.0F, 600, "Segoe UI"), Dibujo.TintaFuerte, 38.0F, arriba + 18.425F, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)
            Dibujo.Poner(g, detalle, Dibujo.Fuente(12.0F, 400, "Segoe UI"), Dibujo.Tinta3, 38.0F, arriba + 37.275F, anchoTexto, StringAlignment.Near, StringTrimming.EllipsisCharacter)

            ' Conectar is drawn blue on the selected row and white elsewhere, while Quitar always
            ' uses the footer style.
            PintarBoton(g, boton, "Conectar", If(resaltada, 1, 0), i = _filaEncima AndAlso _botonEncima = 1)
            PintarBoton(g, BotonQuitar(arriba, fin), "Quitar", 2, i = _filaEncima AndAlso _botonEncima = 2)

            ' Dividers go in the 1-unit gap under each row except the last, which borders the
            ' frame.
            If i < _equipos.Count - 1 Then
                Using p As New Pen(Dibujo.LineaDato)
                    g.DrawLine(p, 0, arriba + AltoFila + 0.5F, ancho, arriba + AltoFila + 0.5F)
                End Using
            End If
        End Sub

        ''' <summary>estilo 0 = discreto blanco, 1 = el primario azul de los botones del resto de la app; 2 = como el Cerrar del pie.</summary>
        Private Sub PintarBoton(g As Graphics, r As RectangleF, texto As String, estilo As Integer, encima As Boolean)
            ' The disabled look overrides every style, and a disabled Quitar shows only its text;
            ' style 2 draws its box only under the pointer.
            Dim lleno, linea, tinta As Color
            Dim dibujarCaja As Boolean = True
            If Not Enabled Then
                lleno = Color.FromArgb(238, 241, 243)
                linea = Color.FromArgb(225, 230, 233)
                tinta = Color.FromArgb(154, 165, 171)
                dibujarCaja = estilo <> 2
            ElseIf estilo = 1 Then
                lleno = If(encima, Dibujo.AzulTinta, Dibujo.Azul)
                linea = lleno
                tinta = Color.White
            ElseIf estilo = 2 Then
                lleno = Color.FromArgb(238, 242, 244)
                linea = lleno
                tinta = Dibujo.Tinta2
                dibujarCaja = encima
            Else
                lleno = If(encima, Color.FromArgb(246, 248, 249), Color.White)
                linea = Dibujo.BordeBoton
                tinta = Dibujo.TintaFuerte
            End If

            If dibujarCaja Then Dibujo.Caja(g, New RectangleF(r.X + 0.5F, r.Y + 0.5F, r.Width - 1, r.Height - 1), lleno, linea, 8.0F)
            Dibujo.Poner(g, texto, Dibujo.Fuente(13.0F, 600, "Segoe UI"), tinta, r.X, r.Y + r.Height / 2, r.Width, StringAlignment.Center, StringTrimming.EllipsisCharacter)
        End Sub
    End Class
End Class
