Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Friend Module ServicioLimpieza

    ' Sólo los archivos propios (capturas, videos, reportes y registros), con fecha
    ' en el nombre. Los demás quedan donde están.
    Private Const Propios = "^(Captura|Video|Registro|Reporte)_.+_\d{8}_\d{6}\.(png|mp4|mkv|txt|zip)$"

    ' Los archivos propios con más días de antigüedad que los configurados van a la papelera.
    Public Sub Limpiar()
        Dim dias = Preferencias.Actual.DiasConservar
        ' Zero or negative days turn cleaning off.
        If dias <= 0 Then Exit Sub

        Try
            ' Age is judged by last write time, not by the digits in the name.
            Dim limite = DateTime.Now.AddDays(-dias)
            Dim raiz = Ajustes.CarpetaArchivos

            ' Raíz y subcarpetas de un nivel.
            For Each carpeta In {raiz}.Concat(IO.Directory.GetDirectories(raiz))
                For Each archivo In IO.Directory.GetFiles(carpeta)
                    If Regex.IsMatch(IO.Path.GetFileName(archivo), Propios) AndAlso
                       IO.File.GetLastWriteTime(archivo) < limite Then
                        ' Files go to the recycle bin, and only error dialogs are shown.
                        FileIO.FileSystem.DeleteFile(archivo, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin)
                        Registro.Escribir("A la papelera por antigüedad: " & archivo)
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any exception ends the pass and is only logged, so Limpiar never throws.
            Registro.Escribir(ex.ToString())
        End Try
    End Sub

End Module
