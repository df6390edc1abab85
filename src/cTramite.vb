Imports System.Security.Cryptography.X509Certificates
Friend Class cTramite
    Public Enum eTipoEnvio
        Envio
        Reenvio
    End Enum
    Public Class cParametrosEntrada
        Public Property CodigoAplicacion As String
        Public Property VersionAplicacion As String
        Public Property TipoSolicitud As String
        Public Property PathFicheroeDoc As String
        Public Property DobleCertificado As Boolean
        Public Property PathFicheros As String
    End Class
    Public Class cParametrosReenvio
        Public Property CodAccesoNIF As String
        Public Property PresentanteNombreConfirmado As String
        Public Property PresentanteApellidosConfirmados As String
        Public Property PresentanteCorreoElectronicoConfirmado As String
    End Class
    Public Class cCertificado
        Public Property Nombre As String
        Public Property Certificate2 As X509Certificate2
    End Class
    Public ReadOnly Property eDocEntrada As New ceDocEntrada
    Public ReadOnly Property ParametrosEntrada As New cParametrosEntrada
    Public ReadOnly Property ParametrosReenvio As New cParametrosReenvio
    Public Property TipoEnvio As eTipoEnvio
    Public Property Id_Tramite As String
    Public Property CodigoRespuesta As FirmaEnvio.eCodigoRespuesta
    Public Property DescripcionRespuesta As String
    Public Property PathFicheroZip As String
    Public Property PathFicheroDPR As String
    Public Property PathFicheroNE As String
    Public Property PathFicheroAcuseEntrada As String
    Public ReadOnly Property Lista_Identificacion_Presentante As New List(Of ceDocIdentificacionPresentante)
    Public Property IndiceListaIdentificacion_Presentante_Seleccionado As Integer
    Public Property CertificadoMensaje As New cCertificado
    Public Property CertificadoFirmaDocumentos As New cCertificado
    Public Property TimeStampFirmaMensaje As String
    Public Property strXmleDocRespuestaNE As String
    Public Property strXmlAcuseEntrada As String
    Public Property EnvioTramiteCompletado As Boolean
    Public Property EnvioReintentable As FirmaEnvio.eEnvioReintentable
    Public Property PresentanteNombreConfirmado As String
    Public Property PresentanteApellidosConfirmados As String
    Public Property PresentanteCorreoElectronicoConfirmado As String
    Public Sub AsignaRespuesta(ByVal Codigo As FirmaEnvio.eCodigoRespuesta, ByVal Texto As String, Optional ByVal Parametro1 As String = Nothing, Optional ByVal Parametro2 As String = Nothing)
        Throw New NotImplementedException()
    End Sub
    Public Function AsignaFicherosSalida(ByRef CadError As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function AsignaFicherosSalidaReenvio(ByVal PathFicheroZip As String, ByRef CadError As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function CargareDocRespuestaSolicitud(ByVal StrXml As String, ByRef CadError As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Function CargarDatosReenvioDelDPR(ByVal StrXml As String, ByRef CadError As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub EstimarEsperaRespuesta(ByVal Bytes As Long, ByRef SegundosMinimo As Integer, ByRef SegundosMaximo As Long)
        Throw New NotImplementedException()
    End Sub
End Class
