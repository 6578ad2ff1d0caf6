' Las llamadas a Windows que bajo Mono lanzan: el trabajo sigue sin ellas.
Public Class EscritorioTests

    <Fact>
    Public Sub UnaSesionSinObjetoDeTrabajoArrancaYSeCierra()
        Dim sesion As New SesionPantalla(New ProcessStartInfo("mono", "--version") With {.UseShellExecute = False})
        Dim cierre = sesion.Terminar(5000)
        Assert.True(cierre.Wait(10000))
        Assert.Equal(TaskStatus.RanToCompletion, cierre.Status)
    End Sub

    <Fact>
    Public Sub SinDwmElMenuSeRedondeaConRegion()
        ' En el hilo de ventanas de las pruebas: Mono no atiende bien controles de dos hilos.
        HiloVentana.Ventana.Invoke(Sub()
                                       Using menu As New ContextMenuStrip() With {.Size = New Size(200, 100)}
                                           MenuClaro.Redondear(menu)
                                           Assert.NotNull(menu.Region)
                                       End Using
                                   End Sub)
    End Sub

End Class
