' Los archivos de un equipo por adb (ServicioArchivos, ServicioOperaciones, FrmArchivos) contra el
' adb de prueba: cada prueba arma su carpeta en el /sdcard de un equipo de muestra.
Public Class ArchivosTests

    Private ReadOnly _equipo As Equipo
    Private ReadOnly _sdcard As String

    ''' <summary>
    ''' Picks the first device folder in name order from the Banco copy that has
    ''' almacenamiento/sdcard. The serial is that folder's name, so the stub adb maps /sdcard paths
    ''' onto it. xUnit builds a new instance for each test.
    ''' </summary>
    Public Sub New()
        Dim carpeta = IO.Directory.GetDirectories(Banco.Equipos()).OrderBy(Function(d) d).
            First(Function(d) IO.Directory.Exists(IO.Path.Combine(d, "almacenamiento", "sdcard")))
        _sdcard = IO.Path.Combine(carpeta, "almacenamiento", "sdcard")
        _equipo = New Equipo With {.Serie = IO.Path.GetFileName(carpeta)}
    End Sub

    ' Crea en el /sdcard del equipo una carpeta con archivos (ruta relativa → contenido).
    Private Function Armar(carpeta As String, ParamArray archivos As String()) As String
        Dim raiz = IO.Path.Combine(_sdcard, carpeta)
        IO.Directory.CreateDirectory(raiz)
        For Each a In archivos
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(raiz, a)))
            ' Each file's content is its own relative path, so "Alfa uno.txt" holds 12 bytes, the
            ' size checked below.
            IO.File.WriteAllText(IO.Path.Combine(raiz, a), a)
        Next
        Return raiz
    End Function

    <Fact>
    Public Sub ListarLeeNombreTamanoYFecha()
        Dim raiz = Armar("Lista", "beta.txt", "Alfa uno.txt", "zeta/x.txt")
        IO.File.SetLastWriteTime(IO.Path.Combine(raiz, "Alfa uno.txt"), New Date(2024, 3, 5, 14, 7, 0))
        Dim lista = ServicioArchivos.Listar(_equipo, "/sdcard/Lista/")
        ' The folder created by "zeta/x.txt" comes first, then the files by name.
        Assert.Equal({"zeta", "Alfa uno.txt", "beta.txt"}, lista.Select(Function(a) a.Nombre))
        Assert.Equal({True, False, False}, lista.Select(Function(a) a.EsCarpeta))
        Assert.Equal(12L, lista(1).Bytes)
        ' Modificado is text in day/month/year hour:minute form, taken from the timestamp set
        ' above.
        Assert.Equal("05/03/2024 14:07", lista(1).Modificado)
        ' A missing folder gives Nothing, not an empty list.
        Assert.Null(ServicioArchivos.Listar(_equipo, "/sdcard/No existe/"))
    End Sub

    <Fact>
    Public Sub EnviarYTraerDevuelvenLosMismosBytes()
        Armar("Envio")
        ' The Guid keeps runs apart, and the space checks that the name survives the adb command
        ' line.
        Dim origen = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & " datos.bin")
        ' i*7 Mod 251 stays within 0..250, so CByte never overflows, and the pattern doesn't line
        ' up with 256-byte blocks. For example, i=36 gives 252 Mod 251 = 1.
        Dim datos = Enumerable.Range(0, 70000).Select(Function(i) CByte(i * 7 Mod 251)).ToArray()
        IO.File.WriteAllBytes(origen, datos)
        ServicioArchivos.Enviar(_equipo, origen, "/sdcard/Envio/", Nothing)
        Dim vuelta = origen & ".vuelta", vistos As New List(Of Long)
        ' The callback gets running byte counts, and the last one must be the full 70000.
        ServicioArchivos.Traer(_equipo, "/sdcard/Envio/" & IO.Path.GetFileName(origen), vuelta, AddressOf vistos.Add)
        Assert.Equal(datos, IO.File.ReadAllBytes(vuelta))
        Assert.Equal(70000L, vistos.Last())
        ' Lo que no se pudo traer no deja un archivo a medias.
        Assert.Throws(Of IO.IOException)(Sub() ServicioArchivos.Traer(_equipo, "/sdcard/Envio/no.bin", vuelta, Nothing))
        ' vuelta existed from the successful pull above, so a failed Traer also removes a file
        ' that was already there.
        Assert.False(IO.File.Exists(vuelta))
    End Sub

    <Fact>
    Public Sub RenombrarNoPisaOtroNombre()
        Dim raiz = Armar("Nombres", "a.txt", "b.txt")
        ' Renaming onto an existing name throws before anything is moved.
        Dim ex = Assert.Throws(Of IO.IOException)(Sub() FrmArchivos.Nombrar(_equipo, "/sdcard/Nombres/a.txt", "/sdcard/Nombres/b.txt", False))
        Assert.Equal("Ya hay un archivo o una carpeta con el nombre b.txt.", ex.Message)
        ' b.txt still holds its own name, so it was not overwritten.
        Assert.Equal("b.txt", IO.File.ReadAllText(IO.Path.Combine(raiz, "b.txt")))
        FrmArchivos.Nombrar(_equipo, "/sdcard/Nombres/a.txt", "/sdcard/Nombres/c d.txt", False)
        ' Sorting keeps the check independent of directory listing order. a.txt is gone, and the
        ' name with a space arrived intact.
        Assert.Equal({"b.txt", "c d.txt"}, IO.Directory.GetFiles(raiz).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub EliminarCarpetaConAlgoDentroSeNiega()
        Dim raiz = Armar("Borrar", "llena/x.txt")
        IO.Directory.CreateDirectory(IO.Path.Combine(raiz, "vacia"))
        ' The refusal message starts with the device path, and the file inside stays put.
        Dim ex = Assert.Throws(Of IO.IOException)(Sub() ServicioOperaciones.EliminarCarpetaVacia(_equipo, "/sdcard/Borrar/llena"))
        Assert.StartsWith("La carpeta no está vacía: /sdcard/Borrar/llena", ex.Message)
        Assert.True(IO.File.Exists(IO.Path.Combine(raiz, "llena", "x.txt")))
        ServicioOperaciones.EliminarCarpetaVacia(_equipo, "/sdcard/Borrar/vacia")
        Assert.False(IO.Directory.Exists(IO.Path.Combine(raiz, "vacia")))
    End Sub

End Class
