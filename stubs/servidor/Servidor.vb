' Stand-in del servidor de soporte remoto, para correr BriveRex en esta PC.
' Atiende por HTTP en localhost las llamadas de ServicioRemoto (registro y estado de
' la PC, ingreso del técnico, sus equipos remotos y la página /visor/ de cada uno, en Visor.vb)
' con los datos que trae a su lado
' y el estado que guarda en estado.txt. El administrador aprueba o revoca una PC
' escribiendo "aprobar CODIGO" o "revocar CODIGO" en esta consola, o por /admin/.
' El código que "se manda por correo" se escribe en esta consola.
' Uso: servidor.exe [PUERTO]; si no, SERVIDOR_PUERTO o 5080. Los datos y el
' estado están en SERVIDOR_DATOS o, si no, en la carpeta del exe.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Friend Class Respuesta
    Public Codigo As Integer
    Public Cuerpo As Object
End Class

Friend Module Servidor

    ' Lo que dura una sesión: con "recordar", 30 días; sin él, 12 horas
    Private Const SegundosRecordar As Long = 30L * 24 * 3600
    Private Const SegundosSesion As Long = 12L * 3600

    Sub Main(args As String())
        Dim puerto As String = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("SERVIDOR_PUERTO"), "5080"))
        Dim carpeta As String = If(Environment.GetEnvironmentVariable("SERVIDOR_DATOS"), "")
        If carpeta = "" Then carpeta = AppDomain.CurrentDomain.BaseDirectory
        Datos.Cargar(carpeta)

        Dim oyente As New HttpListener()
        oyente.Prefixes.Add("http://localhost:" & puerto & "/")
        oyente.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
        oyente.Start()
        Console.WriteLine("Servidor de soporte (stand-in) en http://localhost:" & puerto & "/ con los datos de " & carpeta)
        Dim hilo As New Threading.Thread(Sub() Escuchar(oyente)) With {.IsBackground = True}
        hilo.Start()

        ' La consola del administrador
        Do
            Dim linea As String = Console.ReadLine()
            ' Sin consola (entrada cerrada) sigue atendiendo hasta que lo terminen
            If linea Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Dim partes = linea.Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If partes.Length = 0 Then Continue Do
            If partes(0) = "salir" Then Exit Do
            Dim r As Respuesta
            SyncLock Datos.Cerrojo
                r = Administrar("/admin/" & partes(0), If(partes.Length > 1, partes(1), ""))
            End SyncLock
            Dim cuerpo = CType(r.Cuerpo, Dictionary(Of String, Object))
            Console.WriteLine(If(cuerpo.ContainsKey("error"), cuerpo("error"), cuerpo("mensaje")))
        Loop
        oyente.Stop()
    End Sub

    Private Sub Escuchar(oyente As HttpListener)
        Do
            Dim contexto = oyente.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub(o) Atender(contexto))
        Loop
    End Sub

    ' Una línea en la consola por pedido: hora, método, ruta, código y el error si lo hubo
    Private Sub Atender(contexto As HttpListenerContext)
        Dim pedido = contexto.Request
        ' La página de los equipos remotos y su agente van aparte (Visor.vb)
        If pedido.Url.AbsolutePath.StartsWith("/visor/") OrElse pedido.Url.AbsolutePath = "/ingresar" Then Visor.Atender(contexto) : Return
        Dim r As Respuesta
        Try
            Dim texto As String
            Using lector As New IO.StreamReader(pedido.InputStream, Encoding.UTF8)
                texto = lector.ReadToEnd()
            End Using
            Dim cuerpo = TryCast(New JavaScriptSerializer().DeserializeObject(If(texto.Trim() = "", "{}", texto)), Dictionary(Of String, Object))
            If cuerpo Is Nothing Then cuerpo = New Dictionary(Of String, Object)
            SyncLock Datos.Cerrojo
                r = Rutear(pedido.HttpMethod, pedido.Url.AbsolutePath, cuerpo, pedido.QueryString)
            End SyncLock
        Catch ex As ArgumentException
            r = Mal(400, "El pedido no es un json válido.")
        Catch ex As Exception
            r = Mal(500, "Error del servidor: " & ex.Message)
        End Try

        Dim salida = CType(r.Cuerpo, Dictionary(Of String, Object))
        Console.WriteLine(Date.Now.ToString("HH:mm:ss") & " " & pedido.HttpMethod & " " & pedido.Url.AbsolutePath & " " & r.Codigo &
                          If(salida.ContainsKey("error"), " " & CStr(salida("error")), ""))
        Try
            Dim bytes = Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(r.Cuerpo))
            contexto.Response.StatusCode = r.Codigo
            contexto.Response.ContentType = "application/json; charset=utf-8"
            contexto.Response.ContentLength64 = bytes.Length
            contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
            contexto.Response.Close()
        Catch ex As Exception
            Console.WriteLine("No se pudo contestar: " & ex.Message)
        End Try
    End Sub

    Private Function Rutear(metodo As String, ruta As String, p As Dictionary(Of String, Object), q As NameValueCollection) As Respuesta
        Select Case metodo & " " & ruta.TrimEnd("/"c)
            Case "POST /api/equipos/registrar" : Return Registrar(p)
            Case "POST /api/equipos/estado" : Return EstadoPc(p)
            Case "POST /api/pc/ingresar" : Return Ingresar(p)
            Case "POST /api/pc/resumen" : Return Resumen(p)
            Case "POST /api/pc/salir" : Return Salir(p)
            Case "POST /api/pc/equipos" : Return Equipos(p)
            Case "GET /admin/aprobar", "POST /admin/aprobar", "GET /admin/revocar", "POST /admin/revocar" : Return Administrar(ruta, q("codigo"))
            Case "GET /admin/codigo", "POST /admin/codigo" : Return Administrar(ruta, q("correo"))
        End Select
        Return Mal(404, "No existe " & metodo & " " & ruta & ".")
    End Function

    ' ---- Respuestas ----------------------------------------------------------

    Private Function Bien(cuerpo As Dictionary(Of String, Object)) As Respuesta
        Return New Respuesta With {.Codigo = 200, .Cuerpo = cuerpo}
    End Function

    Private Function Mal(codigo As Integer, mensaje As String) As Respuesta
        Return New Respuesta With {.Codigo = codigo, .Cuerpo = New Dictionary(Of String, Object) From {{"error", mensaje}}}
    End Function

    ' Un dato del json recibido como texto; lo que falta es ""
    Private Function Dato(p As Dictionary(Of String, Object), campo As String) As String
        Return If(p.ContainsKey(campo) AndAlso p(campo) IsNot Nothing, Convert.ToString(p(campo)).Trim(), "")
    End Function

    ' ---- La PC: registro y estado ---------------------------------------------

    Private Function Registrar(p As Dictionary(Of String, Object)) As Respuesta
        Dim clave = Dato(p, "clave")
        Dim empresa = Datos.Empresas.FirstOrDefault(Function(e) clave <> "" AndAlso e.Clave.Equals(clave, StringComparison.OrdinalIgnoreCase))
        If empresa Is Nothing Then Return Mal(403, "La clave del cliente no es válida.")
        Dim identificador = Dato(p, "identificador")
        If identificador = "" Then Return Mal(400, "Falta el identificador de la PC.")

        ' La misma instalación conserva su registro; si viene con la clave de otra empresa, empieza de nuevo
        Dim pc = Datos.Pcs.FirstOrDefault(Function(x) x.Identificador = identificador)
        If pc IsNot Nothing AndAlso pc.Empresa <> empresa.Nombre Then
            Quitar(pc)
            pc = Nothing
        End If
        If pc Is Nothing Then
            pc = New Pc With {.ClaveEquipo = Guid.NewGuid().ToString("N"), .Identificador = identificador, .Empresa = empresa.Nombre,
                              .Codigo = Datos.NuevoCodigoPc(), .Estado = "pendiente", .Aprobado = "", .Aprobador = "", .Red = "", .VersionSo = ""}
            Datos.Pcs.Add(pc)
        End If
        pc.Nombre = Dato(p, "nombre")
        pc.Modelo = Dato(p, "modelo")
        Datos.Guardar()
        Dim cuerpo = DatosPc(pc)
        cuerpo("claveEquipo") = pc.ClaveEquipo
        Return Bien(cuerpo)
    End Function

    Private Function EstadoPc(p As Dictionary(Of String, Object)) As Respuesta
        Dim pc = Datos.PcPorClave(Dato(p, "claveEquipo"))
        If pc Is Nothing Then Return Mal(404, "Esta PC no está registrada en el servidor.")
        pc.Red = Dato(p, "red")
        pc.VersionSo = Dato(p, "versionSo")
        Datos.Guardar()
        Return Bien(DatosPc(pc))
    End Function

    ' Sin cupo: la PC espera y la empresa ya usa todas sus licencias
    Private Function DatosPc(pc As Pc) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"estado", pc.Estado}, {"codigo", pc.Codigo}, {"aprobado", pc.Aprobado}, {"aprobador", pc.Aprobador},
            {"cliente", pc.Empresa}, {"nombre", pc.Nombre},
            {"sinCupo", pc.Estado = "pendiente" AndAlso Datos.Aprobadas(pc.Empresa) >= Datos.Cupos(pc.Empresa)}}
    End Function

    ' Borra una PC y las sesiones abiertas en ella
    Private Sub Quitar(pc As Pc)
        Datos.Pcs.Remove(pc)
        Datos.Fichas.RemoveAll(Function(f) f.ClaveEquipo = pc.ClaveEquipo)
    End Sub

    ' ---- El técnico: ingreso, sesión y equipos -----------------------------------

    Private Function Ingresar(p As Dictionary(Of String, Object)) As Respuesta
        Dim pc = Datos.PcPorClave(Dato(p, "claveEquipo"))
        If pc Is Nothing Then Return Mal(404, "Esta PC no está registrada en el servidor.")
        If pc.Estado <> "aprobado" Then Return Mal(403, "Esta PC todavía no está aprobada por el administrador.")
        Dim tecnico = Datos.TecnicoPorCorreo(Dato(p, "correo"))
        If tecnico Is Nothing OrElse tecnico.Contrasena <> Dato(p, "contrasena") Then
            Return Mal(401, "El correo o la contraseña no son correctos.")
        End If
        If tecnico.Empresa <> pc.Empresa Then Return Mal(403, "Su usuario no pertenece a la empresa de esta PC.")

        ' Sin el código enviado, se manda uno nuevo
        Dim codigo = Dato(p, "codigo")
        Dim enviado As String = Nothing
        If codigo = "" OrElse Not Datos.Codigos.TryGetValue(tecnico.Correo, enviado) OrElse enviado <> codigo Then
            Dim nuevo = Datos.NuevoCodigoCorreo()
            Datos.Codigos(tecnico.Correo) = nuevo
            Datos.Guardar()
            Console.WriteLine("Correo para " & tecnico.Correo & ": su código para ingresar es " & nuevo)
            Return New Respuesta With {.Codigo = 401, .Cuerpo = New Dictionary(Of String, Object) From {{"faltaCodigo", True},
                {"error", If(codigo = "", "Le enviamos un código de 6 dígitos a su correo. Escríbalo para ingresar.",
                                          "El código no es correcto. Le enviamos uno nuevo a su correo.")}}}
        End If

        Datos.Codigos.Remove(tecnico.Correo)
        Dim recordar = p.ContainsKey("recordar") AndAlso Equals(p("recordar"), True)
        Dim ficha As New Ficha With {.Valor = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N"),
                                     .ClaveEquipo = pc.ClaveEquipo, .Correo = tecnico.Correo, .Vence = Datos.Ahora() + If(recordar, SegundosRecordar, SegundosSesion)}
        Datos.Fichas.Add(ficha)
        Datos.Guardar()
        Return Bien(DatosSesion(ficha))
    End Function

    Private Function Resumen(p As Dictionary(Of String, Object)) As Respuesta
        Dim ficha = Datos.FichaViva(Dato(p, "ficha"), Dato(p, "claveEquipo"))
        If ficha Is Nothing Then Return Mal(401, "La sesión venció. Inicie sesión otra vez.")
        Return Bien(DatosSesion(ficha))
    End Function

    Private Function DatosSesion(ficha As Ficha) As Dictionary(Of String, Object)
        Dim tecnico = Datos.TecnicoPorCorreo(ficha.Correo)
        Return New Dictionary(Of String, Object) From {
            {"ficha", ficha.Valor}, {"nombre", tecnico.Nombre}, {"rol", tecnico.Rol}, {"cliente", tecnico.Empresa},
            {"remotos", Datos.Remotos(tecnico.Empresa).Count}, {"enLinea", Datos.EnLinea(tecnico.Empresa)}, {"vence", ficha.Vence}}
    End Function

    Private Function Salir(p As Dictionary(Of String, Object)) As Respuesta
        Dim ficha = Datos.FichaViva(Dato(p, "ficha"), Dato(p, "claveEquipo"))
        If ficha Is Nothing Then Return Mal(401, "La sesión venció. Inicie sesión otra vez.")
        Datos.Fichas.Remove(ficha)
        Datos.Guardar()
        Return Bien(New Dictionary(Of String, Object) From {{"ok", True}})
    End Function

    Private Function Equipos(p As Dictionary(Of String, Object)) As Respuesta
        Dim ficha = Datos.FichaViva(Dato(p, "ficha"), Dato(p, "claveEquipo"))
        If ficha Is Nothing Then Return Mal(401, "La sesión venció. Inicie sesión otra vez.")
        Return Bien(New Dictionary(Of String, Object) From {{"equipos", Datos.Remotos(Datos.PcPorClave(ficha.ClaveEquipo).Empresa)}})
    End Function

    ' ---- El administrador ---------------------------------------------------------
    ' /admin/aprobar?codigo=... y /admin/revocar?codigo=... llevan el código de la PC;
    ' /admin/codigo?correo=..., el correo del técnico (GET o POST). En la consola se
    ' escribe lo mismo sin "/admin/": "aprobar CODIGO".

    Private Function Administrar(ruta As String, valor As String) As Respuesta
        Dim orden = ruta.TrimEnd("/"c).Substring("/admin/".Length)
        If orden = "codigo" Then
            Dim enviado As String = Nothing
            If Not Datos.Codigos.TryGetValue(If(valor, "").Trim(), enviado) Then Return Mal(404, "No hay un código enviado a ese correo.")
            Return Bien(New Dictionary(Of String, Object) From {{"codigo", enviado}, {"mensaje", "Código enviado: " & enviado}})
        End If
        If orden <> "aprobar" AndAlso orden <> "revocar" Then Return Mal(404, "Órdenes: aprobar CODIGO, revocar CODIGO, codigo CORREO, salir.")

        Dim pc = Datos.PcPorCodigo(valor)
        If pc Is Nothing Then Return Mal(404, "No hay una PC con el código " & valor & ".")
        Dim cual = "La PC " & pc.Nombre & " (" & pc.Codigo & ") de " & pc.Empresa
        If orden = "revocar" Then
            ' Revocada, la PC deja de existir aquí: su próxima consulta recibe 404 y pierde su sesión
            Quitar(pc)
            Datos.Guardar()
            Return Bien(New Dictionary(Of String, Object) From {{"mensaje", cual & " fue revocada."}})
        End If
        If pc.Estado = "aprobado" Then Return Bien(New Dictionary(Of String, Object) From {{"mensaje", cual & " ya estaba aprobada."}})
        If Datos.Aprobadas(pc.Empresa) >= Datos.Cupos(pc.Empresa) Then
            Return Mal(409, pc.Empresa & " no tiene licencias libres: use revocar con otra PC.")
        End If
        ' Aprueba en nombre del administrador de la empresa, si tecnicos.txt tiene uno
        Dim jefe = Datos.Tecnicos.FirstOrDefault(Function(t) t.Empresa = pc.Empresa AndAlso t.Rol = "Administrador")
        pc.Estado = "aprobado"
        pc.Aprobado = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
        pc.Aprobador = If(jefe Is Nothing, "Administrador", jefe.Nombre)
        Datos.Guardar()
        Return Bien(New Dictionary(Of String, Object) From {{"mensaje", cual & " fue aprobada."}})
    End Function

End Module
