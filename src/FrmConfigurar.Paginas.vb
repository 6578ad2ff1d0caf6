Imports System.Globalization

Partial Public Class FrmConfigurar
	Inherits Form

	' El alto de una fila y de una línea de texto, en píxeles "lógicos" (de
	' pantalla de 100 %). Em los pasa a píxeles de la pantalla.

	' Los controles que se crean al construir las páginas; ConstruirSecciones
	' vacía la lista antes de rehacerlas.

	' El panel de estado de la página Remoto: si la PC espera la aprobación del
	' administrador, el aviso y el código de la PC; si ya está aprobada, quién
	' la aprobó y las cuentas de equipos en línea y remotos.
	Private Sub PintarEstadoRemoto(sender As Object, e As PaintEventArgs)
		Dim panel = DirectCast(sender, Panel)
		Dim g = e.Graphics
		g.Clear(Colores.Fondo)
		Dim escala = Dibujo.Preparar(g)
		' The coordinates below use these units, the panel size divided by the factor that
		' Dibujo.Preparar returns; for example, a panel 640 px wide with a factor of 1.25 gives
		' ancho 512.
		Dim ancho = panel.Width / escala
		Dim alto = panel.Height / escala

		' Only the exact text "pendiente" counts as waiting; any other Situacion, including
		' "aprobada", "sesion" or an empty one, takes the approved look and texts.
		Dim esperando = (ServicioRemoto.Situacion = "pendiente")
		Dim fondo As Color, borde As Color, tinta As Color
		If esperando Then
			fondo = Color.FromArgb(255, 248, 234)
			borde = Colores.AmbarBorde
			tinta = Color.FromArgb(107, 67, 0)
		Else
			fondo = Color.FromArgb(240, 249, 242)
			borde = Color.FromArgb(191, 224, 199)
			tinta = Color.FromArgb(29, 90, 44)
		End If
		' Inset by half a unit and one unit smaller, so the border stroke falls inside the panel
		' instead of being cut at its edges.
		Dibujo.Caja(g, New RectangleF(0.5F, 0.5F, ancho - 1.0F, alto - 1.0F), fondo, borde, 10.0F)

		Dibujo.Pintar(g, If(esperando, Simbolo.Alerta, Simbolo.Correcto),
					  16, 32, If(esperando, Dibujo.AmbarTinta, Dibujo.VerdeTinta))
		Dibujo.Poner(g, If(esperando, "Esperando la aprobación del administrador",
										"PC aprobada y en línea"),
					 Dibujo.Fuente(14.5F, 600, "Segoe UI"), tinta, 44, 22, 330,
					 StringAlignment.Near, StringTrimming.EllipsisCharacter)

		' Example: with AprobadoEl, Aprobador and ClienteServidor all empty, the text is «Aprobada
		' el ….»; each part that is filled adds its own phrase before the closing period.
		Dim texto As String
		If esperando Then
			texto = "Pida al administrador que apruebe esta PC."
		Else
			Dim aprobada = FechaDeAprobacion()
			texto = "Aprobada el " & If(aprobada <> "", aprobada, "…")
			If ServicioRemoto.Aprobador <> "" Then texto &= " por " & ServicioRemoto.Aprobador
			If ServicioRemoto.ClienteServidor <> "" Then _
				texto &= ", administrador de " & ServicioRemoto.ClienteServidor
			texto &= "."
		End If
		DialogoClaro.Parrafo(g,
			{Tuple.Create(texto, Dibujo.Fuente(12.5F, 400, "Segoe UI"))},
			44, 36, 366, 16, tinta, True)

		' Si no quedan licencias de PC, se avisa al pie del panel.
		If esperando AndAlso ServicioRemoto.SinCupo Then _
			Dibujo.Poner(g, "No quedan licencias de PC: pida al administrador " &
				"que libere una.", Dibujo.Fuente(12.5F, 600, "Segoe UI"), Dibujo.AmbarTinta,
				44, alto - 14, 366, StringAlignment.Near, StringTrimming.EllipsisCharacter)

		' A vertical separator 186 units from the right edge, 12 units short of the top and
		' bottom; the figures to its right start at ancho - 172.
		Using lapiz As New Pen(Color.FromArgb(120, borde), 1)
			g.DrawLine(lapiz, ancho - 186, 12, ancho - 186, alto - 12)
		End Using
		If esperando Then
			' The label and the code are right-aligned in a column 156 wide that ends 16 units
			' before the right edge.
			Dibujo.Poner(g, "CÓDIGO", Dibujo.Fuente(11, 700, "Segoe UI"), tinta, ancho - 172, 28, 156,
						 StringAlignment.Far, StringTrimming.EllipsisCharacter)
			Dibujo.Poner(g, ServicioRemoto.Codigo, Dibujo.Fuente(24, 700, "Segoe UI"), tinta,
						 ancho - 172, 54, 156, StringAlignment.Far, StringTrimming.EllipsisCharacter)
		Else
			' Without a session both counts show an em dash; the two columns end at ancho - 94 and
			' at ancho - 8.
			Dim conectada = (ServicioRemoto.Sesion IsNot Nothing)
			Dim enLinea = If(conectada, ServicioRemoto.Sesion.EnLinea.ToString(), "—")
			Dim remotos = If(conectada, ServicioRemoto.Sesion.Remotos.ToString(), "—")
			Dibujo.Poner(g, "EN LÍNEA", Dibujo.Fuente(11, 700, "Segoe UI"), tinta, ancho - 172, 28, 78, StringAlignment.Far, StringTrimming.EllipsisCharacter)
			Dibujo.Poner(g, enLinea, Dibujo.Fuente(22, 600, "Segoe UI"), tinta, ancho - 172, 54, 78, StringAlignment.Far, StringTrimming.EllipsisCharacter)
			Dibujo.Poner(g, "REMOTOS", Dibujo.Fuente(11, 700, "Segoe UI"), tinta, ancho - 88, 28, 80, StringAlignment.Far, StringTrimming.EllipsisCharacter)
			Dibujo.Poner(g, remotos, Dibujo.Fuente(22, 600, "Segoe UI"), tinta, ancho - 88, 54, 80, StringAlignment.Far, StringTrimming.EllipsisCharacter)
		End If
	End Sub

	' La fecha en que se aprobó esta PC, leída de AprobadoEl: primero como
	' «yyyy-MM-dd HH:mm:ss» en hora universal y, si no, en cualquier formato
	' estándar. Lo que no se entienda se pinta tal cual.
	Private Shared Function FechaDeAprobacion() As String
		' Reads only ServicioRemoto.AprobadoEl; it needs no instance, which is why it is Shared.
		Dim texto As String = ServicioRemoto.AprobadoEl
		If texto = "" Then Return ""
		Dim fecha As DateTime
		' The exact form is read as universal time and turned into local time before formatting,
		' so near midnight the day shown can differ from the stored one; in the custom format each
		' "/" becomes the date separator of the current culture.
		If DateTime.TryParseExact(texto, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture,
								  DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
								  fecha) Then Return fecha.ToLocalTime().ToString("dd/MM/yyyy")
		' The fallback parse makes no time-zone change; text that neither parse accepts is
		' returned unchanged and painted as is.
		If DateTime.TryParse(texto, CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) _
			Then Return fecha.ToString("dd/MM/yyyy")
		Return texto
	End Function

	' La hilera de pasos del emparejamiento de la página Remoto: una viñeta
	' circular por paso, en verde y con marca cuando ya está hecho.
	Private Sub PintarPasosRemoto(sender As Object, e As PaintEventArgs)
		Dim panel = DirectCast(sender, Panel)
		Dim g = e.Graphics
		g.Clear(Colores.Fondo)
		Dim escala = Dibujo.Preparar(g)

		Dim pasos = {"Clave aceptada", "Aprobación del administrador", "Clave propia de la PC", "Sesión iniciada"}
		Dim hechos = PasosHechos()
		Dim letraPaso = Dibujo.Fuente(12.5F, 600, "Segoe UI")
		' Steps are laid out left to right from x = 2, all centred on half the panel height in
		' logical units.
		Dim x As Single = 2
		Dim centroY = panel.Height / escala / 2
		' Each step takes a circle 18 wide, its label at x + 24, then x moves on by 24 + label
		' width + 4, and a connector adds 18 more except after the last step; a label 100 wide
		' moves the next step from 2 to 148.
		For i As Integer = 0 To pasos.Length - 1
			Dim tinta = If(hechos(i), Colores.Verde, Colores.Texto3)
			' A finished step is filled in Verde with no outline; a pending one is filled in white
			' and outlined in Borde2.
			Using pincel As New SolidBrush(If(hechos(i), Colores.Verde, Color.White))
				Using lapiz As New Pen(If(hechos(i), Colores.Verde, Colores.Borde2), 1.4F)
					g.FillEllipse(pincel, x, centroY - 9, 18, 18)
					If Not hechos(i) Then g.DrawEllipse(lapiz, x, centroY - 9, 18, 18)
				End Using
			End Using
			If hechos(i) Then
				Using marca As New Pen(Color.White, 1.8F)
					' Three points make a white check inside the 18-unit circle, around its
					' vertical centre.
					g.DrawLines(marca, {New PointF(x + 4.5F, centroY),
										 New PointF(x + 7.8F, centroY + 3.4F),
										 New PointF(x + 13.5F, centroY - 3.6F)})
				End Using
			Else
				' A pending step shows its number from 1 to 4, centred across the circle as x +
				' (18 - width) / 2.
				Dim num = (i + 1).ToString()
				Dim ancho = Dibujo.Medir(g, num, Dibujo.Fuente(10.5F, 700, "Segoe UI"))
				Dibujo.Poner(g, num, Dibujo.Fuente(10.5F, 700, "Segoe UI"), Colores.Texto3,
							 x + (18 - ancho) / 2, centroY, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
			End If
			Dim anchoPaso = Dibujo.Medir(g, pasos(i), letraPaso)
			Dibujo.Poner(g, pasos(i), letraPaso, tinta, x + 24, centroY, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
			x += 24 + anchoPaso + 4
			If i < pasos.Length - 1 Then
				Using lapiz As New Pen(Color.FromArgb(159, 208, 171), 1)
					g.DrawLine(lapiz, x + 2, centroY, x + 16, centroY)
				End Using
				x += 18
			End If
		Next
	End Sub

	' Qué pasos del emparejamiento están hechos según la situación guardada:
	' pendiente = solo la clave aceptada; aprobada = hasta la clave propia;
	' sesión = todos.
	Private Function PasosHechos() As Boolean()
		' Four elements, indices 0 to 3, one for each entry of the pasos array in
		' PintarPasosRemoto; the two must keep the same length and order, and an unknown Situacion
		' leaves every step unfinished.
		Dim hechos(3) As Boolean
		Select Case ServicioRemoto.Situacion
			Case "pendiente"
				hechos(0) = True
			Case "aprobada"
				hechos(0) = True
				hechos(1) = True
				hechos(2) = True
			Case "sesion"
				hechos(0) = True
				hechos(1) = True
				hechos(2) = True
				hechos(3) = True
		End Select
		Return hechos
	End Function

	' La sesión que un administrador tiene abierta en esta PC: sus iniciales en
	' un círculo, su nombre, su rol, el cliente y la hora en que empezó. Se
	' pinta sobre blanco.
	Private Sub PintarSesionRemota(sender As Object, e As PaintEventArgs)
		Dim panel = DirectCast(sender, Panel)
		Dim g = e.Graphics
		' The panel is cleared before the check for Nothing, so without a session it stays plain
		' white.
		g.Clear(Color.White)
		Dim escala = Dibujo.Preparar(g)
		Dim sesion = ServicioRemoto.Sesion
		If sesion Is Nothing Then Return

		Dim alto = panel.Height / escala
		' Centres the 42-unit circle vertically; a panel 80 units high gives y = 19.
		Dim y As Single = (alto - 42) / 2
		Using pincel As New SolidBrush(Colores.AzulClaro)
			g.FillEllipse(pincel, 18, y, 42, 42)
		End Using
		Dim iniciales = sesion.Iniciales
		Dim anchoIniciales = Dibujo.Medir(g, iniciales, Dibujo.Fuente(14, 700, "Segoe UI"))
		' The initials are centred across the circle, whose centre is at 18 + 21, and y + 21 is
		' its vertical middle.
		Dibujo.Poner(g, iniciales, Dibujo.Fuente(14, 700, "Segoe UI"), Colores.AzulOscuro,
					 18 + (42 - anchoIniciales) / 2, y + 21, 0, StringAlignment.Near, StringTrimming.EllipsisCharacter)
		Dibujo.Poner(g, sesion.Nombre, Dibujo.Fuente(14.5F, 600, "Segoe UI"), Colores.Texto,
					 72, y + 4, 380, StringAlignment.Near, StringTrimming.EllipsisCharacter)
		' Example: Rol "Técnico" with an empty Cliente gives «Técnico · sesión iniciada hoy a las
		' 09:30»; the « · Cliente» part is added only when Cliente is not empty.
		Dim quien = sesion.Rol
		If sesion.Cliente <> "" Then quien &= " · " & sesion.Cliente
		quien &= " · sesión iniciada hoy a las " & sesion.Iniciada.ToString("HH:mm")
		DialogoClaro.Parrafo(g, {Tuple.Create(quien, Dibujo.Fuente(12.5F, 400, "Segoe UI"))},
							 72, y + 17, 392, 15, Colores.Texto3, True)
		' Una línea neutra que cierra la sesión abajo.
		Using lapiz As New Pen(Colores.Linea, 1)
			' At alto - 0.5 the 1-unit stroke lands on the last row of the panel, with 18 units of
			' margin at each side.
			g.DrawLine(lapiz, 18, alto - 0.5F, panel.Width / escala - 18, alto - 0.5F)
		End Using
	End Sub

	' La tabla de lo que puede hacer un administrador en esta PC: seis entradas
	' en dos columnas, cada una con su símbolo —verde si se puede, neutro si
	' no; las previstas para más adelante llevan la etiqueta «PRÓXIMAMENTE»—.
	' Se pinta sobre blanco.
	Private Sub PintarListaRemota(sender As Object, e As PaintEventArgs)
		Dim panel = DirectCast(sender, Panel)
		Dim g = e.Graphics
		g.Clear(Color.White)
		Dim escala = Dibujo.Preparar(g)
		' Leaves an 18-unit left margin and an 18-unit gap between the columns; the second column
		' ends at the right edge, so a width of 600 gives anchoCol 282 and a second column that
		' runs from 318 to 600.
		Dim anchoCol = (panel.Width / escala - 36) / 2

		Dim letraFila = Dibujo.Fuente(12.5F, 400, "Segoe UI")
		' Las seis entradas con su estado ("si", "no" o "luego").
		Dim filas = {Tuple.Create("Ver y manejar la pantalla", "si"),
					 Tuple.Create("Solo ver, si otro técnico controla", "si"),
					 Tuple.Create("Capturar y grabar", "si"),
					 Tuple.Create("Archivos e instalar APK", "si"),
					 Tuple.Create("Datos completos del equipo", "si"),
					 Tuple.Create("Reiniciar: solo por cable", "no")}
		' i Mod 2 picks the column and i \ 2 picks the row, so six entries fill three rows 25
		' apart from y = 16; entry 5 goes in column 1 at y = 66.
		For i As Integer = 0 To filas.Length - 1
			Dim columna = i Mod 2
			Dim fila = i \ 2
			Dim x As Single = 18 + columna * (anchoCol + 18)
			Dim y As Single = 16 + fila * 25
			Dim icono As Simbolo
			Dim tinta As Color
			' Any state other than "si" or "luego" is drawn like "no", with Cerrar in Texto3.
			Select Case filas(i).Item2
				Case "si"
					icono = Simbolo.Correcto
					tinta = Colores.Verde
				Case "luego"
					icono = Simbolo.Informacion
					tinta = Colores.Texto3
				Case Else
					icono = Simbolo.Cerrar
					tinta = Colores.Texto3
			End Select
			' The transform is saved so the icon alone is scaled by 10/16 around (x, y - 7);
			' restoring it keeps the text and later entries unscaled.
			Dim antes = g.Save()
			g.TranslateTransform(x, y - 7)
			g.ScaleTransform(10 / 16.0F, 10 / 16.0F)
			Dibujo.Pintar(g, icono, 0, 0, tinta)
			g.Restore(antes)
			Dibujo.Poner(g, filas(i).Item1, letraFila,
						 If(filas(i).Item2 = "si", Colores.Texto2, Colores.Texto3),
						 x + 21, y, anchoCol - 30, StringAlignment.Near, StringTrimming.EllipsisCharacter)
			' The tag sits 6 units after the measured entry text and is drawn only if it ends
			' before the column's right edge; if it does not fit it is left out, never cut.
			If filas(i).Item2 = "luego" Then
				Dim etiqueta = "PRÓXIMAMENTE"
				Dim letraEtiqueta = Dibujo.Fuente(9.5F, 700, "Segoe UI")
				Dim anchoEtiqueta = Dibujo.Medir(g, etiqueta, letraEtiqueta) + 10
				Dim xEtiqueta = x + 21 + Dibujo.Medir(g, filas(i).Item1, letraFila) + 6
				If xEtiqueta + anchoEtiqueta < x + anchoCol Then
					Dibujo.Caja(g, New RectangleF(xEtiqueta, y - 8, anchoEtiqueta, 16),
								Colores.NeutroFondo, Colores.NeutroFondo, 4)
					Dibujo.Poner(g, etiqueta, letraEtiqueta, Colores.Neutro, xEtiqueta + 5, y, 0,
								 StringAlignment.Near, StringTrimming.EllipsisCharacter)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' CInt rounds to the nearest value and ties go to the even one: with _escala 1.5, Em(52) is 78
	''' and Em(3) is 4.
	''' </summary>
	Private Function Em(ByVal valor As Single) As Integer
		Return CInt(valor * _escala)
	End Function

	''' <summary>
	''' Turns pixels into points at 0.75 (14 px gives 10.5 pt). Weight 600 or more is bold and 500
	''' to 599 asks for the Semibold family. If GDI+ gives back a font with a different name, the
	''' family is not installed, so that font is disposed and bold is used instead. Each call
	''' returns a new Font.
	''' </summary>
	Private Shared Function Letra(ByVal pixeles As Single, Optional ByVal peso As Integer = 400) As Font
		Dim puntos = pixeles * 0.75F
		If peso >= 600 Then Return New Font("Segoe UI", puntos, FontStyle.Bold, GraphicsUnit.Point)
		If peso >= 500 Then
			Dim semi = New Font("Segoe UI Semibold", puntos, FontStyle.Regular, GraphicsUnit.Point)
			If String.Equals(semi.Name, "Segoe UI Semibold", StringComparison.OrdinalIgnoreCase) Then Return semi
			semi.Dispose()
			Return New Font("Segoe UI", puntos, FontStyle.Bold, GraphicsUnit.Point)
		End If
		Return New Font("Segoe UI", puntos, FontStyle.Regular, GraphicsUnit.Point)
	End Function

	Private Sub MedirEscala()
		' CreateGraphics creates the window handle if the form has none yet; this must run before
		' ConstruirSecciones, because every Em depends on _escala.
		Using g = CreateGraphics()
			_escala = Colores.Escala(g)
		End Using
	End Sub

	' Construye, en orden, las páginas de la columna de secciones.
	Private Sub ConstruirSecciones()
		' The list is emptied first so it holds only the controls of the current build; the pages
		' are then built in this order.
		_construidos.Clear()
		ConstruirGeneral()
		ConstruirEquipo()
		ConstruirVideo()
		ConstruirAudio()
		ConstruirGrabacion()
		ConstruirAplicaciones()
		ConstruirRemoto()
	End Sub

	' El título de la página y, debajo, la línea pequeña de ayuda; sin
	' mnemónicos, para que un «&» se vea tal cual.
	Private Sub PonerTitulo(pagina As Panel, titulo As String, ayuda As String)
		Dim etiquetaT As New Label With {
			.AutoSize = False,
			.BackColor = Color.Transparent,
			.Text = titulo,
			.Font = Letra(AltoPasosRemoto, 600),
			.ForeColor = Colores.Texto,
			.UseMnemonic = False
		}
		' Title at (24, 18) and help at (24, 45) in logical units; the help label cuts long text
		' with an ellipsis within its 652 width.
		etiquetaT.SetBounds(Em(24), Em(18), Em(600), Em(26))
		pagina.Controls.Add(etiquetaT)
		_construidos.Add(etiquetaT)

		Dim etiquetaA As New Label With {
			.AutoSize = False,
			.BackColor = Color.Transparent,
			.Text = ayuda,
			.Font = Letra(12.5F, 400),
			.ForeColor = Colores.Texto2,
			.UseMnemonic = False,
			.AutoEllipsis = True
		}
		etiquetaA.SetBounds(Em(24), Em(45), Em(Colores.AnchoTarjeta), Em(18))
		pagina.Controls.Add(etiquetaA)
		_construidos.Add(etiquetaA)
	End Sub

	' Etiqueta en dos líneas (título y, debajo, ayuda pequeña) por dentro de una fila.
	' El ancho es el del hueco libre, antes del control a la derecha.
	Private Sub PonerEtiqueta(fila As Panel, titulo As String, ayuda As String, ancho As Single, Optional altoFila As Single = Colores.AltoFila)
		Dim conAyuda = (ayuda <> "")
		' La altura de la línea del título; sin ayuda, el título va centrado
		' en la fila.
		Dim altoLinea = AltoPasosRemoto
		' With help, the title sits 10 units from the top and the help at 30; without it, the
		' title is centred, so a 52 row gives (52 - 20) / 2 = 16.
		Dim arriba = If(conAyuda, 10, (altoFila - altoLinea) / 2)

		Dim etiquetaT As New Label With {
			.AutoSize = False,
			.BackColor = Color.Transparent,
			.Text = titulo,
			.Font = Letra(14, 500),
			.ForeColor = Colores.Texto,
			.UseMnemonic = False,
			.AutoEllipsis = True
		}
		' ancho is in logical units; NuevaFila passes 292, and PonerInterruptor later widens these
		' labels to 552.
		etiquetaT.SetBounds(Em(Colores.RellenoLateral), Em(arriba), Em(ancho), Em(altoLinea))
		fila.Controls.Add(etiquetaT)
		_construidos.Add(etiquetaT)

		If conAyuda Then
			Dim etiquetaA As New Label With {
				.AutoSize = False,
				.BackColor = Color.Transparent,
				.Text = ayuda,
				.Font = Letra(12, 400),
				.ForeColor = Colores.Texto3,
				.UseMnemonic = False,
				.AutoEllipsis = True
			}
			etiquetaA.SetBounds(Em(Colores.RellenoLateral), Em(30), Em(ancho), Em(17))
			fila.Controls.Add(etiquetaA)
			_construidos.Add(etiquetaA)
		End If
	End Sub

	' Crea una fila de una tarjeta, la coloca debajo de las que ya hay y pone en
	' ella su etiqueta. La línea que la separa de la de arriba la pinta la
	' propia fila.
	Private Function NuevaFila(tarjeta As Panel, primera As Boolean, titulo As String, Optional ayuda As String = "", Optional altoFila As Single = Colores.AltoFila) As Panel
		Dim fila As New Panel With {.BackColor = Color.White}
		Dim alto = Em(altoFila)
		Dim abajo As Integer = 0
		' Rows stack under the lowest Bottom of the panels already in the card, so only Panel
		' children count; the first row starts at 0 and, with a scale of 1.5, the third row starts
		' at 156.
		For Each encima As Panel In tarjeta.Controls.OfType(Of Panel)()
			abajo = Math.Max(abajo, encima.Bottom)
		Next
		fila.SetBounds(0, abajo, tarjeta.Width, alto)
		PonerEtiqueta(fila, titulo, ayuda, Colores.ColumnaEtiqueta, altoFila)
		' The lambda keeps its own primera, so only a row created with True skips the separator
		' line.
		AddHandler fila.Paint, Sub(o, e) PintarLineaFila(DirectCast(o, Panel), e, primera)
		tarjeta.Controls.Add(fila)
		_construidos.Add(fila)
		Return fila
	End Function

	' La línea que separa una fila de la de arriba, entre márgenes; la primera
	' fila no la lleva.
	Private Sub PintarLineaFila(fila As Panel, e As PaintEventArgs, primera As Boolean)
		If primera Then Return
		Using lapiz As New Pen(Colores.Linea, 1)
			' The line is drawn on the row's top edge, y = 0, with 18 logical units of margin at
			' each side.
			e.Graphics.DrawLine(lapiz, Em(Colores.RellenoLateral), 0, fila.Width - Em(Colores.RellenoLateral), 0)
		End Using
	End Sub

	' Coloca un control a la derecha de una fila, a 334 px, centrado en su
	' altura, y lo guarda.
	Private Sub PonerControl(fila As Panel, control As Control, Optional ancho As Single = Colores.AnchoCampo, Optional alto As Single = Colores.AltoCampo, Optional altoFila As Single = Colores.AltoFila)
		Dim x As Single = 334
		' The control gets 3 extra units on each side; with the defaults it spans x 331 to 637 and
		' y 6 to 46, centred in a 52 row.
		control.SetBounds(Em(x - Colores.AltoHalo), Em((altoFila - alto) / 2 - Colores.AltoHalo), Em(ancho + 2 * Colores.AltoHalo), Em(alto + 2 * Colores.AltoHalo))
		fila.Controls.Add(control)
		_construidos.Add(control)
	End Sub

	' El interruptor a la derecha de una fila; ensancha las etiquetas hasta
	' justo antes de él.
	Private Sub PonerInterruptor(fila As Panel, interruptor As Interruptor, Optional altoFila As Single = Colores.AltoFila)
		' Only labels already in the row are widened, so the switch must be added after
		' PonerEtiqueta, which NuevaFila does; the labels then run from 18 to 570, before the
		' switch at 594 to 634.
		For Each etiqueta As Label In fila.Controls.OfType(Of Label)()
			etiqueta.Width = Em(Colores.ColumnaEtiquetaInterruptor)
		Next
		interruptor.SetBounds(Em(594), Em((altoFila - 22) / 2), Em(40), Em(22))
		fila.Controls.Add(interruptor)
		_construidos.Add(interruptor)
	End Sub

	' Una tarjeta de la página, debajo del título; la pinta PintarTarjeta.
	Private Function NuevaTarjeta(pagina As Panel) As Panel
		Dim tarjeta As New Panel With {.BackColor = Colores.Fondo}
		' The card starts at y 78 with the height of one row, and each build sets its Height
		' afterward, because adding rows does not grow the card: seven rows of 52 give General its
		' 364, and four give Audio its 208.
		tarjeta.SetBounds(Em(24), Em(78), Em(Colores.AnchoTarjeta), Em(Colores.AltoFila))
		AddHandler tarjeta.Paint, Sub(o, e) PintarTarjeta(DirectCast(o, Panel), e)
		pagina.Controls.Add(tarjeta)
		_construidos.Add(tarjeta)
		Return tarjeta
	End Function

	' Un botón con texto, símbolo y borde; se coloca en la página y se guarda.
	Private Function NuevoBoton(pagina As Panel, texto As String, cual As Simbolo, x As Single, y As Single) As BotonBarra
		' The button is placed at (x, y) with size 200 by 36, and a caller may move it later with
		' SetBounds; it is left out of tab order.
		Dim boton As New BotonBarra With {.Text = texto, .Simbolo = cual, .Borde = True, .TabStop = False}
		boton.SetBounds(Em(x), Em(y), Em(200), Em(36))
		pagina.Controls.Add(boton)
		_construidos.Add(boton)
		Return boton
	End Function

	' Los controles de las páginas, rehechos en cada construcción.

	' ===== General ======================================================
	' Cliente, carpeta de destino, una carpeta por equipo, cada cuánto se
	' actualiza la lista, cuándo se borran las capturas, iniciar con Windows e
	' iniciar junto al reloj; abajo, exportar e importar la configuración.

	Private Sub ConstruirGeneral()
		Dim pagina = pagGeneral
		LimpiarPagina(pagina)
		PonerTitulo(pagina, "General", "Lo básico del programa y de la lista de equipos.")
		Dim tarjeta = NuevaTarjeta(pagina)
		tarjeta.Height = Em(364)

		Dim filaC = NuevaFila(tarjeta, True, "Cliente")
		_cajaCliente = New CajaTexto
		PonerControl(filaC, _cajaCliente)

		Dim filaCarp = NuevaFila(tarjeta, False, "Carpeta de destino", "Aquí se guardan capturas y reportes")
		_cajaCarpeta = New CajaTexto
		' The text box narrowed to 208 spans 331 to 545, and the button at 550, 84 wide, ends at
		' 634 in line with the switches; the SetBounds below replaces the position that NuevoBoton
		' gave it.
		PonerControl(filaCarp, _cajaCarpeta, Colores.AnchoCampoCambiar)
		_btnCambiarCarpeta = NuevoBoton(filaCarp, "Cambiar", Simbolo.Carpeta, 340, 8)
		_btnCambiarCarpeta.SinIcono = True
		_btnCambiarCarpeta.SetBounds(Em(550), Em(8), Em(84), Em(34))
		' The handler is attached to a new button on every build, so rebuilding never stacks
		' handlers on the same control.
		AddHandler _btnCambiarCarpeta.Click, Sub(o, a) CambiarCarpeta()

		Dim filaEquipo = NuevaFila(tarjeta, False, "Crear una carpeta para cada equipo", "Cada equipo con su nombre y su serie")
		_interPorEquipo = New Interruptor
		PonerInterruptor(filaEquipo, _interPorEquipo)

		' Actualizar la lista y Borrar las capturas, cada una en su fila con su
		' opción desplegable; después, Iniciar con Windows e Iniciar guardado
		' junto al reloj con su interruptor.
		Dim filaAct = NuevaFila(tarjeta, False, "Actualizar la lista cada")
		_comboActualizar = New Desplegable
		PonerControl(filaAct, _comboActualizar)

		Dim filaBorrar = NuevaFila(tarjeta, False, "Borrar capturas y reportes", "Van a la papelera")
		_comboConservar = New Desplegable
		PonerControl(filaBorrar, _comboConservar)

		Dim filaWin = NuevaFila(tarjeta, False, "Iniciar con Windows")
		_interConWindows = New Interruptor
		PonerInterruptor(filaWin, _interConWindows)
		Dim filaOculto = NuevaFila(tarjeta, False, "Iniciar guardado junto al reloj")
		_interOculto = New Interruptor
		PonerInterruptor(filaOculto, _interOculto)

		' Abajo, fuera de la tarjeta: guardar o traer la configuración.
		_btnExportar2 = NuevoBoton(pagina, "Exportar configuración", Simbolo.Subir, 24, 456)
		_btnExportar2.SetBounds(Em(24), Em(456), Em(200), Em(36))
		AddHandler _btnExportar2.Click, Sub(o, a) Exportar()
		_btnImportar2 = NuevoBoton(pagina, "Importar configuración", Simbolo.Traer, 24, 456)
		_btnImportar2.SetBounds(Em(234), Em(456), Em(200), Em(36))
		AddHandler _btnImportar2.Click, Sub(o, a) Importar()
	End Sub

	' ===== Equipo ========================================================
	Private Sub ConstruirEquipo()
		Dim pagina = pagEquipo
		LimpiarPagina(pagina)
		PonerTitulo(pagina, "Equipo", "Cómo se comporta el equipo Android mientras se le da soporte.")
		Dim tarjeta = NuevaTarjeta(pagina)
		tarjeta.Height = Em(260)

		Dim textos = {"Mantener el equipo despierto", "Mostrar los toques en pantalla", "Apagar la pantalla del equipo mientras se controla", "Apagar la pantalla al cerrar", "Solo ver, sin controlar"}
		Dim interruptores(4) As Interruptor
		' The loop bound, the array interruptores(4) and the five texts must match; i = 0 marks
		' the first row, and the fields below take the switches by index, so reordering textos
		' means reordering these assignments too.
		For i As Integer = 0 To 4
			Dim fila = NuevaFila(tarjeta, i = 0, textos(i))
			Dim inter As New Interruptor
			PonerInterruptor(fila, inter)
			interruptores(i) = inter
		Next
		_interDespierto = interruptores(0)
		_interToques = interruptores(1)
		_interApagar = interruptores(2)
		_interApagarAlCerrar = interruptores(3)
		_interSoloVer = interruptores(4)
	End Sub

	' ===== Video =========================================================
	Private Sub ConstruirVideo()
		Dim pagina = pagVideo
		LimpiarPagina(pagina)
		PonerTitulo(pagina, "Video", "Calidad de la imagen que llega del equipo.")
		Dim tarjeta = NuevaTarjeta(pagina)
		tarjeta.Height = Em(260)

		_comboPerfil = New Desplegable
		Dim filaPerfil = NuevaFila(tarjeta, True, "Perfil", "Llena los valores de abajo")
		PonerControl(filaPerfil, _comboPerfil)
		_comboResolucion = New Desplegable
		Dim filaResolucion = NuevaFila(tarjeta, False, "Resolución máxima")
		PonerControl(filaResolucion, _comboResolucion)
		_comboBitrate = New Desplegable
		Dim filaBitrate = NuevaFila(tarjeta, False, "Calidad (bitrate)")
		PonerControl(filaBitrate, _comboBitrate)
		_comboCuadros = New Desplegable
		Dim filaCuadros = NuevaFila(tarjeta, False, "Cuadros por segundo")
		PonerControl(filaCuadros, _comboCuadros)
		_comboVideoCodec = New Desplegable
		Dim filaVideoCodec = NuevaFila(tarjeta, False, "Codificación", "H.264 es la más compatible")
		PonerControl(filaVideoCodec, _comboVideoCodec)

		' A change of profile calls AplicarPerfil, while changes to resolution, bitrate or frame
		' rate call MarcarPerfil; the codec drop-down has no handler here.
		AddHandler _comboPerfil.Cambiar, Sub(o, a) AplicarPerfil()
		AddHandler _comboResolucion.Cambiar, Sub(o, a) MarcarPerfil()
		AddHandler _comboBitrate.Cambiar, Sub(o, a) MarcarPerfil()
		AddHandler _comboCuadros.Cambiar, Sub(o, a) MarcarPerfil()
	End Sub

	' ===== Audio =========================================================
	Private Sub ConstruirAudio()
		Dim pagina = pagAudio
		LimpiarPagina(pagina)
		PonerTitulo(pagina, "Audio", "Sonido del equipo en la PC.")
		Dim tarjeta = NuevaTarjeta(pagina)
		tarjeta.Height = Em(208)

		' Four rows of 52 give the card height of 208 set above; the switch goes in the first row
		' and the three drop-downs go in the rows under it.
		Dim filaAudio = NuevaFila(tarjeta, True, "Escuchar el audio del equipo", "Necesita Android 11 o superior")
		_interEscuchar = New Interruptor
		PonerInterruptor(filaAudio, _interEscuchar)
		_comboAudioOrigen = New Desplegable
		Dim filaOrigen = NuevaFila(tarjeta, False, "Origen")
		PonerControl(filaOrigen, _comboAudioOrigen)
		_comboAudioCodec = New Desplegable
		Dim filaACodec = NuevaFila(tarjeta, False, "Codificación")
		PonerControl(filaACodec, _comboAudioCodec)
		_comboAudioBitrate = New Desplegable
		Dim filaABitrate = NuevaFila(tarjeta, False, "Calidad (bitrate)")
		PonerControl(filaABitrate, _comboAudioBitrate)
	End Sub

End Class
