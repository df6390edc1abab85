Friend Class cIdioma
    Public Enum enumMensajes
        CargandoDatos
        DeseaReintentarElEnvio
        DocumentoFicheroFicheroNoExiste
        DocumentoFicheroNoExisteNodoONoTieneValor
        DocumentoNoExisteNodo
        ErrorAlCrearFichero
        ErrorEnvioNoReintentable
        ErrorFormatoFicheroEntrada
        FicheroNoExiste
        FirmaYEnvio
        NoExisteElAtributo
        NoExisteElNodo
        NoHayAccesoDeLecturaAlFichero
        NodoDocumentosSinNingunDocumento
        NodoFicherosSinNingunFichero
        ObteniendoRespuestaTramite
        ParametroVacio
        RespuestaDelServicioSinContenido
        SociedadCIF
        SociedadDenominacionSocial
        SociedadHoja
        SociedadHojaBis
        SociedadIUS
        SociedadSeccion
        DebeSeleccionarCertificado
        DebeSeleccionarCertificadoDocumentos
        CampoObligatorio
        FirmandoDocumentos
        SolicitandoSelloTiempo
        GenerandoZip
        DescomprimiendoZip
    End Enum
    Public Sub New(ByVal CodigoIdioma As String)
    End Sub
    Public Function ObtenerMensaje(ByVal Mensaje As enumMensajes, Optional ByVal Parametro1 As String = Nothing, Optional ByVal Parametro2 As String = Nothing, Optional ByVal Parametro3 As String = Nothing) As String
        Throw New NotImplementedException()
    End Function
    Public Function ObtenerValor(ByVal Seccion As String, ByVal Elemento As String, ByVal Subseccion As String, ByVal Clave As String, ByVal PorDefecto As String) As String
        Throw New NotImplementedException()
    End Function
    Public Function MaestroObtenerDescripcion(ByVal Maestro As String, ByVal Codigo As String) As String
        Throw New NotImplementedException()
    End Function
    Public Function MostrarMensaje(ByVal Mensaje As enumMensajes, ByVal Icono As MessageBoxIcon, ByVal Botones As MessageBoxButtons, Optional ByVal Parametro1 As String = Nothing) As MsgBoxResult
        Throw New NotImplementedException()
    End Function
    Public Function MostrarMensajeCadena(ByVal Texto As String, ByVal Icono As MessageBoxIcon, ByVal Botones As MessageBoxButtons) As MsgBoxResult
        Throw New NotImplementedException()
    End Function
End Class
