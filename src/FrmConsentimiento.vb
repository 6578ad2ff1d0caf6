Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Shows a borderless consent dialog that lists what may be done on connected devices, and enables
''' Continuar only while the checkbox is ticked. Distribuir measures the buttons and computes
''' vertical offsets into fields that Ubicar and Pintar then read, so those two are only correct
''' after Distribuir has run. Adding an entry to Permisos changes both the drawn rows and the
''' computed offsets. Continuar closes with OK; Cancelar, Escape and the close button all close with
''' Cancel.
''' </summary>
Public Class FrmConsentimiento
    Inherits DialogoClaro

#Region "Diseño"

    Private Const Subtitulo As String = "Se pide una sola vez por computadora."

    Private Const Frase As String = "Nexora Labs podrá, en los equipos conectados:"

    Private Const Nota As String = "Nada se envía solo. Los archivos quedan en esta " &
                                   "computadora y usted decide si los comparte."

    ''' <summary>
    ''' AltoPermiso is one row's height and PasoPermiso the distance between row tops; the 3-unit
    ''' difference holds the divider line drawn just below each row.
    ''' </summary>
    Private Const AltoPermiso As Single = 48.0F
    Private Const PasoPermiso As Single = 51.0F

    ' Lo que el programador va a poder hacer (ícono y texto). Si se agrega un
    ' permiso nuevo, se suma acá y encaja solo.
    Private Shared ReadOnly Permisos() As Tuple(Of Simbolo, String) = {
        Tuple.Create(Simbolo.Telefono, "Ver y manejar la pantalla, capturar y grabar"),
        Tuple.Create(Simbolo.CarpetaRedonda, "Ver, copiar, cambiar y eliminar archivos"),
        Tuple.Create(Simbolo.Paquete, "Instalar, actualizar y desinstalar aplicaciones"),
        Tuple.Create(Simbolo.Wifi, "Conectarse a los equipos por Wi-Fi"),
        Tuple.Create(Simbolo.Hoja, "Obtener registros, versiones y datos del equipo")}

    ' Lo ya acomodado de los dos botones del pie.
    Private _anchoCancelar As Single

    Private _anchoContinuar As Single

    ''' <summary>
    ''' Top of the first permission row; Pintar adds i * PasoPermiso to place each later row.
    ''' </summary>
    Private _yPermisos As Single

    Private _yAviso As Single

    Private _yCasilla As Single

#End Region

    Public Sub New()
        InitializeComponent()

        Icon = Recursos.Icono()

        ' Replaces the footer color set by the designer, so both buttons blend with the FondoPie
        ' band.
        btnCancelar.Fondo = FondoPie
        btnContinuar.Fondo = FondoPie
    End Sub

#Region "Layout"

    Protected Overrides Function Distribuir() As Single
        _anchoCancelar = AnchoDe(btnCancelar)
        _anchoContinuar = AnchoDe(btnContinuar)

        Dim y As Single = 126.35F
        _yPermisos = y

        ' With 5 permissions this adds 5 * 51 - 3 + 14 = 266, so the note starts at 126.35 + 266 =
        ' 392.35.
        y += Permisos.Length * PasoPermiso - 3 + 14
        _yAviso = y

        ' The note's height comes from AltoAviso wrapping Nota at width 400, so longer text pushes
        ' the checkbox down.
        y += AltoAviso(Nota, 400) + 14
        _yCasilla = y

        y += 35.575F
        ' Returns the total content height, footer included.
        Return y + AltoPie
    End Function

    Protected Overrides Sub Ubicar()
        Colocar(chkAutorizo, 20, _yCasilla + 9.7875F - 11, chkAutorizo.AnchoIdeal() / Escala, 22)

        ' Buttons sit 13 units below the top of the footer band, measured from the current height
        ' rather than a fixed value.
        Dim yBotones As Single = AltoActual - AltoPie + 13
        Colocar(btnContinuar, 420 - _anchoContinuar, yBotones, _anchoContinuar, 38)
        ' Cancelar is placed to the left of the right-aligned Continuar with a 10-unit gap, using
        ' the widths measured in Distribuir.
        Colocar(btnCancelar, 420 - _anchoContinuar - 10 - _anchoCancelar, yBotones, _anchoCancelar, 38)

        Colocar(btnX, AnchoDialogo - 44, 10, 30, 30)
    End Sub

    Protected Overrides Sub Pintar(ByVal g As Graphics)
        PintarCabeza(g, Simbolo.Escudo, Dibujo.VerdeFondo, Dibujo.VerdeTinta, Text, Subtitulo)

        Dibujo.Poner(g, Frase, Dibujo.Fuente(14, 600), Dibujo.TintaFuerte, 20, 102.2F, 400, StringAlignment.Near)

        For i As Integer = 0 To Permisos.Length - 1
            Dim y As Single = _yPermisos + i * PasoPermiso

            Dibujo.Caja(g, New RectangleF(24, y + 8, 32, 32), Dibujo.AzulClaro,
                                Dibujo.AzulClaro, 8)
            PintarIcono(g, Permisos(i).Item1, 31, y + 15, 18, Dibujo.Azul)
            Dibujo.Poner(g, Permisos(i).Item2, Dibujo.Fuente(13.5F), Dibujo.TintaFuerte, 68,
                              y + 24, 348, StringAlignment.Near)

            ' Dividers go only between rows, never after the last one.
            If i < Permisos.Length - 1 Then
                Using pen As New Pen(Dibujo.LineaDato)
                    g.DrawLine(pen, 20, y + AltoPermiso + 0.5F, 420, y + AltoPermiso + 0.5F)
                End Using
            End If
        Next

        PintarAviso(g, TipoAviso.Verde, 20, _yAviso, 400, Nota, Simbolo.Correcto)
    End Sub

#End Region

    Private Sub chkAutorizo_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles chkAutorizo.CheckedChanged

        ' This is the only place Continuar is enabled; the designer starts it disabled.
        btnContinuar.Enabled = chkAutorizo.Checked
    End Sub

    Private Sub FrmConsentimiento_Shown(ByVal sender As Object, ByVal e As EventArgs) _
        Handles Me.Shown

        chkAutorizo.Focus()
    End Sub

    Private Sub btnX_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnX.Click
        DialogResult = DialogResult.Cancel
    End Sub
End Class
