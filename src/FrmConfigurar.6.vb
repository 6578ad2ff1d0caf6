Partial Public Class FrmConfigurar
    Inherits System.Windows.Forms.Form

End Class
