Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports RalvaRia.Util

''' <summary>
''' The whole state of one filing: the input parameters, the validated eDoc, the tramite asked
''' from the service with its presenters, the chosen certificates, the output paths and the
''' response code and text that FirmaEnvio returns. MGeneral.Tramite holds the current one.
''' </summary>
Friend Class cTramite
    Public Enum eTipoEnvio
        Envio
        Reenvio
    End Enum

    ''' <summary>
    ''' The values given to FirmaEnvio, plus the folder of the output files.
    ''' </summary>
    Public Class cParametrosEntrada
        Public Property CodigoAplicacion As String
        Public Property VersionAplicacion As String
        Public Property TipoSolicitud As String
        Public Property PathFicheroeDoc As String
        Public Property DobleCertificado As Boolean
        Public Property PathFicheros As String
    End Class

    ''' <summary>
    ''' The values given to Reenvio: the access code and the presenter data confirmed in the first
    ''' send.
    ''' </summary>
    Public Class cParametrosReenvio
        Public Property CodAccesoNIF As String
        Public Property PresentanteNombreConfirmado As String
        Public Property PresentanteApellidosConfirmados As String
        Public Property PresentanteCorreoElectronicoConfirmado As String
    End Class

    ''' <summary>
    ''' Nombre is the certificate's simple name (its CN).
    ''' </summary>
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
    ''' <summary>
    ''' The certificate that signs the documents; the message certificate itself unless
    ''' DobleCertificado.
    ''' </summary>
    Public Property CertificadoFirmaDocumentos As New cCertificado
    ''' <summary>
    ''' Fecha and Hora of the time stamp token, joined by a space ("15/12/2026 17:01:02").
    ''' </summary>
    Public Property TimeStampFirmaMensaje As String
    Public Property strXmleDocRespuestaNE As String
    Public Property strXmlAcuseEntrada As String
    Public Property EnvioTramiteCompletado As Boolean
    Public Property EnvioReintentable As FirmaEnvio.eEnvioReintentable
    Public Property PresentanteNombreConfirmado As String
    Public Property PresentanteApellidosConfirmados As String
    Public Property PresentanteCorreoElectronicoConfirmado As String

    ''' <summary>
    ''' Sets the code and a description made of the code's text (with Parametro1 and Parametro2 in
    ''' its {0} and {1}, the megabytes of ErrorTamanioMaximoSuperado), followed by ": " and Texto
    ''' when Texto is not empty.
    ''' </summary>
    Public Sub AsignaRespuesta(ByVal Codigo As FirmaEnvio.eCodigoRespuesta, ByVal Texto As String, Optional ByVal Parametro1 As String = Nothing, Optional ByVal Parametro2 As String = Nothing)
        CodigoRespuesta = Codigo
        Dim descripcion As String = MGeneral.Idioma.MaestroObtenerDescripcion("CodigosRespuesta", CInt(Codigo).ToString)
        descripcion = descripcion.Replace("{0}", Parametro1).Replace("{1}", Parametro2)
        If Not Formato.ValorNulo(Texto) Then descripcion &= ": " & Texto
        DescripcionRespuesta = descripcion
    End Sub

    ''' <summary>
    ''' Output files beside the eDoc &lt;dir&gt;/&lt;base&gt;.xml: &lt;base&gt;_DPR.xml,
    ''' &lt;base&gt;_DPR.zip, &lt;base&gt;_NE.xml and &lt;base&gt;_AcuseEntrada.pdf.
    ''' PathFicheros becomes &lt;dir&gt;.
    ''' </summary>
    Public Function AsignaFicherosSalida(ByRef CadError As String) As Boolean
        Try
            CadError = String.Empty
            Dim carpeta As String = Path.GetDirectoryName(ParametrosEntrada.PathFicheroeDoc)
            Dim nombreBase As String = Path.GetFileNameWithoutExtension(ParametrosEntrada.PathFicheroeDoc)
            AsignaNombres(carpeta, nombreBase)
            PathFicheroZip = Path.Combine(carpeta, nombreBase & "_DPR.zip")
            Return True
        Catch ex As Exception
            CadError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As AsignaFicherosSalida, from a saved zip &lt;dir&gt;/&lt;name&gt;.zip: the base is the
    ''' name without a trailing "_DPR", and the zip keeps its own path.
    ''' </summary>
    Public Function AsignaFicherosSalidaReenvio(ByVal PathFicheroZip As String, ByRef CadError As String) As Boolean
        Try
            CadError = String.Empty
            Dim carpeta As String = Path.GetDirectoryName(PathFicheroZip)
            Dim nombreBase As String = Path.GetFileNameWithoutExtension(PathFicheroZip)
            If nombreBase.EndsWith("_DPR", StringComparison.OrdinalIgnoreCase) Then
                nombreBase = nombreBase.Substring(0, nombreBase.Length - 4)
            End If
            AsignaNombres(carpeta, nombreBase)
            Me.PathFicheroZip = PathFicheroZip
            Return True
        Catch ex As Exception
            CadError = ex.Message
            Return False
        End Try
    End Function

    Private Sub AsignaNombres(ByVal Carpeta As String, ByVal NombreBase As String)
        ParametrosEntrada.PathFicheros = Carpeta
        PathFicheroDPR = Path.Combine(Carpeta, NombreBase & "_DPR.xml")
        PathFicheroNE = Path.Combine(Carpeta, NombreBase & "_NE.xml")
        PathFicheroAcuseEntrada = Path.Combine(Carpeta, NombreBase & "_AcuseEntrada.pdf")
    End Sub

    ''' <summary>
    ''' Loads Id_Tramite and the presenters from the solicitar-tramite answer and selects the first
    ''' presenter. A missing Id_Tramite or a list without presenters fails with NoExisteElNodo and
    ''' leaves the tramite as it was.
    ''' </summary>
    Public Function CargareDocRespuestaSolicitud(ByVal StrXml As String, ByRef CadError As String) As Boolean
        Dim txml As New XmlTexto
        Dim cadena As String = StrXml
        Dim idTramite As String = String.Empty
        Dim cadenaLista As String = String.Empty
        Dim cadenaPresentante As String = String.Empty
        Dim lista As New List(Of ceDocIdentificacionPresentante)
        Try
            CadError = String.Empty
            If Not txml.LeeNodo(cadena, "Id_Tramite", idTramite) OrElse Formato.ValorNulo(idTramite) Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "Id_Tramite"))
            End If

            txml.LeeNodo(cadena, "Lista_Identificacion_Presentante", cadenaLista)
            ' Recorre los presentantes quitando cada uno de la cadena
            Do While txml.LeeNodo(cadenaLista, "Identificacion_Presentante", cadenaPresentante, True, "")
                Dim presentante As New ceDocIdentificacionPresentante
                presentante.COD_ACCESONIF = LeeValor(txml, cadenaPresentante, "COD_ACCESONIF")
                presentante.Nif = LeeValor(txml, cadenaPresentante, "Nif")
                presentante.NombreYApellidos = LeeValor(txml, cadenaPresentante, "NombreYApellidos")
                presentante.Tipo_Personalidad = LeeValor(txml, cadenaPresentante, "Tipo_Personalidad")
                presentante.PendienteCompletarNombre = LeeValor(txml, cadenaPresentante, "PendienteCompletarNombre").ToUpper = "S"
                presentante.PendienteCompletarCorreoElectronico = LeeValor(txml, cadenaPresentante, "PendienteCompletarCorreoElectronico").ToUpper = "S"
                lista.Add(presentante)
            Loop
            If lista.Count = 0 Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "Lista_Identificacion_Presentante/Identificacion_Presentante"))
            End If

            Id_Tramite = idTramite
            Lista_Identificacion_Presentante.Clear()
            Lista_Identificacion_Presentante.AddRange(lista)
            IndiceListaIdentificacion_Presentante_Seleccionado = 0
            Return True
        Catch ex As Exception
            CadError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads what a resend needs from the DPR without its documents: Id_Tramite, the registry
    ''' code (replaced by Desarrollo.ForzarCodigoRegistro when set), document number and date, the
    ''' message certificate, the time stamp and the presenter, whose access code and confirmed data
    ''' come from ParametrosReenvio. A missing node fails with NoExisteElNodo.
    ''' </summary>
    Public Function CargarDatosReenvioDelDPR(ByVal StrXml As String, ByRef CadError As String) As Boolean
        Dim txml As New XmlTexto
        Dim cadena As String = StrXml
        Dim datos As String = String.Empty
        Dim sello As String = String.Empty
        Dim fecha As String = String.Empty
        Dim hora As String = String.Empty
        Try
            CadError = String.Empty
            ' Los nodos propios del DPR van antes que Datos_PRIVADO, que repite algunos nombres
            datos = LeeObligatorio(txml, cadena, "Datos", "RENTERIX-DPR/Datos")

            Dim idTramite As String = LeeObligatorio(txml, datos, "Id_Tramite", "RENTERIX-DPR/Datos/Id_Tramite")
            Dim codigoRegistro As String = LeeObligatorio(txml, datos, "Codigo_Registro", "RENTERIX-DPR/Datos/Codigo_Registro")
            If Not Formato.ValorNulo(Configuracion.Desarrollo.ForzarCodigoRegistro) Then
                codigoRegistro = Configuracion.Desarrollo.ForzarCodigoRegistro
            End If

            Dim cadenaPresentante As String = LeeObligatorio(txml, datos, "Presentante", "RENTERIX-DPR/Datos/Presentante")
            Dim cadenaCertificado As String = LeeObligatorio(txml, datos, "Certificado_Mensaje", "RENTERIX-DPR/Datos/Certificado_Mensaje")
            Dim certificado As New X509Certificate2(Convert.FromBase64String(LeeObligatorio(txml, cadenaCertificado, "Certificado", "RENTERIX-DPR/Datos/Certificado_Mensaje/Certificado")))

            ' El contenido de Sello_Tiempo es el token SelloTiempo tal cual
            sello = LeeObligatorio(txml, cadena, "Sello_Tiempo", "RENTERIX-DPR/Sello_Tiempo")
            If Not txml.LeeAtributo(sello, "Fecha", fecha) OrElse Not txml.LeeAtributo(sello, "Hora", hora) Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElAtributo, "RENTERIX-DPR/Sello_Tiempo/SelloTiempo : Fecha, Hora"))
            End If

            Id_Tramite = idTramite
            eDocEntrada.Codigo_Registro = codigoRegistro
            eDocEntrada.Numero_Documento = LeeValor(txml, datos, "Numero_Documento")
            eDocEntrada.Fecha_Documento = LeeValor(txml, datos, "Fecha_Documento")
            CertificadoMensaje.Nombre = LeeValor(txml, cadenaCertificado, "Nombre")
            CertificadoMensaje.Certificate2 = certificado
            TimeStampFirmaMensaje = fecha & " " & hora

            Dim presentante As New ceDocIdentificacionPresentante
            presentante.COD_ACCESONIF = ParametrosReenvio.CodAccesoNIF
            presentante.Nif = LeeValor(txml, cadenaPresentante, "Nif")
            presentante.NombreYApellidos = LeeValor(txml, cadenaPresentante, "NombreYApellidos")
            presentante.Tipo_Personalidad = LeeValor(txml, cadenaPresentante, "Tipo_Personalidad")
            Lista_Identificacion_Presentante.Clear()
            Lista_Identificacion_Presentante.Add(presentante)
            IndiceListaIdentificacion_Presentante_Seleccionado = 0

            PresentanteNombreConfirmado = ParametrosReenvio.PresentanteNombreConfirmado
            PresentanteApellidosConfirmados = ParametrosReenvio.PresentanteApellidosConfirmados
            PresentanteCorreoElectronicoConfirmado = ParametrosReenvio.PresentanteCorreoElectronicoConfirmado
            Return True
        Catch ex As Exception
            CadError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inner text of the first element Nombre, or "" when there is none.
    ''' </summary>
    Private Function LeeValor(ByVal txml As XmlTexto, ByVal Cadena As String, ByVal Nombre As String) As String
        Dim valor As String = String.Empty
        txml.LeeNodo(Cadena, Nombre, valor)
        Return valor
    End Function

    ''' <summary>
    ''' As LeeValor, but a missing element throws NoExisteElNodo with Ruta.
    ''' </summary>
    Private Function LeeObligatorio(ByVal txml As XmlTexto, ByVal Cadena As String, ByVal Nombre As String, ByVal Ruta As String) As String
        Dim valor As String = String.Empty
        If Not txml.LeeNodo(Cadena, Nombre, valor) Then
            Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, Ruta))
        End If
        Return valor
    End Function

    ''' <summary>
    ''' A rough estimate of the wait for the service's answer, only for the log: the minimum at
    ''' 1 MB/s, the maximum at 64 KB/s, bounded by the multipart time-out when it is set.
    ''' </summary>
    Public Sub EstimarEsperaRespuesta(ByVal Bytes As Long, ByRef SegundosMinimo As Integer, ByRef SegundosMaximo As Long)
        SegundosMinimo = CInt(Math.Ceiling(Bytes / (1024.0 * 1024.0)))
        SegundosMaximo = CLng(Math.Ceiling(Bytes / (64.0 * 1024.0)))
        Dim segundosTimeOut As Long = Configuracion.Servicio.MiliSegundosTimeOutMultipartTotal \ 1000
        If segundosTimeOut > 0 AndAlso SegundosMaximo > segundosTimeOut Then SegundosMaximo = segundosTimeOut
        If SegundosMinimo > SegundosMaximo Then SegundosMinimo = CInt(SegundosMaximo)
        MGeneral.Log(cLog.enumNivelLog.Normal, String.Format("Estimación de espera para {0} bytes: {1} a {2} segundos", Bytes, SegundosMinimo, SegundosMaximo))
    End Sub
End Class
