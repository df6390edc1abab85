Friend Class cConfiguracion
    Public Class cServicio
        Public Property UrlBase As String
        Public Property Encoding As String
        Public Property MiliSegundosTimeOutTotal As Integer
        Public Property MiliSegundosTimeOutMultipartTotal As Integer
        Public Property MiliSegundosTimeOutMultipart As Integer
        Public Property MiliSegundosTimeOutMultipartResponse As Integer
        Public Property BytesBufferEnvio As Integer
        Public Property UrlXmlReenvio As String
        Public Property UrlReportarErrores As String
        Public Property MegaBytesMaximosEnvio As Integer
    End Class
    Public Class cDesarrollo
        Public Property ForzarCodigoRegistro As String
        Public Property ForzarUrlBase As String
        Public Property ForzarLDAP_Host As String
        Public Property ForzarUrlXmlReenvio As String
        Public Property ForzarUrlReportarErrores As String
    End Class
    Public Class ceDocCabecera
        Public Property Tipo_Registro As String
    End Class
    Public ReadOnly Property Servicio As New cServicio
    Public ReadOnly Property Desarrollo As New cDesarrollo
    Public ReadOnly Property eDocCabecera As New ceDocCabecera
    Public Property EnDesarrollo As Boolean
    Public Property EnviarTramiteCancelable As Boolean
    Public Property SegundosTramiteCancelable As Integer
    Public Property RatioFicheosAeDoc As Double
    Public Property RatioeDocAZip As Double
    Public Function CargaConfiguracion(ByRef caderror As String) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
