' Stand-in del escritorio de Windows (Explorador, Bloc de notas, Administrador de dispositivos y
' el shell que abre carpetas y direcciones), para correr BriveRex en esta PC. El lanzador le pasa
' primero el nombre con que lo llamaron; anota ese nombre y lo que se le pidió abrir, con la hora,
' en ESCRITORIO_LOG o, si no, en escritorio.log junto al exe.
Friend Module Escritorio

    Sub Main(args As String())
        Dim registro As String = Environment.GetEnvironmentVariable("ESCRITORIO_LOG")
        If String.IsNullOrEmpty(registro) Then registro = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "escritorio.log")
        ' Windows da a explorer.exe la línea entera, así que una ruta con espacios sin comillas se vuelve a juntar.
        IO.File.AppendAllText(registro, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & args.FirstOrDefault() & "  " &
                              String.Join(" ", args.Skip(1)) & Environment.NewLine)
    End Sub

End Module
