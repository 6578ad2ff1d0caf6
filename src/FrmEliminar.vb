Option Strict On

''' <summary>
''' Confirmation dialog shown before deleting from a device, stating there is no recycle bin. The
''' caller reads DialogResult and GuardarCopia after ShowDialog returns. Enter and Escape both map
''' to Cancelar, so only a click on Eliminar returns OK.
''' </summary>
Public Class FrmEliminar
    ' Modal que pide confirmación antes de borrar archivos o desinstalar apps.
    ' "Se eliminará de <equipo>. No hay papelera." + lista de elementos + check
    ' "Guardar antes una copia en mi PC" + botones Cancelar/Eliminar.

    ''' <summary>
    ''' Crea el modal de borrado.
    ''' </summary>
    ''' <param name="equipo">Nombre del equipo donde se borrará (Nokia, Auna…).</param>
    ''' <param name="nombres">Líneas con qué se borrará (ej: "3 archivos", "com.ejemplo.app").</param>
    Public Sub New(ByVal equipo As String, ByVal nombres As IEnumerable(Of String))
        InitializeComponent()
        Me.Icon = Recursos.Icono()
        lblMensaje.Text = "Se eliminará de " & equipo & ". No hay papelera."
        ' AddRange takes an Object array, hence the cast; an empty sequence leaves the list empty.
        lstArchivos.Items.AddRange(nombres.Cast(Of Object)().ToArray())
    End Sub

    ''' <summary>
    ''' Indica si el usuario marcó la casilla de copia previa.
    ''' </summary>
    Public ReadOnly Property GuardarCopia() As Boolean
        Get
            Return chkCopia.Checked
        End Get
    End Property
End Class
