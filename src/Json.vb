Imports System.Globalization
Imports System.Text

''' <summary>
''' Lectura puntual de valores de un json plano. Sirve para respuestas
''' sencillas, en las que no es necesario un parser completo.
''' </summary>
Friend Module Json

    ''' <summary>
    ''' A missing field or a null value gives an empty string.
    ''' </summary>
    Public Function Texto(json As String, campo As String) As String
        Return Valor(json, campo)
    End Function

    ''' <summary>
    ''' The raw value is parsed with the invariant culture. A missing, fractional or
    ''' out-of-range value gives 0, so "12.5" yields 0, the same as an absent field.
    ''' </summary>
    Public Function Numero(json As String, campo As String) As Integer
        Dim resultado As Integer
        If Integer.TryParse(Valor(json, campo), NumberStyles.Integer,
                            CultureInfo.InvariantCulture, resultado) Then
            Return resultado
        End If
        Return 0
    End Function

    Public Function NumeroLargo(json As String, campo As String) As Long
        Dim resultado As Long
        If Long.TryParse(Valor(json, campo), NumberStyles.Integer,
                            CultureInfo.InvariantCulture, resultado) Then
            Return resultado
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Only true, in any case, gives True. A quoted "true" also qualifies, because CadenaLeida
    ''' removes the quotes before the comparison.
    ''' </summary>
    Public Function Booleano(json As String, campo As String) As Boolean
        Return Valor(json, campo).Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Escapa un texto para incluirlo como valor en un json.</summary>
    Public Function Cadena(valor As String) As String
        ' The result includes its surrounding quotes. Nothing is treated as empty and yields
        ' just two quote characters, and a"b becomes "a\"b".
        Dim salida As New StringBuilder("""")
        For Each caracter In If(valor, "")
            Select Case caracter
                Case """"c
                    salida.Append("\""")
                Case "\"c
                    salida.Append("\\")
                Case ChrW(10)
                    salida.Append("\n")
                Case ChrW(13)
                    salida.Append("\r")
                Case ChrW(9)
                    salida.Append("\t")
                Case Else
                    salida.Append(caracter)
            End Select
        Next
        Return salida.Append("""").ToString
    End Function

    ''' <summary>Valor asociado a un campo, sin anidamientos.</summary>
    Private Function Valor(json As String, campo As String) As String
        If String.IsNullOrEmpty(json) OrElse campo = "" Then Return ""

        ' The quoted field name is searched for case-insensitively, so the field "Id" also
        ' matches the request "id".
        Dim clave = """" & campo & """"
        Dim desde = 0
        Do While desde < json.Length
            Dim pos = json.IndexOf(clave, desde, StringComparison.OrdinalIgnoreCase)
            If pos < 0 Then Return ""

            Dim avance = pos + clave.Length
            While avance < json.Length AndAlso Char.IsWhiteSpace(json(avance))
                avance += 1
            End While

            ' The name is accepted only when a colon follows it, after optional whitespace.
            ' Otherwise, for example when the same text appears as a value, the search
            ' continues just past that occurrence.
            If avance < json.Length AndAlso json(avance) = ":"c Then
                Return ValorDesde(json, avance + 1)
            End If

            desde = pos + clave.Length
        Loop

        Return ""
    End Function

    Private Function ValorDesde(json As String, desde As Integer) As String
        While desde < json.Length AndAlso Char.IsWhiteSpace(json(desde))
            desde += 1
        End While

        If desde >= json.Length Then Return ""

        ' A quoted value is decoded by CadenaLeida. Any other value is read as raw text.
        If json(desde) = """"c Then
            Return CadenaLeida(json, desde)
        End If

        ' An unquoted value runs up to the next comma, closing brace or closing bracket. In
        ' {"n": 42 , "x":1} the scan stops at the comma, and trimming gives "42".
        Dim fin = desde
        While fin < json.Length AndAlso json(fin) <> ","c AndAlso json(fin) <> "}"c AndAlso
                                                      json(fin) <> "]"c
            fin += 1
        End While

        Dim crudo = json.Substring(desde, fin - desde).Trim
        ' A bare null becomes empty, the same as a missing field.
        If crudo = "null" Then Return ""
        Return crudo
    End Function

    Private Function CadenaLeida(json As String, desde As Integer) As String
        Dim salida As New StringBuilder
        ' Reading starts after the opening quote and stops at the first unescaped quote. If
        ' there is no closing quote, everything to the end of the text is returned.
        Dim i = desde + 1
        While i < json.Length
            Dim c = json(i)
            ' A backslash as the very last character is not treated as an escape and is copied
            ' as it is.
            If c = "\"c AndAlso i + 1 < json.Length Then
                i += 1
                Select Case json(i)
                    Case "n"c
                        salida.Append(ChrW(10))
                    Case "r"c
                        salida.Append(ChrW(13))
                    Case "t"c
                        salida.Append(ChrW(9))
                    Case "u"c
                        Dim uni As Integer
                        If i + 4 < json.Length AndAlso
                           Integer.TryParse(json.Substring(i + 1, 4), NumberStyles.HexNumber,
                                            CultureInfo.InvariantCulture, uni) Then
                            salida.Append(ChrW(uni))
                            i += 4
                        End If
                    ' Any other escaped character, such as a quote, a backslash or a slash, is
                    ' kept as the character itself.
                    Case Else
                        salida.Append(json(i))
                End Select
            ElseIf c = """"c Then
                Return salida.ToString
            Else
                salida.Append(c)
            End If
            i += 1
        End While
        Return salida.ToString
    End Function

End Module
