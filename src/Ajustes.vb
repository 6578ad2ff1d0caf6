Module Ajustes

    Public Const Titulo As String = "Soporte Móvil Sistemas Ejemplo"
    Public Const SitioWeb As String = "https://sistemas-ejemplo.example"
    Public Const Telefono As String = "5555-0100"
    Public Const Correo As String = "informatica@sistemas-ejemplo.example"

    ''' <summary>
    ''' 60000 milliseconds, that is, one minute.
    ''' </summary>
    Public Const MilisegundosAdb As Integer = 60000

    ''' <summary>
    ''' Carpeta a la que van los archivos guardados desde la app cuando las preferencias no
    ''' indican una: el Escritorio, en "Soporte Sistemas Ejemplo".
    ''' </summary>
    Public ReadOnly Property CarpetaPredeterminada As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "Soporte Sistemas Ejemplo")
        End Get
    End Property

    ''' <summary>
    ''' Carpeta donde se guardan los archivos que produce la app. La decide el usuario en las
    ''' preferencias; si está vacía se usa la carpeta predeterminada en el Escritorio
    ''' (<see cref="CarpetaPredeterminada"/>). Se crea si no existe.
    ''' </summary>
    Public ReadOnly Property CarpetaArchivos As String
        Get
            ' An empty CarpetaDestino, which is its default in Preferencias, falls back to the
            ' desktop folder; reading Preferencias.Actual here may load the preferences file on
            ' first use.
            Dim carpeta = Preferencias.Actual.CarpetaDestino
            If carpeta = "" Then carpeta = CarpetaPredeterminada
            ' CreateDirectory does nothing when the folder already exists, so every read of this
            ' property makes sure the folder is there before a file is written into it.
            IO.Directory.CreateDirectory(carpeta)
            Return carpeta
        End Get
    End Property

    ''' <summary>
    ''' Carpeta de destino para los archivos de <paramref name="e"/>: la carpeta de archivos
    ''' (<see cref="CarpetaArchivos"/>) o, si las preferencias piden una carpeta por equipo,
    ''' una subcarpeta con el modelo y el número de serie. La carpeta se crea si no existe.
    ''' </summary>
    Public Function CarpetaDe(e As Equipo) As String
        ' With per-device folders turned off, every device shares the same folder.
        If Not Preferencias.Actual.CarpetaPorEquipo Then Return CarpetaArchivos
        ' Windows no admite ":", "/", "?", comillas… en los nombres
        Dim ruta = String.Join("-", (e.Modelo & " - " & e.NumeroSerie).Split(IO.Path.GetInvalidFileNameChars())).TrimEnd("."c, " "c)
        ' Example: model "SM A5" with serial "R58:12/3" gives "SM A5 - R58-12-3"; each invalid
        ' character becomes a split point rejoined with a dash, and trailing dots or spaces are
        ' trimmed because Windows drops them from folder names.
        Dim carpeta = IO.Path.Combine(CarpetaArchivos, ruta)
        IO.Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' Per-user data folder under local application data, holding preferencias.txt and cliente.txt;
    ''' it is created on every read.
    ''' </summary>
    Public ReadOnly Property CarpetaDatos As String
        Get
            Dim carpeta = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                          "Sistemas Ejemplo", "BriveRex")
            IO.Directory.CreateDirectory(carpeta)
            Return carpeta
        End Get
    End Property

    ''' <summary>
    ''' Carpeta de scrcpy: al lado del programa.
    ''' </summary>
    Public ReadOnly Property CarpetaScrcpy As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scrcpy")
        End Get
    End Property

    ''' <summary>
    ''' Lives under common application data, so the marker is shared by every user of the machine,
    ''' unlike the per-user data folder.
    ''' </summary>
    Private ReadOnly Property ArchivoAutorizacion As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                   "Sistemas Ejemplo", "BriveRex", "autorizacion.txt")
        End Get
    End Property

    Public ReadOnly Property Autorizado As Boolean
        Get
            ' Only the file's existence counts; its text is never read back.
            Return IO.File.Exists(ArchivoAutorizacion)
        End Get
    End Property

    Public Sub Autorizar()
        ' The folder is created first because WriteAllText throws when the directory is missing;
        ' an existing marker is overwritten.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ArchivoAutorizacion))
        IO.File.WriteAllText(ArchivoAutorizacion,
                             "Autorizado el " & DateTime.Now.ToString("dd/MM/yyyy HH:mm") &
                             " por el usuario " & Environment.UserName & " en " & Environment.MachineName &
                             ". Cliente: " & Cliente)
    End Sub

    ''' <summary>
    ''' Código del cliente, guardado en "cliente.txt" dentro de la carpeta de datos.
    ''' </summary>
    Public Property Cliente As String
        Get
            Dim archivo = IO.Path.Combine(CarpetaDatos, "cliente.txt")
            ' A missing file reads as an empty code; whitespace and line breaks left by hand edits
            ' are trimmed.
            Return If(IO.File.Exists(archivo), IO.File.ReadAllText(archivo).Trim(), "")
        End Get
        Set(value As String)
            ' Nothing is stored as an empty file, and the value is trimmed, so the getter returns
            ' the same trimmed text.
            IO.File.WriteAllText(IO.Path.Combine(CarpetaDatos, "cliente.txt"), If(value, "").Trim())
        End Set
    End Property

End Module
