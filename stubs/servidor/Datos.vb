Imports System.Text

' Lo que el servidor stand-in sabe: los datos que trae a su lado (empresas.txt,
' tecnicos.txt y una carpeta por equipo remoto en remotos/) y su estado, que
' guarda en estado.txt en la misma carpeta.

''' <summary>Una empresa cliente: su clave y cuántas PC aprobadas admite.</summary>
Friend Class Empresa
    Public Nombre, Clave As String
    Public Cupos As Integer
End Class

Friend Class Tecnico
    Public Correo, Contrasena, Nombre, Rol, Empresa As String
End Class

''' <summary>Una PC registrada. Estado es "pendiente" o "aprobado".</summary>
Friend Class Pc
    Public ClaveEquipo, Identificador, Empresa, Nombre, Modelo, Codigo, Estado, Aprobado, Aprobador, Red, VersionSo As String
End Class

''' <summary>Una sesión de técnico abierta en una PC. Vence en segundos Unix.</summary>
Friend Class Ficha
    Public Valor, ClaveEquipo, Correo As String
    Public Vence As Long
End Class

Friend Module Datos

    ' Todo cambio del estado se hace con este cerrojo tomado
    Public ReadOnly Cerrojo As New Object()
    Public Carpeta As String = ""
    Public ReadOnly Empresas As New List(Of Empresa)
    Public ReadOnly Tecnicos As New List(Of Tecnico)
    Public ReadOnly Pcs As New List(Of Pc)
    Public ReadOnly Fichas As New List(Of Ficha)
    ' El último código "enviado por correo" a cada técnico
    Public ReadOnly Codigos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _azar As New Random()

    Private ReadOnly Property ArchivoEstado As String
        Get
            Return IO.Path.Combine(Carpeta, "estado.txt")
        End Get
    End Property

    Public Sub Cargar(carpetaDatos As String)
        Carpeta = carpetaDatos
        For Each c In Filas(IO.Path.Combine(Carpeta, "empresas.txt"), "|"c)
            Empresas.Add(New Empresa With {.Nombre = c(0), .Clave = c(1), .Cupos = CInt(c(2))})
        Next
        For Each c In Filas(IO.Path.Combine(Carpeta, "tecnicos.txt"), "|"c)
            Tecnicos.Add(New Tecnico With {.Correo = c(0), .Contrasena = c(1), .Nombre = c(2), .Rol = c(3), .Empresa = c(4)})
        Next
        For Each c In Filas(ArchivoEstado, ControlChars.Tab)
            Select Case c(0)
                Case "pc"
                    Pcs.Add(New Pc With {.ClaveEquipo = c(1), .Identificador = c(2), .Empresa = c(3), .Nombre = c(4),
                        .Modelo = c(5), .Codigo = c(6), .Estado = c(7), .Aprobado = c(8), .Aprobador = c(9), .Red = c(10), .VersionSo = c(11)})
                Case "ficha"
                    Fichas.Add(New Ficha With {.Valor = c(1), .ClaveEquipo = c(2), .Correo = c(3), .Vence = CLng(c(4))})
                Case "codigo"
                    Codigos(c(1)) = c(2)
            End Select
        Next
    End Sub

    ' Las filas de un archivo de datos, sin las vacías ni las que empiezan con #
    Private Function Filas(archivo As String, separador As Char) As List(Of String())
        Dim lista As New List(Of String())
        If Not IO.File.Exists(archivo) Then Return lista
        For Each linea In IO.File.ReadAllLines(archivo, Encoding.UTF8)
            If linea.Trim() = "" OrElse linea.StartsWith("#") Then Continue For
            lista.Add(linea.Split(separador).Select(Function(x) x.Trim()).ToArray())
        Next
        Return lista
    End Function

    Public Sub Guardar()
        Dim lineas As New List(Of String)
        For Each p In Pcs
            lineas.Add(Unir("pc", p.ClaveEquipo, p.Identificador, p.Empresa, p.Nombre, p.Modelo, p.Codigo,
                            p.Estado, p.Aprobado, p.Aprobador, p.Red, p.VersionSo))
        Next
        For Each f In Fichas
            lineas.Add(Unir("ficha", f.Valor, f.ClaveEquipo, f.Correo, f.Vence.ToString()))
        Next
        For Each c In Codigos
            lineas.Add(Unir("codigo", c.Key, c.Value))
        Next
        IO.File.WriteAllLines(ArchivoEstado, lineas, Encoding.UTF8)
    End Sub

    Private Function Unir(ParamArray campos() As String) As String
        Return String.Join(ControlChars.Tab, campos.Select(Function(x) If(x, "").Replace(ControlChars.Tab, " "c)))
    End Function

    ' ---- Búsquedas -----------------------------------------------------------

    Public Function PcPorClave(claveEquipo As String) As Pc
        Return Pcs.FirstOrDefault(Function(p) claveEquipo <> "" AndAlso p.ClaveEquipo = claveEquipo)
    End Function

    Public Function PcPorCodigo(codigo As String) As Pc
        Return Pcs.FirstOrDefault(Function(p) p.Codigo.Equals(If(codigo, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function TecnicoPorCorreo(correo As String) As Tecnico
        Return Tecnicos.FirstOrDefault(Function(t) t.Correo.Equals(If(correo, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function Aprobadas(empresa As String) As Integer
        Return Pcs.Where(Function(p) p.Empresa = empresa AndAlso p.Estado = "aprobado").Count()
    End Function

    Public Function Cupos(empresa As String) As Integer
        Return Empresas.Where(Function(e) e.Nombre = empresa).Select(Function(e) e.Cupos).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Una ficha viva, de esta PC si se da su clave. Nothing si no existe, venció, o su PC o
    ''' su técnico ya no están.
    ''' </summary>
    Public Function FichaViva(valor As String, Optional claveEquipo As String = Nothing) As Ficha
        Dim f = Fichas.FirstOrDefault(Function(x) valor <> "" AndAlso x.Valor = valor)
        If f Is Nothing OrElse (claveEquipo IsNot Nothing AndAlso f.ClaveEquipo <> claveEquipo) Then Return Nothing
        Dim pc = PcPorClave(f.ClaveEquipo)
        If f.Vence <= Ahora() OrElse pc Is Nothing OrElse pc.Estado <> "aprobado" OrElse TecnicoPorCorreo(f.Correo) Is Nothing Then
            Fichas.Remove(f)
            Guardar()
            Return Nothing
        End If
        Return f
    End Function

    ' Técnicos distintos de la empresa con una sesión vigente
    Public Function EnLinea(empresa As String) As Integer
        Return Fichas.Where(Function(f) f.Vence > Ahora() AndAlso
            Pcs.Any(Function(p) p.ClaveEquipo = f.ClaveEquipo AndAlso p.Empresa = empresa)).
            Select(Function(f) f.Correo.ToLowerInvariant()).Distinct().Count()
    End Function

    ' ---- Valores nuevos ------------------------------------------------------

    Public Function Ahora() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    End Function

    ' Código de la PC para el administrador, como "K7P-4Q2", distinto de los que ya hay
    Public Function NuevoCodigoPc() As String
        Const Letras As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim codigo As String
        Do
            codigo = ""
            For i = 1 To 6
                If i = 4 Then codigo &= "-"
                codigo &= Letras(_azar.Next(Letras.Length))
            Next
        Loop While PcPorCodigo(codigo) IsNot Nothing
        Return codigo
    End Function

    Public Function NuevoCodigoCorreo() As String
        Return _azar.Next(0, 1000000).ToString("000000")
    End Function

    ' ---- Los equipos remotos ---------------------------------------------------
    ' Cada uno es una carpeta remotos/ID con equipo.txt ("nombre=valor") y la
    ' carpeta almacenamiento/, que hace de memoria del equipo.

    Public Function CarpetaRemoto(id As Integer) As String
        Return IO.Path.Combine(Carpeta, "remotos", id.ToString())
    End Function

    Public Function Propiedades(archivo As String) As Dictionary(Of String, String)
        Dim datos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each c In Filas(archivo, "="c)
            datos(c(0)) = String.Join("=", c.Skip(1))
        Next
        Return datos
    End Function

    ''' <summary>
    ''' Los equipos remotos de una empresa, por id. Lo libre es el total menos lo que ocupa el
    ''' sistema y lo que hay en almacenamiento/; sin total, libre y total van como null.
    ''' </summary>
    Public Function Remotos(empresa As String) As List(Of Dictionary(Of String, Object))
        Dim lista As New List(Of Dictionary(Of String, Object))
        Dim raiz = IO.Path.Combine(Carpeta, "remotos")
        If Not IO.Directory.Exists(raiz) Then Return lista
        Dim ids = IO.Directory.GetDirectories(raiz).Select(Function(d) IO.Path.GetFileName(d)).
            Where(Function(n) n.All(AddressOf Char.IsDigit)).Select(Function(n) CInt(n)).OrderBy(Function(n) n)
        For Each id In ids
            Dim p = Propiedades(IO.Path.Combine(CarpetaRemoto(id), "equipo.txt"))
            If Not p.ContainsKey("empresa") OrElse p("empresa") <> empresa Then Continue For
            Dim dato = Function(k As String) If(p.ContainsKey(k), p(k), "")
            Dim total As Long? = Nothing, libre As Long? = Nothing
            If dato("total") <> "" Then
                Dim memoria = IO.Path.Combine(CarpetaRemoto(id), "almacenamiento")
                Dim usado = If(IO.Directory.Exists(memoria),
                    IO.Directory.GetFiles(memoria, "*", IO.SearchOption.AllDirectories).Sum(Function(a) New IO.FileInfo(a).Length), 0L)
                total = CLng(dato("total"))
                libre = Math.Max(0L, total.Value - CLng(If(dato("sistema") = "", "0", dato("sistema"))) - usado)
            End If
            lista.Add(New Dictionary(Of String, Object) From {
                {"id", id}, {"nombre", dato("nombre")}, {"modelo", dato("modelo")},
                {"bateria", If(dato("bateria") = "", Nothing, CType(CInt(dato("bateria")), Integer?))},
                {"cargando", dato("cargando") = "si"}, {"red", dato("red")}, {"android", dato("android")},
                {"ip", dato("ip")}, {"compilacion", dato("compilacion")}, {"libre", libre}, {"total", total}})
        Next
        Return lista
    End Function

End Module
