Friend Class frmConfirmarEnvio
    Inherits System.Windows.Forms.Form
End Class
