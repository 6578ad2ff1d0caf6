''' <summary>
''' Lee un apk sin instalarlo: el manifiesto binario, el nombre en resources.arsc y los
''' certificados de las firmas (bloque de firma v3/v2 o, si no lo hay, META-INF de v1).
''' </summary>
Friend Module LectorApk

    ' Atributos de Android por su identificador, por si el manifiesto no trae los nombres.
    Private ReadOnly _atributos As New Dictionary(Of Integer, String) From {
        {&H1010001, "label"}, {&H1010003, "name"}, {&H1010024, "value"},
        {&H101021B, "versionCode"}, {&H101021C, "versionName"}, {&H1010272, "testOnly"},
        {&H101055B, "isFeatureSplit"}, {&H1010576, "versionCodeMajor"},
        {&H1010591, "isSplitRequired"}, {&H101064E, "requiredSplitTypes"}}

    ' Bloques del APK Signing Block con certificados, en el orden en que Android los prefiere.
    Private ReadOnly _bloquesFirma As Integer() = {&HF05368C0, &H7109871A}

    ''' <summary>
    ''' Open failures become an IOException and any parsing failure becomes an InvalidDataException,
    ''' so callers only need to handle those two; the Using closes the stream even when parsing
    ''' throws.
    ''' </summary>
    Public Function Leer(ruta As String) As DatosApk
        Dim archivo As IO.FileStream
        Try
            ' The file is opened outside the Using, so a failure to open is reported apart from a
            ' malformed file.
            archivo = IO.File.OpenRead(ruta)
        Catch ex As Exception
            Throw New IO.IOException("No se pudo abrir el archivo.", ex)
        End Try
        Using archivo
            Try
                ' Truncated or corrupt chunks usually surface here as index-out-of-range errors,
                ' which are rewrapped as InvalidDataException.
                Return LeerApk(archivo)
            Catch ex As Exception
                Throw New IO.InvalidDataException(
                    "El archivo no es un APK válido o está dañado.", ex)
            End Try
        End Using
    End Function

    Private Function LeerApk(archivo As IO.FileStream) As DatosApk
        Dim apk As New DatosApk
        Using zip As New IO.Compression.ZipArchive(archivo, IO.Compression.ZipArchiveMode.Read)
            ' The manifest is required, but resources.arsc may be absent; then tabla is Nothing
            ' and every resource reference resolves to Nothing.
            Dim manifiesto = Contenido(zip.GetEntry("AndroidManifest.xml"))
            If manifiesto Is Nothing Then Throw New IO.InvalidDataException("Falta el manifiesto.")
            LeerManifiesto(manifiesto, Contenido(zip.GetEntry("resources.arsc")), apk)
            ' Android usa el bloque de firma v3/v2 si existe; la firma v1 solo sin él.
            Dim certificados = CertificadosDelBloque(archivo)
            ' Only when the signing block yields nothing: each .RSA, .DSA or .EC entry under
            ' META-INF contributes one certificate, and names are upper-cased so case does not
            ' matter.
            If certificados.Count = 0 Then
                For Each e In zip.Entries
                    Dim n = e.FullName.ToUpperInvariant()
                    If n.StartsWith("META-INF/") AndAlso (n.EndsWith(".RSA") OrElse
                        n.EndsWith(".DSA") OrElse n.EndsWith(".EC")) Then _
                        certificados.Add(CertificadoPkcs7(Contenido(e)))
                Next
            End If
            ' Firmas gets one hash per certificate, in signing-block order or in zip entry order
            ' for v1.
            For Each c In certificados
                apk.Firmas.Add(Huella(c))
            Next
        End Using
        Return apk
    End Function

    ' Bytes de una entrada del zip, o Nothing si no está.
    Private Function Contenido(e As IO.Compression.ZipArchiveEntry) As Byte()
        ' Nothing rather than an empty array lets callers tell a missing entry apart from an empty
        ' one.
        If e Is Nothing Then Return Nothing
        Using s = e.Open(), m As New IO.MemoryStream
            s.CopyTo(m)
            Return m.ToArray()
        End Using
    End Function

    ' Huella como la muestra dumpsys: Signature.hashCode() de Java, en hexadecimal.
    Private Function Huella(der As Byte()) As String
        ' Emulates Java int arithmetic: each byte is taken as signed (0xFF becomes -1), then h =
        ' h*31 + b, masked to 32 bits. For bytes {1, 2}: 1 → 32 → 994, giving "3e2", unpadded
        ' lowercase hex.
        Dim h As Long = 1
        For Each b In der
            h = (h * 31 + b - If(b > 127, 256, 0)) And &HFFFFFFFFL
        Next
        Return h.ToString("x")
    End Function

    ''' <summary>
    ''' Reads an unsigned 16-bit value at byte offset p in machine byte order; every format parsed
    ''' here is little-endian.
    ''' </summary>
    Private Function U16(d As Byte(), p As Integer) As Integer
        Return BitConverter.ToUInt16(d, p)
    End Function

    Private Function I32(d As Byte(), p As Integer) As Integer
        Return BitConverter.ToInt32(d, p)
    End Function

    ' Tabla de cadenas (ResStringPool), en UTF-8 o UTF-16.
    Private Function Cadenas(d As Byte(), p As Integer) As String()
        ' From the pool header: string count at +8, flags at +16 (0x100 marks UTF-8), string data
        ' offset at +20. The offsets table follows the header, whose size is at +2.
        Dim n = I32(d, p + 8), utf8 = (I32(d, p + 16) And &H100) <> 0
        Dim r(n - 1) As String
        For i = 0 To n - 1
            Dim q = p + I32(d, p + 20) + I32(d, p + U16(d, p + 2) + i * 4)
            Dim largo As Integer
            If utf8 Then
                ' Primero el largo en caracteres (se salta), luego en bytes.
                q += If(d(q) > 127, 2, 1)
                largo = d(q) : q += 1
                If largo > 127 Then largo = ((largo And &H7F) << 8) Or d(q) : q += 1
                r(i) = System.Text.Encoding.UTF8.GetString(d, q, largo)
            Else
                ' UTF-16 lengths are in 16-bit units, using two units when the high bit is set;
                ' GetString needs bytes, hence largo * 2.
                largo = U16(d, q) : q += 2
                If largo > &H7FFF Then largo = ((largo And &H7FFF) << 16) Or U16(d, q) : q += 2
                r(i) = System.Text.Encoding.Unicode.GetString(d, q, largo * 2)
            End If
        Next
        Return r
    End Function

    ' Valor tipado (Res_value): texto, número o sí/no; las referencias se buscan en la tabla.
    Private Function Valor(tipo As Integer, dato As Integer, bruto As Integer, textos As String(),
                           tabla As Byte(), nivel As Integer) As Object
        Select Case tipo
            ' Every reference hop raises nivel, and Recurso gives up past 5, so reference cycles
            ' end.
            Case 1, 7 : Return Recurso(tabla, dato, nivel + 1)
            Case 3 : Return textos(dato)
            Case &H10, &H11 : Return dato
            Case &H12 : Return dato <> 0
            ' Entrada passes -1 for bruto, so unknown types inside resources.arsc yield Nothing;
            ' only manifest attributes fall back to their raw string.
            Case Else : Return If(bruto >= 0, textos(bruto), Nothing)
        End Select
    End Function

    ' Valor de un recurso en resources.arsc: el de la configuración por defecto, o el primero.
    Private Function Recurso(t As Byte(), id As Integer, nivel As Integer) As Object
        ' The id is split into bytes: for &H7F030001 the package is 0x7F, the type is 3 and the
        ' entry index is 1.
        If t Is Nothing OrElse nivel > 5 Then Return Nothing
        Dim textos As String() = Nothing, hallado As Object = Nothing
        Dim p = U16(t, 2)
        Do While p + 8 <= t.Length
            ' Only the first string pool met is kept, and resource string values index into it.
            If U16(t, p) = 1 AndAlso textos Is Nothing Then textos = Cadenas(t, p)
            ' A package chunk is matched by the id at +8; its children are scanned from the end of
            ' its header up to its size at +4.
            If U16(t, p) = &H200 AndAlso I32(t, p + 8) = ((id >> 24) And &HFF) Then
                Dim q = p + U16(t, p + 2)
                Do While q < p + I32(t, p + 4)
                    If U16(t, q) = &H201 AndAlso t(q + 8) = ((id >> 16) And &HFF) Then
                        Dim v = Entrada(t, q, id And &HFFFF, textos, nivel)
                        ' Configuración por defecto: todos sus campos a cero.
                        Dim porDefecto = True
                        ' The config starts at +20 with its own size first; it is the default when
                        ' every byte after that size field is zero. With size 64 this checks q+24
                        ' through q+83.
                        For i = q + 24 To q + 19 + I32(t, q + 20)
                            If t(i) <> 0 Then porDefecto = False
                        Next
                        ' A default-config value returns at once; otherwise the first non-Nothing
                        ' value from another config is kept.
                        If v IsNot Nothing AndAlso porDefecto Then Return v
                        If hallado Is Nothing Then hallado = v
                    End If
                    q += I32(t, q + 4)
                Loop
            End If
            p += I32(t, p + 4)
        Loop
        Return hallado
    End Function

    ' Una entrada de un bloque de tipo (ResTable_type), o Nothing si no está o es compuesta.
    Private Function Entrada(t As Byte(), q As Integer, indice As Integer, textos As String(),
                             nivel As Integer) As Object
        ' Entry count is at +12 and the entries start offset at +16. Flag bit 1 at +9 means sparse
        ' pairs, and bit 2 means 16-bit offsets in 4-byte units, with 0xFFFF meaning absent.
        Dim n = I32(t, q + 12), cabeza = q + U16(t, q + 2), desde = -1
        If (t(q + 9) And 1) <> 0 Then
            ' Disperso: pares de índice y desplazamiento / 4.
            For i = 0 To n - 1
                If U16(t, cabeza + i * 4) = indice Then desde = U16(t, cabeza + i * 4 + 2) * 4
            Next
        ElseIf indice < n AndAlso (t(q + 9) And 2) <> 0 Then
            If U16(t, cabeza + indice * 2) <> &HFFFF Then desde = U16(t, cabeza + indice * 2) * 4
        ElseIf indice < n Then
            ' A 32-bit offset of -1 leaves desde negative, so a missing entry returns Nothing.
            desde = I32(t, cabeza + indice * 4)
        End If
        If desde < 0 Then Return Nothing
        ' Flag 8 marks a compact entry whose type is the high byte of the flags and whose data is
        ' at +4. Flag 1 marks a complex entry, which is skipped; otherwise the value follows the
        ' entry header.
        Dim e = q + I32(t, q + 16) + desde, marcas = U16(t, e + 2)
        If (marcas And 8) <> 0 Then Return Valor(marcas >> 8, I32(t, e + 4), -1, textos, t, nivel)
        If (marcas And 1) <> 0 Then Return Nothing
        Dim v = e + U16(t, e)
        Return Valor(t(v + 3), I32(t, v + 4), -1, textos, t, nivel)
    End Function

    ' Recorre el AndroidManifest.xml binario y llena los datos del apk.
    Private Sub LeerManifiesto(x As Byte(), tabla As Byte(), apk As DatosApk)
        ' A binary XML document starts with chunk type 3; plain-text XML fails this check.
        If U16(x, 0) <> 3 Then Throw New IO.InvalidDataException("Manifiesto no binario.")
        Dim textos As String() = {}, ids As Integer() = {}
        Dim codigo As Object = Nothing, mayor As Object = Nothing
        Dim p = U16(x, 2)
        Do While p + 8 <= x.Length
            Select Case U16(x, p)
                Case 1 : textos = Cadenas(x, p)
                Case &H180
                    ' The id map holds (size - header) / 4 ints, so 48 - 8 gives 10. Entry i is
                    ' the resource id of pool string i.
                    ReDim ids((I32(x, p + 4) - U16(x, p + 2)) \ 4 - 1)
                    Buffer.BlockCopy(x, p + U16(x, p + 2), ids, 0, ids.Length * 4)
                Case &H102
                    Dim atr As New Dictionary(Of String, Object)
                    ' Extension fields: attribute start at +8, stride at +10, count at +12 and
                    ' element name at +4. Within an attribute, the name is at +4, the raw string
                    ' at +8, the type at +15 and the data at +16.
                    Dim ext = p + U16(x, p + 2), paso = U16(x, ext + 10)
                    For i = 0 To U16(x, ext + 12) - 1
                        Dim a = ext + U16(x, ext + 8) + i * paso, nombre = I32(x, a + 4)
                        Dim clave = textos(nombre)
                        If nombre < ids.Length AndAlso _atributos.ContainsKey(ids(nombre)) Then _
                            clave = _atributos(ids(nombre))
                        ' A repeated key overwrites the earlier value.
                        atr(clave) = Valor(x(a + 15), I32(x, a + 16), I32(x, a + 8), textos,
                                           tabla, 0)
                    Next
                    ' Missing or Nothing values read as "", and si compares lower-cased text, so a
                    ' Boolean True ("True") counts.
                    Dim texto = Function(k As String) If(atr.ContainsKey(k),
                        If(atr(k), "").ToString(), "")
                    Dim si = Function(k As String) texto(k).ToLowerInvariant() = "true"
                    Select Case textos(I32(x, ext + 4))
                        Case "manifest"
                            apk.Paquete = texto("package")
                            apk.Version = texto("versionName")
                            If atr.ContainsKey("versionCode") Then codigo = atr("versionCode")
                            If atr.ContainsKey("versionCodeMajor") Then _
                                mayor = atr("versionCodeMajor")
                            ' Later elements can only set Dividido to True, never reset it.
                            apk.Dividido = texto("split") <> "" OrElse si("isFeatureSplit")
                        Case "application"
                            apk.Nombre = texto("label")
                            apk.DePrueba = si("testOnly")
                            If si("isSplitRequired") OrElse texto("requiredSplitTypes") <> "" Then _
                                apk.Dividido = True
                        Case "meta-data"
                            If texto("name") = "com.android.vending.splits.required" AndAlso
                                si("value") Then apk.Dividido = True
                    End Select
            End Select
            ' Binary XML is a flat run of chunks, so advancing by each size visits every element,
            ' nested or not.
            p += I32(x, p + 4)
        Loop
        ' El código largo de Android: versionCodeMajor en los 32 bits altos.
        If TypeOf codigo Is Integer Then apk.Codigo = (CLng(codigo) And &HFFFFFFFFL) Or
            If(TypeOf mayor Is Integer, CLng(mayor) << 32, 0L)
    End Sub

    ' Certificados del APK Signing Block, que va justo antes del directorio central del zip.
    Private Function CertificadosDelBloque(f As IO.Stream) As List(Of Byte())
        Dim r As New List(Of Byte())
        ' 65557 is the 22-byte end record plus the largest possible zip comment of 65535 bytes.
        Dim cola = Bytes(f, Math.Max(0, f.Length - 65557), CInt(Math.Min(f.Length, 65557)))
        Dim fin = cola.Length - 22
        ' Scans backwards from the last position where the end record could start.
        Do While fin >= 0 AndAlso I32(cola, fin) <> &H6054B50
            fin -= 1
        Loop
        If fin < 0 Then Return r
        Dim directorio As Long = BitConverter.ToUInt32(cola, fin + 16)
        ' At least 32 bytes must precede the central directory: the 8-byte leading size plus the
        ' 24-byte footer.
        If directorio < 32 Then Return r
        Dim pie = Bytes(f, directorio - 24, 24)
        If System.Text.Encoding.ASCII.GetString(pie, 8, 16) <> "APK Sig Block 42" Then Return r
        Dim largo = BitConverter.ToInt64(pie, 0)
        ' The size excludes its own leading 8 bytes, so reading from directorio - largo skips that
        ' field, and largo - 24 bytes stop before the footer, leaving only the id/value pairs.
        Dim b = Bytes(f, directorio - largo, CInt(largo - 24))
        For Each id In _bloquesFirma
            Dim p = 0
            Do While p + 12 <= b.Length
                ' Each pair is an 8-byte length, a 4-byte id and the value. The value begins with
                ' the signer sequence length at p+12, so the signers start at p+16.
                If I32(b, p + 8) = id Then
                    ' Firmantes; de cada uno, el primer certificado de sus datos firmados.
                    Dim s = p + 16
                    Do While s < p + 12 + I32(b, p + 12)
                        ' s+4 starts the signer and s+8 holds the digests length inside the signed
                        ' data, so c is the certificates length prefix; the first certificate's
                        ' length is at c+4 and its bytes start at c+8.
                        Dim c = s + 8 + 4 + I32(b, s + 8)
                        r.Add(b.Skip(c + 8).Take(I32(b, c + 4)).ToArray())
                        s += 4 + I32(b, s)
                    Loop
                    Return r
                End If
                ' The length excludes its own 8 bytes.
                p += 8 + CInt(BitConverter.ToInt64(b, p))
            Loop
        Next
        Return r
    End Function

    Private Function Bytes(f As IO.Stream, desde As Long, largo As Integer) As Byte()
        ' Stream.Read may return fewer bytes than asked, so it loops; hitting the end early throws
        ' instead of returning a short array.
        Dim r(largo - 1) As Byte
        f.Position = desde
        Dim leidos = 0
        Do While leidos < largo
            Dim n = f.Read(r, leidos, largo - leidos)
            If n = 0 Then Throw New IO.EndOfStreamException()
            leidos += n
        Loop
        Return r
    End Function

    ' Certificado del firmante de un bloque PKCS#7 (SignedData) de la firma v1.
    Private Function CertificadoPkcs7(d As Byte()) As Byte()
        Dim cms As New Security.Cryptography.Pkcs.SignedCms
        cms.Decode(d)
        ' Only the first signer is used; if its certificate was not matched, the first certificate
        ' in the set is taken.
        Return If(cms.SignerInfos(0).Certificate, cms.Certificates(0)).RawData
    End Function

End Module
