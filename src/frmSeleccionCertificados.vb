Friend Class frmSeleccionCertificados
    Inherits System.Windows.Forms.Form
End Class
