''' <summary>
''' Deja un equipo listo para el soporte remoto: revisa que tenga la app Soporte SDN y le da por
''' adb los permisos que sus funciones piden, así el equipo no los pide en pantalla.
''' </summary>
Friend Module ServicioPreparar

    ' Paquete de la app Soporte SDN, el agente del soporte remoto en el equipo.
    Private Const PaqueteAgente = "com.sistemasejemplo.soportesdn"

    ' Cada permiso con el nombre que ve el usuario y el comando que lo da. Antes de Android 11 no
    ' existe MANAGE_EXTERNAL_STORAGE: ahí los archivos se dan con el permiso de escribir.
    Private ReadOnly Permisos As String()() = {
        New String() {"leer el registro del equipo", "pm grant " & PaqueteAgente & " android.permission.READ_LOGS"},
        New String() {"la ubicación", "pm grant " & PaqueteAgente & " android.permission.ACCESS_FINE_LOCATION"},
        New String() {"los archivos", "appops set " & PaqueteAgente & " MANAGE_EXTERNAL_STORAGE allow 2>/dev/null || pm grant " &
                      PaqueteAgente & " android.permission.WRITE_EXTERNAL_STORAGE"},
        New String() {"mostrarse sobre otras apps", "appops set " & PaqueteAgente & " SYSTEM_ALERT_WINDOW allow"},
        New String() {"capturar la pantalla", "appops set " & PaqueteAgente & " PROJECT_MEDIA allow"},
        New String() {"quedar fuera del ahorro de batería", "dumpsys deviceidle whitelist +" & PaqueteAgente}}

    Public Sub Preparar(e As Equipo)
        If ServicioInstalacion.Instalada(e, PaqueteAgente) Is Nothing Then _
            Throw New InvalidOperationException("El equipo no tiene la app Soporte SDN. Instálela y vuelva a intentar.")
        For Each permiso In Permisos
            Dim salida = ServicioAdb.Ejecutar(ServicioEquipos.Shell(e, permiso(1)))
            ' pm, appops and dumpsys print an exception or an error line when the device refuses.
            If Text.RegularExpressions.Regex.IsMatch(salida, "Exception|Error|Unknown|not found|denied",
                                                     Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Registro.Escribir("Preparar " & e.Serie & ": " & salida.Trim())
                Throw New InvalidOperationException("El equipo no permitió " & permiso(0) & ".")
            End If
        Next
    End Sub

End Module
