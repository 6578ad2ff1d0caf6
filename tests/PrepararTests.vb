' «Preparar para soporte remoto» contra los equipos de muestra del adb de prueba.
Public Class PrepararTests

    <Fact>
    Public Sub ConElAgenteQuedanLosPermisos()
        Dim paquetes = IO.Path.Combine(Banco.Equipos(), "ORB5NOVA7788", "paquetes.txt")
        ServicioPreparar.Preparar(New Equipo With {.Serie = "ORB5NOVA7788"})
        Dim agente = IO.File.ReadAllLines(paquetes).First(Function(l) l.StartsWith("com.sistemasejemplo.soportesdn|"))
        For Each permiso In {"android.permission.READ_LOGS", "android.permission.ACCESS_FINE_LOCATION",
                             "appop:MANAGE_EXTERNAL_STORAGE=allow", "appop:SYSTEM_ALERT_WINDOW=allow", "appop:PROJECT_MEDIA=allow", "deviceidle"}
            Assert.Contains(permiso, agente.Split("|"c)(6).Split(","c))
        Next
    End Sub

    <Fact>
    Public Sub EnAndroid9SinAgenteOSinPermiso()
        Dim eq As New Equipo With {.Serie = "ACX200A1B2C3"}
        Dim paquetes = IO.Path.Combine(Banco.Equipos(), eq.Serie, "paquetes.txt")
        Dim falla = Function() Assert.Throws(Of InvalidOperationException)(Sub() ServicioPreparar.Preparar(eq)).Message
        Assert.Equal("El equipo no tiene la app Soporte SDN. Instálela y vuelva a intentar.", falla())
        ' El agente, con lo que pide en el de Android 13, pero sin pedir leer el registro.
        Dim agente = String.Join("|", IO.File.ReadAllLines(IO.Path.Combine(Banco.Equipos(), "ORB5NOVA7788", "paquetes.txt")).
            First(Function(l) l.StartsWith("com.sistemasejemplo.soportesdn|")).Split("|"c).Take(6)) & "|"
        Dim original = IO.File.ReadAllText(paquetes)
        IO.File.WriteAllText(paquetes, original & agente.Replace("android.permission.READ_LOGS,", "") & vbLf)
        Assert.Equal("El equipo no permitió leer el registro del equipo.", falla())
        ' Con todo lo que pide: los archivos, con el permiso de escribir (sin MANAGE_EXTERNAL_STORAGE).
        IO.File.WriteAllText(paquetes, original & agente & vbLf)
        ServicioPreparar.Preparar(eq)
        Assert.Contains("android.permission.WRITE_EXTERNAL_STORAGE", IO.File.ReadAllLines(paquetes).Last().Split("|"c)(6).Split(","c))
    End Sub

End Class
