''' <summary>
''' One presenter of the solicitar-tramite answer (or, in a resend, the one of the DPR). The
''' Pendiente flags say which data the service still needs: name (and surnames for a person) and
''' e-mail.
''' </summary>
Friend Class ceDocIdentificacionPresentante
    Public Sub New()
    End Sub
    Public Property COD_ACCESONIF As String
    Public Property Nif As String
    Public Property NombreYApellidos As String
    ''' <summary>
    ''' "1" a person, "2" a company.
    ''' </summary>
    Public Property Tipo_Personalidad As String
    Public Property PendienteCompletarNombre As Boolean
    Public Property PendienteCompletarCorreoElectronico As Boolean
End Class
