Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Windows.Forms

''' <summary>
''' Conecta esta PC con el servidor de soporte remoto: la registra con una
''' clave, espera a que el administrador la apruebe, consulta su estado cada
''' cierto tiempo y abre la sesión del soporte con correo, contraseña y código.
''' La clave del equipo y la ficha de sesión se guardan cifradas con el
''' protector de Windows del usuario actual.
''' </summary>
Public Module ServicioRemoto

    ' Dirección predeterminada del servidor
    Public Const ServidorPredeterminado As String = "panel.example"

    ''' <summary>
    ''' Raised only through Avisar, always with a Nothing sender and empty arguments, after
    ''' TomarCliente has run. Handlers must reread the module's properties, because the event itself
    ''' carries no data.
    ''' </summary>
    Public Event Cambio As EventHandler

    ' Memoria de la sesión que empieza y termina con el programa. Una ficha
    ' guardada sobrevive al cerrar y a reabrir el programa.
    Private _estado As EstadoRemoto = Nothing
    ''' <summary>
    ''' Set only by IngresarAsync and ResumenAsync. It is cleared by logout, loss of approval,
    ''' deactivation or a pending status reply, so Nothing means no technician is signed in.
    ''' </summary>
    Private _sesion As SesionRemota = Nothing
    ''' <summary>
    ''' Plain-text copy of the device key. Whichever call first needs it fills it from
    ''' ClaveEquipoCifrada, so decryption runs once per run unless it failed and left this empty.
    ''' </summary>
    Private _claveEquipo As String = ""

    ' Mensaje pendiente para el soporte, como "no hay conexión",
    ' para mostrarlo en la ventana.
    Private _aviso As String = ""

    ' Esta PC está registrada pero el servidor todavía no la aprueba
    Private _pendiente As Boolean = False

    ' Equipos sin aprobación, que ya no caben en el plan que paga el cliente
    Private _sinCupo As Boolean = False

    ' El servidor pidió el código que le mandaron al correo para ingresar
    Private _faltaCodigo As Boolean = False
    ''' <summary>
    ''' Filled by IngresarAsync and ResumenAsync. Until then FichaActual falls back to decrypting
    ''' the stored copy.
    ''' </summary>
    Private _ficha As String = ""          ' ficha viva mientras dure el programa
    Private _codigo As String = ""
    Private _nombreServidor As String = ""

    ' Empresa a la que pertenece el equipo, según el servidor
    Private _clienteServidor As String = ""
    Private _aprobadoEl As String = ""
    Private _aprobador As String = ""

    ''' <summary>
    ''' Created only by Iniciar. Every other method tolerates Nothing here, so they still work
    ''' without periodic polling if Iniciar never ran.
    ''' </summary>
    Private _timer As Timer = Nothing
    ''' <summary>
    ''' Reentrancy guard for Latido. A tick that arrives while the previous round is still awaiting
    ''' the server returns at once instead of starting a second, overlapping round.
    ''' </summary>
    Private _trabajando As Boolean = False

    ''' <summary>
    ''' The file name only; Ruta joins it with Ajustes.CarpetaDatos to get the full path.
    ''' </summary>
    Private Const ArchivoEstado As String = "remoto.txt"
    ''' <summary>
    ''' Iniciar, Activar and AjustarRitmo multiply this by 1000, giving 5000 ms.
    ''' </summary>
    Private Const SegundosPendiente As Integer = 5
    ''' <summary>
    ''' Once this PC is approved, the tick stretches to 60000 ms.
    ''' </summary>
    Private Const SegundosAprobada As Integer = 60

    Private ReadOnly Property Ruta As String
        Get
            ' Recomputed on every access, so a change to Ajustes.CarpetaDatos takes effect on the
            ' next read or write.
            Return IO.Path.Combine(Ajustes.CarpetaDatos, ArchivoEstado)
        End Get
    End Property

    ' ---- Lo guardado de forma duradera ------------------------------------
    ' Guarda el estado del modo remoto para que sobreviva a cerrar el
    ' programa. Cada línea del archivo es "Nombre=Valor".

    Public ReadOnly Property Actual As EstadoRemoto
        Get
            ' The first access reads the file; later accesses return the same instance. Changes
            ' made through Actual stay in memory until Guardar writes them.
            If _estado Is Nothing Then _estado = Leer()
            Return _estado
        End Get
    End Property

    Private Function Leer() As EstadoRemoto
        Dim estado As New EstadoRemoto()
        Try
            ' A missing file yields defaults. The Identificador block below then creates an
            ' identifier and writes the file for the first time.
            If Not IO.File.Exists(Ruta) Then Exit Try
            For Each linea As String In IO.File.ReadAllLines(Ruta, Encoding.UTF8)
                ' The split happens at the first "=" only, so a value that itself contains "=" is
                ' kept whole.
                Dim corte As Integer = linea.IndexOf("="c)
                ' -1 means the line has no "=" and 0 means the name is empty; both are skipped.
                If corte < 1 Then Continue For

                ' Solo se aceptan los datos que de verdad existen, así un
                ' archivo con basura no le hace daño al programa.
                Dim dato = GetType(EstadoRemoto).GetProperty(
                    linea.Substring(0, corte),
                    Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                ' The name must match exactly, case included, because BindingFlags.IgnoreCase is
                ' not passed.
                If dato Is Nothing Then Continue For
                Try
                    ' Convert.ChangeType turns the text into the property's type, for example
                    ' "True" into a Boolean. A value that cannot convert is logged, that property
                    ' keeps its default, and the remaining lines still load.
                    dato.SetValue(estado, Convert.ChangeType(
                        linea.Substring(corte + 1), dato.PropertyType))
                Catch ex As Exception
                    Registro.Escribir("Dato remoto no válido: " & linea)
                End Try
            Next
        Catch ex As Exception
            ' Covers an unreadable file. Whatever was parsed before the failure stays in estado.
            Registro.Escribir("No se pudo leer el modo remoto: " & ex.Message)
        End Try

        ' Cada instalación necesita un identificador propio; se crea la
        ' primera vez y se guarda
        If estado.Identificador = "" Then
            estado.Identificador = Guid.NewGuid().ToString()
            ' Calls the overload that takes the object, because _estado is not assigned yet.
            ' Guardar() would go through Actual, find Nothing and call Leer again, recursing
            ' without end.
            Guardar(estado)
        End If
        Return estado
    End Function

    Private Sub Guardar(ByVal datos As EstadoRemoto)
        Try
            Dim lineas As New List(Of String)()
            ' Writes every public instance property, so the file format follows EstadoRemoto's
            ' members and Leer reads back exactly these names. A Nothing value is written as empty
            ' text.
            For Each prop In GetType(EstadoRemoto).GetProperties(
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                lineas.Add(prop.Name & "=" &
                    Convert.ToString(prop.GetValue(datos)))
            Next
            ' Rewrites the whole file. A failure is only logged, so callers are not told, and
            ' memory and disk can then differ.
            IO.File.WriteAllLines(Ruta, lineas.ToArray(), Encoding.UTF8)
        Catch ex As Exception
            Registro.Escribir("No se pudo guardar el modo remoto: " & ex.Message)
        End Try
    End Sub

    Public Sub Guardar()
        ' Saves the cached state, loading it first through Actual if nothing has been read yet.
        Guardar(Actual)
    End Sub

    ' ---- Guardado cifrado -------------------------------------------------
    ' La clave del equipo y la ficha de sesión se ocultan con el protector
    ' de Windows del usuario actual.

    Private Function Cifrar(ByVal texto As String) As String
        ' Empty input gives empty output, so "" keeps meaning "nothing stored".
        If texto = "" Then Return ""
        Try
            ' With CurrentUser scope, only the same Windows user account can Unprotect the data.
            ' Base64 keeps the result on one line of the "Nombre=Valor" file.
            Return Convert.ToBase64String(
                System.Security.Cryptography.ProtectedData.Protect(
                    Encoding.UTF8.GetBytes(texto), Nothing,
                    System.Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Registro.Escribir("No se pudo cifrar: " & ex.Message)
            ' On failure the caller stores "", exactly as if there were no value.
            Return ""
        End Try
    End Function

    Private Function Descifrar(ByVal texto As String) As String
        If texto = "" Then Return ""
        Try
            ' Corrupt Base64 and data protected by another Windows user both end up in the Catch.
            Dim datos As Byte() = Convert.FromBase64String(texto)
            Return Encoding.UTF8.GetString(
                System.Security.Cryptography.ProtectedData.Unprotect(datos, Nothing,
                    System.Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Registro.Escribir("No se pudo descifrar: " & ex.Message)
            ' Returning "" makes callers see no key or no ficha: ConsultarAsync returns False, and
            ' FichaActual yields nothing, so Latido skips the resume.
            Return ""
        End Try
    End Function

    ' ---- Qué pasa con esta PC ---------------------------------------------
    ' Resume la situación en una sola palabra, para que la ventana decida
    ' qué mostrar sin repetir este cálculo.
    Public ReadOnly Property Situacion As String
        Get
            ' The checks run in priority order. For example, an active, registered PC with a
            ' session while _pendiente is still True reports "sesion", because the session check
            ' comes first.
            Dim estado = Actual
            If Not estado.Activo Then Return "apagado"
            ' Only checks that an encrypted key is stored, not that it decrypts.
            If estado.ClaveEquipoCifrada = "" Then Return "sinconectar"
            If _sesion IsNot Nothing Then Return "sesion"
            If _pendiente Then Return "pendiente"
            ' A registered PC that is neither pending nor signed in counts as approved. Because
            ' _pendiente starts False, this also holds after a restart until the first status
            ' reply arrives.
            Return "aprobada"
        End Get
    End Property

    ' ---- El turno del soporte ---------------------------------------------
    Public ReadOnly Property Sesion As SesionRemota
        Get
            Return _sesion
        End Get
    End Property

    ' Esta PC está registrada pero todavía no aprobada.
    Public ReadOnly Property Pendiente As Boolean
        Get
            Return _pendiente
        End Get
    End Property

    Public ReadOnly Property SinCupo As Boolean
        Get
            Return _sinCupo
        End Get
    End Property

    Public ReadOnly Property Codigo As String
        Get
            Return _codigo
        End Get
    End Property

    ''' <summary>
    ''' Text exactly as sent by the server, overwritten on every status reply even when it is empty.
    ''' </summary>
    Public ReadOnly Property AprobadoEl As String
        Get
            Return _aprobadoEl
        End Get
    End Property

    Public ReadOnly Property Aprobador As String
        Get
            Return _aprobador
        End Get
    End Property

    ' Empresa a la que pertenece el equipo, para pintarla en la ventana.
    Public ReadOnly Property ClienteServidor As String
        Get
            Return _clienteServidor
        End Get
    End Property

    ' El servidor pide el código que le mandaron al correo para ingresar.
    Public ReadOnly Property FaltaCodigo As Boolean
        Get
            Return _faltaCodigo
        End Get
    End Property

    ' Lo último que hay que decirle al soporte, como "no hay
    ' conexión". Se borra cuando las consultas vuelven a salir bien.
    Public ReadOnly Property Aviso As String
        Get
            Return _aviso
        End Get
    End Property

    ''' <summary>
    ''' Lets the window dismiss the message; the next failed round of Latido can set it again.
    ''' </summary>
    Public Sub LimpiarAviso()
        _aviso = ""
    End Sub

    ' Devuelve solo los últimos cuatro caracteres de una clave.
    Public Function FinalDeClave(ByVal clave As String) As String
        ' A Nothing key is treated as empty. Examples: "ABCD-1234-WXYZ" gives "WXYZ", and " abc "
        ' gives "abc".
        Dim limpia As String = If(clave, "").Trim()
        If limpia.Length <= 4 Then Return limpia
        Return limpia.Substring(limpia.Length - 4)
    End Function

    ' ---- Lo que se le muestra al soporte como referencia ------------------

    ' La clave con la que se registró esta PC, enmascarada y con los
    ' últimos cuatro caracteres a la vista.
    Public ReadOnly Property ClaveVisible As String
        Get
            Dim visible As String = Actual.ClaveFinal
            If visible = "" Then Return ""
            ' The masked prefix is fixed and does not depend on the real key length; only
            ' ClaveFinal comes from the key.
            Return "••••-••••-••••-" & visible
        End Get
    End Property

    ' El nombre con el que esta instalación se presentó ante el servidor
    Public ReadOnly Property NombreDeEstaPc As String
        Get
            Dim guardado As String = Actual.NombrePc
            If guardado <> "" Then Return guardado
            ' Used until a registration stores the name that was sent to the server.
            Return Environment.MachineName
        End Get
    End Property

    Public ReadOnly Property CorreoGuardado As String
        Get
            ' Neither logout nor losing approval clears it, so the form can prefill the email.
            Return Actual.Correo
        End Get
    End Property

    Public ReadOnly Property EnSesion As Boolean
        Get
            ' Also requires Activo, so EquiposAsync returns nothing while remote mode is off.
            Return Actual.Activo AndAlso _sesion IsNot Nothing
        End Get
    End Property

    ' ---- Qué empresa le toca trabajar -------------------------------------
    ' La empresa que mandó el servidor es la verdad. Si es la misma que ya hay
    ' no pasa nada; si es otra, esta instalación se pasa a esa empresa.
    Private Sub TomarCliente()
        ' Does nothing while remote mode is off.
        If Not Actual.Activo Then Return

        Dim cliente As String = _clienteServidor
        ' The company from a registration or status reply wins. The session's company is used only
        ' when no reply has supplied one.
        If cliente = "" AndAlso _sesion IsNot Nothing Then cliente = _sesion.Cliente
        If cliente = "" Then Return

        Try
            ' Assigns only when the value changes, so repeated Avisar calls with the same company
            ' do not rewrite Ajustes.Cliente.
            If cliente <> Ajustes.Cliente Then Ajustes.Cliente = cliente
        Catch ex As Exception
            ' An error in the setter is logged and does not stop the Cambio event that follows.
            Registro.Escribir(ex.ToString())
        End Try
    End Sub

    Private Sub Avisar()
        ' Order matters: the company is adopted before handlers run, so they already see the new
        ' Ajustes.Cliente.
        TomarCliente()
        RaiseEvent Cambio(Nothing, EventArgs.Empty)
    End Sub

    ' ---- El latido que sincroniza todo -----------------------------------
    ' Cada cierto tiempo le pregunta al servidor cómo va este equipo y se lo
    ' dice a la interfaz.

    Public Sub Iniciar()
        ' A second call returns here without creating a second timer or attaching a second
        ' handler.
        If _timer IsNot Nothing Then Return
        _timer = New Timer() With {.Interval = SegundosPendiente * 1000}
        ' A Windows Forms timer, so each tick runs Latido on the UI thread.
        AddHandler _timer.Tick, AddressOf Latido
        If Actual.Activo Then
            _timer.Start()
            ' Runs one round at once instead of waiting 5 seconds. When remote mode is off, the
            ' timer is created but left stopped until Activar(True).
            Latido(_timer, EventArgs.Empty)
        End If
    End Sub

    ' Enciende o apaga el modo remoto; al activarlo pregunta en el acto
    ' cómo está esta PC.
    Public Sub Activar(ByVal valor As Boolean)
        Actual.Activo = valor
        ' Persists the choice before any polling starts.
        Guardar()
        If valor Then
            _aviso = ""
            ' El ciclo corto mientras no se sabe si esta PC está aprobada.
            If _timer IsNot Nothing Then
                _timer.Interval = SegundosPendiente * 1000
                _timer.Start()
            End If
            ' Latido ignores its sender, so passing a Nothing timer works. Because Latido is Async
            ' Sub, Avisar below runs before the server replies, and Latido raises its own event
            ' later.
            Latido(_timer, EventArgs.Empty)
        Else
            ' Clears the session and code in memory but keeps _claveEquipo and the stored
            ' encrypted values. Reactivating therefore reuses the registration and any remembered
            ' ficha.
            _timer?.Stop()
            _sesion = Nothing
            _pendiente = False
            _codigo = ""
            _ficha = ""
        End If
        Avisar()
    End Sub

    Private Function ConFichaGuardada() As Boolean
        ' Both are needed: a stored ficha is ignored when Recordar is False.
        Return Actual.Recordar AndAlso Actual.FichaCifrada <> ""
    End Function

    Private Sub AjustarRitmo()
        If _timer IsNot Nothing Then
            ' El ciclo corto mientras espera la aprobación; al aprobarse se
            ' alarga porque ya no necesita estar revisando seguido.
            _timer.Interval = If(_pendiente, SegundosPendiente * 1000, SegundosAprobada * 1000)
        End If
    End Sub

    Private Async Sub Latido(ByVal origen As Object, ByVal e As EventArgs)
        ' Drops overlapping ticks, and ticks that arrive after deactivation.
        If _trabajando OrElse Not Actual.Activo Then Return
        ' Set before the first Await so the guard covers the whole round. The Finally block
        ' releases it even after an unexpected error.
        _trabajando = True
        Try
            ' Con una ficha guardada se recupera la sesión sin volver a teclear nada.
            If _sesion Is Nothing AndAlso ConFichaGuardada() Then
                Try
                    ' The resume runs before the status check, so a restored session is
                    ' re-evaluated right away; a pending reply from ConsultarAsync drops it again.
                    Await ResumenAsync()
                Catch fallo As FalloRemoto
                    ' 401 means the ficha was rejected, so it is forgotten and later ticks do not
                    ' retry it. Other errors are logged, and the status check still runs.
                    If fallo.Codigo = 401 Then OlvidarFicha()
                Catch ex As Exception
                    Registro.Escribir(ex.ToString())
                End Try
            End If

            Try
                ' ConsultarAsync returning False because there is no key also counts as success
                ' here, and it clears the aviso.
                Await ConsultarAsync()
                _aviso = ""
            Catch fallo As FalloRemoto
                If fallo.Codigo = 404 Then
                    ' 404 means the server no longer knows this PC. The registration is wiped and
                    ' Situacion becomes "sinconectar". OlvidarAprobacion raises Cambio itself, and
                    ' the line after this block raises it again.
                    OlvidarAprobacion()
                Else
                    ' The message PedirEn built from the server's "error" field, or its generic
                    ' text for that status code.
                    _aviso = fallo.Message
                End If
                Avisar()
            Catch ex As Exception
                ' Reached by non-FalloRemoto errors, such as an exception from a Cambio handler
                ' raised inside ConsultarAsync.
                Registro.Escribir(ex.ToString())
                _aviso = "No hay conexión con el servidor. Revise internet e intente otra vez."
                Avisar()
            End Try
        Finally
            _trabajando = False
        End Try
    End Sub

    ' ---- Registro y estado de la PC ----------------------------------------

    Public Async Function RegistrarAsync(ByVal clave As String, ByVal nombrePc As String) As Task(Of Boolean)
        Dim estado = Actual
        If estado.Identificador = "" Then
            ' Leer normally creates this already; the check covers a state whose identifier was
            ' emptied.
            estado.Identificador = Guid.NewGuid().ToString()
            Guardar()
        End If

        ' A Nothing key is sent as empty text, and surrounding spaces are removed.
        Dim cuerpo As String = "{""clave"":" & Json.Cadena(If(clave, "").Trim()) &
            ",""tipo"":""pc"",""identificador"":" & Json.Cadena(estado.Identificador) &
            ",""nombre"":" & Json.Cadena(nombrePc) & ",""modelo"":""Windows""}"
        ' A failure throws FalloRemoto here, before anything is stored, so a rejected key leaves
        ' the earlier registration untouched.
        Dim respuesta As String = Await Pedir("/api/equipos/registrar", cuerpo)

        estado.ClaveFinal = FinalDeClave(clave)
        estado.NombrePc = nombrePc
        ' If the reply has no claveEquipo, Cifrar returns "" and Situacion stays "sinconectar".
        estado.ClaveEquipoCifrada = Cifrar(Json.Texto(respuesta, "claveEquipo"))
        _claveEquipo = Json.Texto(respuesta, "claveEquipo")
        _codigo = Json.Texto(respuesta, "codigo")
        _clienteServidor = Json.Texto(respuesta, "cliente")
        _nombreServidor = Json.Texto(respuesta, "nombre")
        ' Anything other than exactly "aprobado", including a missing field, counts as pending.
        ' For example, "pendiente" gives True and "" gives True.
        _pendiente = Json.Texto(respuesta, "estado") <> "aprobado"
        _sinCupo = Json.Booleano(respuesta, "sinCupo")
        ' Registering again ends any current session, but the stored ficha is not cleared here.
        _sesion = Nothing
        _aviso = ""
        Guardar()
        AjustarRitmo()
        ' The interval is set for the new state first, then polling starts.
        _timer?.Start()
        Avisar()
        ' Never returns False; failures surface as exceptions from Pedir.
        Return True
    End Function

    Public Async Function ConsultarAsync() As Task(Of Boolean)
        Dim estado = Actual
        If Not estado.Activo Then Return False
        If _claveEquipo = "" Then _claveEquipo = Descifrar(estado.ClaveEquipoCifrada)
        ' Returns without calling the server when remote mode is off or no key decrypts.
        If _claveEquipo = "" Then Return False

        Dim cuerpo As String = "{""claveEquipo"":" & Json.Cadena(_claveEquipo) &
            ",""red"":""PC"",""versionSo"":" & Json.Cadena(DatosPc.NombreWindows()) & "}"
        Dim respuesta As String = Await Pedir("/api/equipos/estado", cuerpo)

        ' Only the exact text "pendiente" counts here, unlike RegistrarAsync. For example, a
        ' missing field gives False, so a reply without "estado" reads as approved.
        _pendiente = Json.Texto(respuesta, "estado") = "pendiente"
        _sinCupo = Json.Booleano(respuesta, "sinCupo")
        ' Code, approval date and approver are overwritten even when empty, while company and name
        ' below keep their last value when missing.
        _codigo = Json.Texto(respuesta, "codigo")
        _aprobadoEl = Json.Texto(respuesta, "aprobado")
        _aprobador = Json.Texto(respuesta, "aprobador")
        Dim cliente As String = Json.Texto(respuesta, "cliente")
        If cliente <> "" Then _clienteServidor = cliente
        Dim nombre As String = Json.Texto(respuesta, "nombre")
        If nombre <> "" Then _nombreServidor = nombre
        ' A PC that goes back to pending loses its technician session.
        If _pendiente Then _sesion = Nothing
        ' The interval follows the state on every reply, also the first one after a start, which
        ' begins at 5000 ms: approved gives 60000 ms.
        AjustarRitmo()
        Avisar()
        Return True
    End Function

    ' ---- Ingresar y salir manualmente -------------------------------------

    Public Async Function IngresarAsync(ByVal correo As String, ByVal contrasena As String, ByVal codigo As String, ByVal recordar As Boolean) As Task(Of Boolean)
        Dim estado = Actual
        ' The key is sent as is, even if it is empty.
        If _claveEquipo = "" Then _claveEquipo = Descifrar(estado.ClaveEquipoCifrada)

        Dim cuerpo As String = "{""claveEquipo"":" & Json.Cadena(_claveEquipo) &
            ",""correo"":" & Json.Cadena(correo) &
            ",""contrasena"":" & Json.Cadena(contrasena) &
            ",""codigo"":" & Json.Cadena(codigo) &
            ",""recordar"":" & If(recordar, "true", "false") & "}"
        Dim respuesta As String = Await Pedir("/api/pc/ingresar", cuerpo)

        ' The flag can arrive in a normal reply or in an error body, because PedirEn returns such
        ' error bodies instead of throwing. The window shows the server's "error" text.
        If Json.Booleano(respuesta, "faltaCodigo") Then
            _faltaCodigo = True
            _aviso = Json.Texto(respuesta, "error")
            Avisar()
            Return False
        End If

        _faltaCodigo = False
        _ficha = Json.Texto(respuesta, "ficha")
        estado.Correo = correo.Trim()
        estado.Recordar = recordar
        ' The ficha is written encrypted only when recordar is True; otherwise any earlier stored
        ' ficha is erased.
        estado.FichaCifrada = If(recordar, Cifrar(_ficha), "")
        ' Vence is set only on a manual sign-in; ResumenAsync leaves it at its default.
        _sesion = New SesionRemota() With {
            .Nombre = Json.Texto(respuesta, "nombre"),
            .Rol = Json.Texto(respuesta, "rol"),
            .Cliente = Json.Texto(respuesta, "cliente"),
            .Remotos = Json.Numero(respuesta, "remotos"),
            .EnLinea = Json.Numero(respuesta, "enLinea"),
            .Vence = Json.NumeroLargo(respuesta, "vence"),
            .Correo = correo.Trim()}
        ' A successful sign-in clears the pending state.
        _pendiente = False
        _aviso = ""
        Guardar()
        AjustarRitmo()
        Avisar()
        Return True
    End Function

    ' Recupera la sesión a partir de la ficha guardada.
    Public Async Function ResumenAsync() As Task(Of Boolean)
        ' Uses the live ficha or, after a restart, the decrypted stored one.
        Dim ficha As String = FichaActual()
        If ficha = "" Then Return False
        If _claveEquipo = "" Then _claveEquipo = Descifrar(Actual.ClaveEquipoCifrada)

        Dim cuerpo As String = "{""claveEquipo"":" & Json.Cadena(_claveEquipo) &
            ",""ficha"":" & Json.Cadena(ficha) & "}"
        ' Failures throw FalloRemoto; Latido forgets the ficha on a 401.
        Dim respuesta As String = Await Pedir("/api/pc/resumen", cuerpo)

        ' As after a sign-in, the live ficha is the one used. The email comes from the saved state.
        _ficha = ficha
        _sesion = New SesionRemota() With {
            .Nombre = Json.Texto(respuesta, "nombre"),
            .Rol = Json.Texto(respuesta, "rol"),
            .Cliente = Json.Texto(respuesta, "cliente"),
            .Remotos = Json.Numero(respuesta, "remotos"),
            .EnLinea = Json.Numero(respuesta, "enLinea"),
            .Correo = Actual.Correo}
        _aviso = ""
        Avisar()
        Return True
    End Function

    ' Los equipos que el soporte puede atender a distancia.
    Public Async Function EquiposAsync() As Task(Of List(Of Equipo))
        Dim lista As New List(Of Equipo)()
        ' With no session, returns an empty list without calling the server.
        If Not EnSesion Then Return lista

        Try
            If _claveEquipo = "" Then _claveEquipo = Descifrar(Actual.ClaveEquipoCifrada)
            Dim respuesta As String = Await Pedir("/api/pc/equipos",
                "{""claveEquipo"":" & Json.Cadena(_claveEquipo) &
                ",""ficha"":" & Json.Cadena(FichaActual()) & "}")
            Dim lector As New JavaScriptSerializer()
            ' JavaScriptSerializer matches JSON keys to the property names of ListaRemota and
            ' EquipoDeLaWeb.
            For Each remoto As EquipoDeLaWeb In lector.Deserialize(Of ListaRemota)(respuesta).equipos
                ' Serie is built from the remote id; for example, id 12 gives "remoto-12".
                Dim nuevo As New Equipo() With {.RemotoId = remoto.id, .Serie = "remoto-" & remoto.id, .Estado = "device"}
                nuevo.Alias_ = If(remoto.nombre, "")
                nuevo.Modelo = If(remoto.modelo, "")
                nuevo.Android = If(remoto.android, "")
                nuevo.Red = If(remoto.red, "")
                nuevo.Cargando = remoto.cargando
                nuevo.Ip = If(remoto.ip, "")
                nuevo.Compilacion = If(remoto.compilacion, "")
                ' -1 marks unknown values. With no battery data, NivelBateria is -1 and Bateria is
                ' ""; with 87, they are 87 and "87 %".
                nuevo.BytesLibres = If(remoto.libre.HasValue, remoto.libre.Value, -1L)
                nuevo.BytesTotales = If(remoto.total.HasValue, remoto.total.Value, -1L)
                nuevo.NivelBateria = If(remoto.bateria.HasValue, remoto.bateria.Value, -1)
                nuevo.Bateria = If(remoto.bateria.HasValue, remoto.bateria.Value & " %", "")
                lista.Add(nuevo)
            Next
        Catch fallo As FalloRemoto
            ' A 401 ends the session. Every handled error returns the empty or partly filled list,
            ' so a failure and a device-less account can look alike to the caller.
            If fallo.Codigo = 401 Then OlvidarFicha()
            Registro.Escribir("Equipos remotos: " & fallo.Message)
        Catch ex As Exception
            Registro.Escribir(ex.ToString())
        End Try
        Return lista
    End Function

    ' Cierra la sesión aquí de inmediato y luego se lo avisa al servidor.
    Public Async Function SalirAsync() As Task(Of Boolean)
        ' Captured before clearing, since FichaActual would return "" afterwards.
        Dim ficha As String = FichaActual()
        _sesion = Nothing
        _ficha = ""
        Actual.FichaCifrada = ""
        Actual.Recordar = False
        Guardar()
        ' Local state and the window update before the network call, so logout takes effect even
        ' when the server cannot be reached.
        Avisar()
        ' There is nothing to tell the server when no ficha existed.
        If ficha = "" Then Return True

        Try
            If _claveEquipo = "" Then _claveEquipo = Descifrar(Actual.ClaveEquipoCifrada)
            Await Pedir("/api/pc/salir",
                "{""claveEquipo"":" & Json.Cadena(_claveEquipo) &
                ",""ficha"":" & Json.Cadena(ficha) & "}")
        Catch fallo As FalloRemoto
            ' A server failure is only logged; the result is still True.
            Registro.Escribir("No se pudo avisar del cierre de sesión: " & fallo.Message)
        End Try
        Return True
    End Function

    ' La ficha viva, o la guardada si el programa recién arranca.
    Public Function FichaActual() As String
        If _ficha <> "" Then Return _ficha
        ' Decrypts on every call while _ficha is empty.
        Return Descifrar(Actual.FichaCifrada)
    End Function

    Public Sub RecordarAhora(ByVal valor As Boolean)
        Actual.Recordar = valor
        If Not valor Then
            Actual.FichaCifrada = ""
        ElseIf _sesion IsNot Nothing AndAlso _ficha <> "" Then
            Actual.FichaCifrada = Cifrar(_ficha)
        End If
        Guardar()
    End Sub

    ' Olvida el registro de esta PC, así hay que volver a conectarla.
    Public Sub OlvidarAprobacion()
        ' Keeps Activo, Correo, NombrePc and Identificador. Situacion becomes "sinconectar", and a
        ' new registration sends the same identifier.
        Actual.ClaveEquipoCifrada = ""
        Actual.FichaCifrada = ""
        Actual.ClaveFinal = ""
        Actual.Recordar = False
        _claveEquipo = ""
        _ficha = ""
        _sesion = Nothing
        _pendiente = False
        _codigo = ""
        _sinCupo = False
        _aviso = ""
        Guardar()
        Avisar()
    End Sub

    ' Olvida solo la sesión del soporte; el registro de la PC se conserva.
    Private Sub OlvidarFicha()
        ' Keeps the device key and the pending flag, so Situacion falls from "sesion" to
        ' "pendiente" or "aprobada".
        Actual.FichaCifrada = ""
        Actual.Recordar = False
        _ficha = ""
        _sesion = Nothing
        Guardar()
        Avisar()
    End Sub

    ' ---- La dirección del servidor ---------------------------------------

    ' Completa la dirección: sin nada usa la predeterminada y sin esquema
    ' se toma https.
    Public Function BaseDe(ByVal servidor As String) As String
        Dim limpio As String = If(servidor, "").Trim().TrimEnd("/"c)
        If limpio = "" Then limpio = ServidorPredeterminado
        If limpio.IndexOf("://", StringComparison.Ordinal) < 0 Then Return "https://" & limpio
        Return limpio
    End Function

    Public ReadOnly Property Base As String
        Get
            ' Reads the preference on every access, so a new server address applies to the next
            ' request.
            Return BaseDe(Preferencias.Actual.Servidor)
        End Get
    End Property

    ' Revisa una dirección antes de usarla. Devuelve "" si está bien, o
    ' el motivo del fallo para mostrárselo al soporte.
    Public Function RevisarServidor(ByVal valor As String) As String
        Dim dir As String = If(valor, "").Trim()
        If dir = "" Then Return "Escriba la dirección del servidor."
        ' Spaces are rejected here, before the text is parsed as an address.
        If dir.IndexOf(" "c) >= 0 Then Return "La dirección no puede tener espacios."

        ' A bare host gains https from BaseDe, so "localhost:8080" passes as https. Plain http
        ' must be typed explicitly.
        Dim enlace As Uri = Nothing
        If Not Uri.TryCreate(BaseDe(dir), UriKind.Absolute, enlace) Then
            Return "La dirección no es válida."
        End If
        If enlace.Scheme = Uri.UriSchemeHttps Then Return ""

        ' Sin candado solo se acepta la propia PC, que para pruebas locales
        ' alcanza; por fuera de ella el código y la clave viajarían a la vista.
        If enlace.Scheme = Uri.UriSchemeHttp AndAlso
           (enlace.IsLoopback OrElse enlace.Host.Equals("localhost", StringComparison.OrdinalIgnoreCase)) Then
            Return ""
        End If
        Return "La dirección debe empezar con https (http solo se permite para localhost)."
    End Function

    ' Prueba una dirección de servidor consultando el estado de esta PC en ella.
    Public Async Function ProbarServidorAsync(ByVal servidor As String) As Task(Of String)
        Dim motivo As String = RevisarServidor(servidor)
        ' An invalid address returns its reason without any request.
        If motivo <> "" Then Return motivo

        Dim clave As String = _claveEquipo
        If clave = "" Then clave = Descifrar(Actual.ClaveEquipoCifrada)
        ' The probe is a real status call made with this PC's key, so it needs a registration.
        If clave = "" Then Return "Esta PC todavía no está conectada: no hay nada que probar."

        Try
            ' Calls PedirEn with the candidate address instead of Pedir, so the saved preference
            ' is not used. The module's pending, aviso and company fields are not updated by the
            ' probe.
            Dim respuesta As String = Await PedirEn(BaseDe(servidor), "/api/equipos/estado",
                "{""claveEquipo"":" & Json.Cadena(clave) &
                ",""red"":""PC"",""versionSo"":" & Json.Cadena(DatosPc.NombreWindows()) & "}")
            ' The server answered but the reply has no "estado" field.
            If Json.Texto(respuesta, "estado") = "" Then
                Return "El servidor contestó pero no reconoce el estado de esta PC."
            End If
            Return ""
        Catch fallo As FalloRemoto
            ' The same messages the window shows for ordinary calls.
            Return fallo.Message
        End Try
    End Function

    ' ---- Las llamadas al servidor ----------------------------------------

    Private Async Function Pedir(ByVal ruta As String, ByVal cuerpo As String) As Task(Of String)
        Return Await PedirEn(Base, ruta, cuerpo)
    End Function

    Private Async Function PedirEn(ByVal direccionBase As String, ByVal ruta As String, ByVal cuerpo As String) As Task(Of String)
        ' TrimEnd prevents a double slash when the base ends in "/" and the route starts with one.
        Dim solicitud As HttpWebRequest = CType(WebRequest.Create(direccionBase.TrimEnd("/"c) & ruta), HttpWebRequest)
        solicitud.Method = "POST"
        solicitud.ContentType = "application/json; charset=utf-8"
        solicitud.Accept = "application/json"
        solicitud.UserAgent = "BriveRex/" & Version() & " (Windows)"
        ' Both the connection wait and each stream read or write are limited to 20 seconds.
        solicitud.Timeout = 20000
        solicitud.ReadWriteTimeout = 20000
        Dim datos As Byte() = Encoding.UTF8.GetBytes(cuerpo)
        ' Set before GetRequestStreamAsync, as the byte count of the UTF-8 body, which differs
        ' from the character count for accented text.
        solicitud.ContentLength = datos.Length

        Try
            Using flujo As IO.Stream = Await solicitud.GetRequestStreamAsync()
                Await flujo.WriteAsync(datos, 0, datos.Length)
            End Using
            Using respuesta As HttpWebResponse = CType(Await solicitud.GetResponseAsync(), HttpWebResponse)
                Using lector As New IO.StreamReader(respuesta.GetResponseStream(), Encoding.UTF8)
                    Return Await lector.ReadToEndAsync()
                End Using
            End Using
        Catch ex As WebException
            Dim respuestaError As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If respuestaError Is Nothing Then
                ' No HTTP response at all (DNS, refused connection, timeout) becomes status 0 with
                ' the connection message.
                Throw New FalloRemoto("No hay conexión con el servidor. Revise internet e intente otra vez.", 0)
            End If

            ' The status is read before the Using block disposes the response.
            Dim estadoHttp As Integer = CInt(respuestaError.StatusCode)
            Dim texto As String = ""
            Using respuestaError
                Try
                    Using lector As New IO.StreamReader(respuestaError.GetResponseStream(), Encoding.UTF8)
                        ' If reading fails, texto stays "", and a generic message is built below.
                        texto = lector.ReadToEnd()
                    End Using
                Catch ex2 As Exception
                    Registro.Escribir("Modo remoto, respuesta de error: " & ex2.Message)
                End Try
            End Using

            ' El pedido del código por correo se contesta como respuesta normal.
            If Json.Booleano(texto, "faltaCodigo") Then Return texto

            Dim mensaje As String = Json.Texto(texto, "error")
            If mensaje = "" Then
                ' For example, a 404 with no "error" field gives the authorization message, and a
                ' 500 gives "El servidor contestó 500. Intente más tarde."
                mensaje = If(estadoHttp = 404,
                    "Esta PC ya no está autorizada por el administrador.",
                    "El servidor contestó " & estadoHttp & ". Intente más tarde.")
            End If
            ' Thrown from inside the WebException handler, so the following Catch does not
            ' intercept it, and callers such as Latido (404) and EquiposAsync (401) see the real
            ' status.
            Throw New FalloRemoto(mensaje, estadoHttp)
        Catch ex As Exception
            Registro.Escribir("Modo remoto: " & ex.ToString())
            ' Any other failure in the request also gets status 0, so callers that test for 401 or
            ' 404 treat it as a plain connection problem.
            Throw New FalloRemoto("No hay conexión con el servidor. Revise internet e intente otra vez.", 0)
        End Try
    End Function

    Private Function Version() As String
        Try
            ' Drops any build suffix after "+"; for example, "1.4.0+abc123" gives "1.4.0".
            Return Application.ProductVersion.Split("+"c)(0)
        Catch ex As Exception
            Return "1.0"
        End Try
    End Function

End Module
