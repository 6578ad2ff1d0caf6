''' <summary>
''' Datos del PC en el que se ejecuta el programa y de scrcpy.
''' </summary>
Friend Module DatosPc

    Public Function NombreWindows() As String
        Using clave = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            Dim compilacion As Integer
            ' A missing key or an unreadable value leaves compilacion at 0, which gives
            ' "Windows (0)".
            Integer.TryParse(Convert.ToString(clave?.GetValue("CurrentBuildNumber")), compilacion)

            ' Checks run from the highest build down. 22000 and above is Windows 11, 10240 and
            ' above is Windows 10, and only builds 7600 and 7601 are Windows 7, so build 19045
            ' gives "Windows 10 (19045)".
            Dim nombre = If(compilacion >= 22000, "Windows 11",
                       If(compilacion >= 10240, "Windows 10",
                          If(compilacion = 7600 OrElse compilacion = 7601, "Windows 7", "Windows")))

            Return nombre & " (" & compilacion & ")"
        End Using
    End Function

    ''' <summary>Pide la versión de scrcpy que hay en su carpeta.
    ''' Vacío si no se pudo leer.</summary>
    Public Function VersionScrcpy() As String
        Try
            ' scrcpy.exe is started from Ajustes.CarpetaScrcpy, hidden, with its standard
            ' output captured.
            Dim inicio As New ProcessStartInfo(IO.Path.Combine(Ajustes.CarpetaScrcpy, "scrcpy.exe"), "--version") With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True}

            Using proceso = Process.Start(inicio)
                ' Output is read to the end before the wait. The 10-second limit therefore
                ' only applies after the output has closed.
                Dim salida = proceso.StandardOutput.ReadToEnd
                proceso.WaitForExit(10000)

                ' Takes the run of digits and dots after "scrcpy " and a space. With no match,
                ' the empty group value is returned.
                Return Text.RegularExpressions.Regex.Match(salida, "scrcpy (\d[\d.]*)").Groups(1).Value
            End Using

        Catch ex As Exception
            ' A missing executable or any other failure is logged with its stack trace and
            ' gives an empty string.
            Registro.Escribir(ex.ToString)
            Return ""
        End Try
    End Function

End Module
