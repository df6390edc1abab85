Imports System.Xml

''' <summary>
''' Settings of the service and of the filing, read from the Configuracion section of the
''' embedded resource (MGeneralRuta.RecursosApp). The Desarrollo overrides start empty and are set
''' by the …Desarrollo calls of FirmaEnvio.
''' </summary>
Friend Class cConfiguracion

    ''' <summary>
    ''' Each value is the trimmed text of Servicio/... in the resource. Numbers are parsed with
    ''' XmlConvert, which is culture-independent, so an integer such as "1.000" fails the load
    ''' instead of meaning a thousand.
    ''' </summary>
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

    ''' <summary>
    ''' CargaConfiguracion never writes these properties, so overrides set before or after a load
    ''' survive it.
    ''' </summary>
    Public Class cDesarrollo
        Public Property ForzarCodigoRegistro As String = String.Empty
        Public Property ForzarUrlBase As String = String.Empty
        Public Property ForzarLDAP_Host As String = String.Empty
        Public Property ForzarUrlXmlReenvio As String = String.Empty
        Public Property ForzarUrlReportarErrores As String = String.Empty
    End Class

    Public Class ceDocCabecera
        Public Property Tipo_Registro As String
    End Class

    ''' <summary>
    ''' These objects are created once with the instance and filled in place by CargaConfiguracion,
    ''' so a reference taken before loading sees the loaded values.
    ''' </summary>
    Public ReadOnly Property Servicio As New cServicio
    Public ReadOnly Property Desarrollo As New cDesarrollo
    Public ReadOnly Property eDocCabecera As New ceDocCabecera
    ''' <summary>
    ''' CargaConfiguracion leaves this flag as it is.
    ''' </summary>
    Public Property EnDesarrollo As Boolean = False
    Public Property EnviarTramiteCancelable As Boolean
    Public Property SegundosTramiteCancelable As Integer
    Public Property RatioFicheosAeDoc As Double
    Public Property RatioeDocAZip As Double

    ''' <summary>
    ''' False, with the reason in caderror, when the resource is missing or a value is missing or
    ''' not of its type.
    ''' </summary>
    Public Function CargaConfiguracion(ByRef caderror As String) As Boolean
        ' Values are assigned in order, so if one fails, the properties set before it keep their
        ' new values even though the result is False.
        Try
            ' The resource is read again on every call; nothing is shared with the document that a
            ' cIdioma instance keeps.
            Dim recursos As XmlDocument = cIdioma.CargarRecursosApp()
            If recursos Is Nothing Then Throw New Exception("No se puede leer el recurso " & MGeneralRuta.RecursosApp)
            ' Paths are relative to the Configuracion child of the resource's root element.
            Dim configuracion As XmlNode = recursos.DocumentElement.SelectSingleNode("Configuracion")
            If configuracion Is Nothing Then Throw New Exception("No existe el nodo Configuracion en " & MGeneralRuta.RecursosApp)

            Servicio.UrlBase = Valor(configuracion, "Servicio/UrlBase")
            Servicio.Encoding = Valor(configuracion, "Servicio/Encoding")
            ' XmlConvert.ToInt32 rejects empty or non-numeric text, and its exception message
            ' becomes caderror.
            Servicio.MiliSegundosTimeOutTotal = XmlConvert.ToInt32(Valor(configuracion, "Servicio/MiliSegundosTimeOutTotal"))
            Servicio.MiliSegundosTimeOutMultipartTotal = XmlConvert.ToInt32(Valor(configuracion, "Servicio/MiliSegundosTimeOutMultipartTotal"))
            Servicio.MiliSegundosTimeOutMultipart = XmlConvert.ToInt32(Valor(configuracion, "Servicio/MiliSegundosTimeOutMultipart"))
            Servicio.MiliSegundosTimeOutMultipartResponse = XmlConvert.ToInt32(Valor(configuracion, "Servicio/MiliSegundosTimeOutMultipartResponse"))
            Servicio.BytesBufferEnvio = XmlConvert.ToInt32(Valor(configuracion, "Servicio/BytesBufferEnvio"))
            Servicio.UrlXmlReenvio = Valor(configuracion, "Servicio/UrlXmlReenvio")
            Servicio.UrlReportarErrores = Valor(configuracion, "Servicio/UrlReportarErrores")
            Servicio.MegaBytesMaximosEnvio = XmlConvert.ToInt32(Valor(configuracion, "Servicio/MegaBytesMaximosEnvio"))
            ' XmlConvert.ToBoolean accepts only "true", "false", "1" or "0", so a value like
            ' "True" fails the load.
            EnviarTramiteCancelable = XmlConvert.ToBoolean(Valor(configuracion, "EnviarTramiteCancelable"))
            SegundosTramiteCancelable = XmlConvert.ToInt32(Valor(configuracion, "SegundosTramiteCancelable"))
            RatioFicheosAeDoc = XmlConvert.ToDouble(Valor(configuracion, "RatioFicheosAeDoc"))
            RatioeDocAZip = XmlConvert.ToDouble(Valor(configuracion, "RatioeDocAZip"))
            eDocCabecera.Tipo_Registro = Valor(configuracion, "eDocCabecera/Tipo_Registro")
            Return True
        Catch ex As Exception
            ' Only the message is kept, and caderror is left untouched when the load succeeds.
            caderror = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing path throws with its full name, for example "No existe el nodo
    ''' Configuracion/Servicio/UrlBase en ...". CargaConfiguracion catches it and turns it into
    ''' caderror. A whitespace-only value comes back as an empty string.
    ''' </summary>
    Private Function Valor(ByVal Configuracion As XmlNode, ByVal Ruta As String) As String
        Dim nodo As XmlNode = Configuracion.SelectSingleNode(Ruta)
        If nodo Is Nothing Then Throw New Exception("No existe el nodo Configuracion/" & Ruta & " en " & MGeneralRuta.RecursosApp)
        Return nodo.InnerText.Trim()
    End Function

End Class
