Friend Class ceDocIdentificacionPresentante
    Public Sub New()
    End Sub
    Public Property COD_ACCESONIF As String
    Public Property Nif As String
    Public Property NombreYApellidos As String
    Public Property Tipo_Personalidad As String
    Public Property PendienteCompletarNombre As Boolean
    Public Property PendienteCompletarCorreoElectronico As Boolean
End Class
