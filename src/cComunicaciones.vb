' Talks to a remote processing service over HTTPS, presenting a client certificate on every
' request. It has three operations: request a procedure and get an XML document back, obtain a
' timestamp token for a hash, and upload a zip file with form fields as a streamed multipart POST.
' Each public operation resets the stored outcome, picks the base URL (a development override wins
' when it is set), builds a list of ClasParametro pairs and calls one of two private senders. The
' Boolean return value and the CodigoRespuesta and DescripcionError properties report the result,
' so read them before the next call overwrites them. When the upload's response fails, retry rules
' are loaded from an XML configuration and the error is classified as retryable or not.
Imports System
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates

Imports CORPMEeFirma

Imports RalvaRia.Util

''' <summary>
''' Keeps the outcome of the last operation in instance fields. Two operations running at the same
''' time on one instance would overwrite each other's result.
''' </summary>
Friend Class cComunicaciones
    Implements IDisposable

    'Provisionales  
    Private Const SOLICITUD_TRAMITE As String = "/solicitar-tramite"
    ''' <summary>
    ''' Each path is appended directly to the base URL, so the base URL must not end with a slash or
    ''' the request path gets a double slash.
    ''' </summary>
    Private Const SELLO_TIEMPO As String = "/sello-tiempo"
    Private Const ENVIAR_TRAMITE As String = "/enviar-tramite"

    ''' <summary>
    ''' Form field names sent by SolicitarTramite, in this order.
    ''' </summary>
    Private Const kSolTra_codigoAplicacion As String = "codigoAplicacion"
    Private Const kSolTra_versionAplicacion As String = "versionAplicacion"
    Private Const kSolTra_tipoSolicitud As String = "tipoSolicitud"

    ''' <summary>
    ''' Form field names for the upload. The first five are always sent; the document and presenter
    ''' fields are only sent when they have a value.
    ''' </summary>
    Private Const kEnvTra_idTramite As String = "idTramite"
    Private Const kEnvTra_codAccesoNif As String = "codAccesoNif"
    Private Const kEnvTra_tipoRegistro As String = "tipoRegistro"
    Private Const kEnvTra_codigoRegistro As String = "codigoRegistro"
    Private Const kEnvTra_ip As String = "ip"
    Private Const kEnvTra_numEntrada As String = "numEntrada"
    Private Const kEnvTra_numeroDocumento As String = "numeroDocumento"
    Private Const kEnvTra_fechaDocumento As String = "fechaDocumento"
    Private Const kEnvTra_nombrePresentante As String = "nombrePresentante"
    Private Const kEnvTra_apellidosPresentante As String = "apellidosPresentante"
    Private Const kEnvTra_emailPresentante As String = "emailPresentante"

    ''' <summary>
    ''' kSelTie_idTramite has the same text as kEnvTra_idTramite. SelladoDeTiempo uses the latter,
    ''' so the field sent is the same.
    ''' </summary>
    Private Const kSelTie_idTramite As String = "idTramite"
    Private Const kSelTie_hash As String = "hash"
    Private Const kSelTie_algoritmo As String = "algoritmo"

    ''' <summary>
    ''' Compared for exact equality with the body of an error response after an upload. A match
    ''' turns that failure into Correcto, because the server is reporting that the submission
    ''' already exists.
    ''' </summary>
    Private Const kRespuestaCuandoElEnvioConstaComoCorrecto As String = "El envío que está intentando realizar ya se llevó a cabo con éxito"

    ''' <summary>
    ''' Outcome of the last operation. Correcto (0) is also the default of a new instance, before
    ''' any call.
    ''' </summary>
    Public Enum eCodigoRespuesta
        Correcto = 0
        EnvioCancelado = 1
        ExcepcionHttp = 2
        ExcepcionWeb = 3
        ExcepcionOtra = 4
    End Enum

    ''' <summary>
    ''' Set by EnviarTramite. It selects the /Configuracion/&lt;code&gt; node in the retry
    ''' configuration and is written into error report names and contents.
    ''' </summary>
    Private _codigoaplicacion As String = ""

    'Guarda los datos de errores reintentables
    Private _idtramite As String = ""
    ''' <summary>
    ''' Outcome code and raw error text. Every public operation clears them first, and the senders
    ''' and error handlers fill them in.
    ''' </summary>
    Private _CodError As eCodigoRespuesta
    Private _DesError As String
    ''' <summary>
    ''' Attached as the client certificate to every request. The constructor does not check it.
    ''' </summary>
    Private _certificate2 As X509Certificate2
    ''' <summary>
    ''' Gates ReportarExcepcion. It is reset to False at the start of every configuration load.
    ''' </summary>
    Private _reportarerrores As Boolean = False
    ''' <summary>
    ''' True only when the configuration's ReenvioActivo node is true. While it is False,
    ''' _envioreintentable stays NoActivo except where it is set explicitly.
    ''' </summary>
    Private _envioreintentableactivo As Boolean = False
    ''' <summary>
    ''' Retry verdict for the last upload. EnviarTramite copies it to its ByRef argument whether the
    ''' upload succeeded or not.
    ''' </summary>
    Private _envioreintentable As FirmaEnvio.eEnvioReintentable = FirmaEnvio.eEnvioReintentable.NoActivo
    ''' <summary>
    ''' Retryable HTTP status codes and retryable server error codes. They are Nothing until the
    ''' first configuration load and are rebuilt on each load, so codes never pile up across calls.
    ''' </summary>
    Private _listaerroreshttpreintentables As List(Of Integer) = Nothing
    Private _listaerroresedocreintentables As List(Of Integer) = Nothing

    ''' <summary>
    ''' Name/value pair for one form field. The value can be changed, and ConcatenaParametros
    ''' overwrites it with its URL-encoded form.
    ''' </summary>
    Private Class ClasParametro
        Public Sub New(nombre As String, valor As String)
            _nombreParametro = nombre
            _valorParametro = valor
        End Sub
        Private _nombreParametro As String
        Public Property NombreParametro() As String
            Get
                Return _nombreParametro
            End Get
            Set(ByVal value As String)
                _nombreParametro = value
            End Set
        End Property
        Private _valorParametro As String
        Public Property ValorParametro() As String
            Get
                Return _valorParametro
            End Get
            Set(ByVal value As String)
                _valorParametro = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Stores the certificate used for client authentication on every later request.
    ''' </summary>
    Public Sub New(Certificate2 As X509Certificate2)
        _certificate2 = Certificate2
    End Sub

    ''' <summary>
    ''' Code of the last operation's outcome. Check it after a call returns False.
    ''' </summary>
    Public ReadOnly Property CodigoRespuesta() As eCodigoRespuesta
        Get
            Return _CodError
        End Get
    End Property

    ''' <summary>
    ''' Returns the error text with control characters removed and XML markup characters escaped.
    ''' _DesError itself stays raw for logs and reports.
    ''' </summary>
    Public ReadOnly Property DescripcionError() As String
        Get
            Return EscaparCaracteres(_DesError)
        End Get
    End Property

    ''' <summary>
    ''' Standard dispose pattern. Dispose(True) runs the cleanup, and the disposed flag makes
    ''' repeated calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposed As Boolean = False

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Cerrar aquí los recursos gestionados.
            End If

            ' Cerrar aquí los recursos no gestionados.
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' Posts the application code, version and request type as a URL-encoded form. Returns True and
    ''' puts the response body in XMLeDoc when the call succeeds. On failure XMLeDoc is left exactly
    ''' as the caller passed it.
    ''' </summary>
    Public Function SolicitarTramite(CodigoAplicacion As String, VersionAplicacion As String, TipoSolicitud As String, ByRef XMLeDoc As String) As Boolean

        Dim Answer As String
        Dim ParametrosDeComunicacion As List(Of ClasParametro)

        ' The outcome must be reset before the call, because LlamadaServidor only writes _CodError
        ' when something fails.
        _CodError = eCodigoRespuesta.Correcto
        _DesError = String.Empty


        ParametrosDeComunicacion = New List(Of ClasParametro)


        'Provisionales
        Dim urlBase As String

        urlBase = MGeneral.Configuracion.Servicio.UrlBase
        ' A non-null development override replaces the configured base URL. SelladoDeTiempo and
        ' EnviarTramite use the same rule.
        If Not Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlBase) Then
            urlBase = MGeneral.Configuracion.Desarrollo.ForzarUrlBase
        End If

        ParametrosDeComunicacion.Add(New ClasParametro(kSolTra_codigoAplicacion, CodigoAplicacion))
        ParametrosDeComunicacion.Add(New ClasParametro(kSolTra_versionAplicacion, VersionAplicacion))
        ParametrosDeComunicacion.Add(New ClasParametro(kSolTra_tipoSolicitud, TipoSolicitud))

        ' The returned body is used only if _CodError is still Correcto. On failure
        ' LlamadaServidor returns an empty string.
        Answer = LlamadaServidor(urlBase & SOLICITUD_TRAMITE, ParametrosDeComunicacion)

        If _CodError <> eCodigoRespuesta.Correcto Then
            SolicitarTramite = False
        Else
            XMLeDoc = Answer
            SolicitarTramite = True
        End If

    End Function


    ''' <summary>
    ''' Sends the procedure id, the hash and the name of its algorithm, and returns the server's
    ''' body as the timestamp token. Unlike SolicitarTramite, TimeStampToken is always overwritten,
    ''' and it becomes an empty string on failure.
    ''' </summary>
    Public Function SelladoDeTiempo(Id_Tramite As String, Hash As String, Algoritmo As String, ByRef TimeStampToken As String) As Boolean

        Dim ParametrosDeComunicacion As List(Of ClasParametro)
        Dim UrlBase As String

        _CodError = eCodigoRespuesta.Correcto
        _DesError = String.Empty

        UrlBase = MGeneral.Configuracion.Servicio.UrlBase

        If Not Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlBase) Then
            UrlBase = MGeneral.Configuracion.Desarrollo.ForzarUrlBase
        End If

        ParametrosDeComunicacion = New List(Of ClasParametro)

        ' The procedure id goes out under the same field name used for the upload.
        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_idTramite, Id_Tramite))
        ParametrosDeComunicacion.Add(New ClasParametro(kSelTie_hash, Hash))
        ParametrosDeComunicacion.Add(New ClasParametro(kSelTie_algoritmo, Algoritmo))

        TimeStampToken = LlamadaServidor(UrlBase & SELLO_TIEMPO, ParametrosDeComunicacion)

        If _CodError <> eCodigoRespuesta.Correcto Then
            SelladoDeTiempo = False
        Else
            SelladoDeTiempo = True
        End If

    End Function

    ''' <summary>
    ''' Uploads the zip at RutaZip with the procedure fields, reporting progress through vProgreso
    ''' when it is not Nothing. Returns True with the server's XML in XMLeDocNE.
    ''' SeHaCompletadoEnvioTramite tells whether every byte was written, even if the response then
    ''' failed, and EnvioReintentable carries the retry verdict.
    ''' </summary>
    Public Function EnviarTramite(CodigoAplicacion As String, Id_Tramite As String, CodAccesoNif As String, TipoRegistro As String, CodgoRegistro As String, RutaZip As String,
                                  NumeroDocumento As String, FechaDocumento As String, NombreConfirmado As String, ApellidosConfirmados As String, CorreoElectronicoConfirmado As String,
                                  ByRef vProgreso As cProgreso, ByRef XMLeDocNE As String, ByRef SeHaCompletadoEnvioTramite As Boolean, ByRef EnvioReintentable As FirmaEnvio.eEnvioReintentable) As Boolean

        Dim Answer As String
        Dim UrlBase As String
        Dim ParametrosDeComunicacion As List(Of ClasParametro)

        _CodError = eCodigoRespuesta.Correcto
        _DesError = String.Empty
        ' All ByRef outputs are reset first, so a caller never sees values left over from an
        ' earlier call.
        XMLeDocNE = String.Empty
        SeHaCompletadoEnvioTramite = False
        ' Stored for CargarConfiguracionErrores and ReportarExcepcion, which run later inside
        ' LlamadaServidorMultiPart.
        _codigoaplicacion = CodigoAplicacion
        _idtramite = Id_Tramite
        EnvioReintentable = FirmaEnvio.eEnvioReintentable.NoActivo
        _envioreintentable = FirmaEnvio.eEnvioReintentable.NoActivo

        UrlBase = MGeneral.Configuracion.Servicio.UrlBase

        If Not Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlBase) Then
            UrlBase = MGeneral.Configuracion.Desarrollo.ForzarUrlBase
        End If

        ParametrosDeComunicacion = New List(Of ClasParametro)

        ' Takes the first IPv4 address of this machine's host entry. If the name resolves to no
        ' IPv4 address, FirstOrDefault returns Nothing and ToString throws before any request is
        ' made.
        Dim LocalIP As String = System.Net.Dns.GetHostEntry(My.Computer.Name).AddressList.
            FirstOrDefault(Function(i) i.AddressFamily = Sockets.AddressFamily.InterNetwork).
            ToString()

        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_idTramite, Id_Tramite))
        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_codAccesoNif, CodAccesoNif))
        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_tipoRegistro, TipoRegistro))
        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_codigoRegistro, CodgoRegistro))
        ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_ip, LocalIP))

        ' In Visual Basic, Nothing compares equal to String.Empty, so optional fields that are
        ' empty or Nothing are both left out of the request.
        If NumeroDocumento <> String.Empty Then ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_numeroDocumento, NumeroDocumento))
        If FechaDocumento <> String.Empty Then ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_fechaDocumento, FechaDocumento))

        If NombreConfirmado <> String.Empty Then ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_nombrePresentante, NombreConfirmado))
        If ApellidosConfirmados <> String.Empty Then ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_apellidosPresentante, ApellidosConfirmados))
        If CorreoElectronicoConfirmado <> String.Empty Then ParametrosDeComunicacion.Add(New ClasParametro(kEnvTra_emailPresentante, CorreoElectronicoConfirmado))


        ' SeHaCompletadoEnvioTramite is passed through and set by the sender, which flips it to
        ' True as soon as the body has been written completely.
        Answer = LlamadaServidorMultiPart(UrlBase & ENVIAR_TRAMITE, ParametrosDeComunicacion, RutaZip, vProgreso, SeHaCompletadoEnvioTramite)

        ' Copied before the success check so the caller gets the verdict on failures too.
        EnvioReintentable = _envioreintentable

        If _CodError <> eCodigoRespuesta.Correcto Then
            EnviarTramite = False
            Exit Function
        Else
            ' When the server's "already sent" reply turned the error into Correcto, Answer is an
            ' empty string. In that case the method returns True with an empty XMLeDocNE.
            XMLeDocNE = Answer
            EnviarTramite = True
        End If
        'En caso de que el envío no pudiera terminar por programa(cancel,ip incorrecta,etc.) se consumirá el trámite, pero no se guarda el idtramite; en caso de un envío incorrecto (cert caducado, error sistema..)
        'se be quemar y grabar (quemando idtrámite...), o sea, un nuevo trámite.

    End Function

    Public Function ConsultarTramiteNOEXISTE(CodigoAplicacion As String, VersionAplicacion As String, TipoSolicitud As String, IdTramite As String,
                                       ByRef XMLeDocNE As String) As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Sends the parameters as an application/x-www-form-urlencoded POST using the configured
    ''' character encoding and returns the response body. On any failure it returns an empty string
    ''' and records the cause in _CodError and _DesError instead of throwing.
    ''' </summary>
    Private Function LlamadaServidor(url As String, listaParametros As List(Of ClasParametro)) As String

        Dim requestToServer As HttpWebRequest = Nothing
        Dim dataStream As Stream = Nothing
        Dim webResponse As WebResponse = Nothing
        Dim responseFromServer As String = String.Empty

        Try
            ' Logged before ConcatenaParametros runs, so the log shows the values as they were
            ' before URL encoding.
            MGeneral.Log(cLog.enumNivelLog.Normal, "url: " & url & ", " & ListaParametrosACadena(listaParametros))

            ' An unknown encoding name throws here, and the final catch-all handler turns that
            ' into ExcepcionOtra.
            Dim codificacion As Encoding = System.Text.Encoding.GetEncoding(MGeneral.Configuracion.Servicio.Encoding)
            ' This call rewrites each ValorParametro in the list with its URL-encoded value.
            Dim cadenaParametros As String = ConcatenaParametros(listaParametros)
            Dim data As Byte() = codificacion.GetBytes(cadenaParametros)

            requestToServer = DirectCast(WebRequest.Create(url), HttpWebRequest)

            ' Presents the certificate for TLS client authentication.
            requestToServer.ClientCertificates.Add(_certificate2)

            requestToServer.KeepAlive = True
            requestToServer.Method = "POST"
            ' Custom headers are cleared before the length and content type are set, so those two
            ' values are kept.
            requestToServer.Headers.Clear()
            ' The configured total timeout covers getting the request stream and waiting for the
            ' response.
            requestToServer.Timeout = MGeneral.Configuracion.Servicio.MiliSegundosTimeOutTotal
            requestToServer.ContentLength = data.Length
            requestToServer.ContentType = "application/x-www-form-urlencoded"
            ' This callback is set on ServicePointManager, so it is process-wide and applies to
            ' every request in the process, not only this one.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            requestToServer.GetRequestStream().Write(data, 0, data.Length)
            requestToServer.GetRequestStream().Close()

            Try
                ' The response is read inside its own Try. Its handlers set the same codes as the
                ' outer ones and stop before the body is returned.
                webResponse = requestToServer.GetResponse()
                Using responseStream As Stream = webResponse.GetResponseStream()
                    Using reader As StreamReader = New StreamReader(responseStream)
                        responseFromServer = reader.ReadToEnd()
                    End Using
                End Using
                ' A successful response with an empty body is still treated as an error, with a
                ' localized message.
                If Formato.ValorNulo(responseFromServer) Then
                    _CodError = eCodigoRespuesta.ExcepcionOtra
                    _DesError = MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.RespuestaDelServicioSinContenido, Nothing, Nothing, Nothing)
                    LlamadaServidor = String.Empty
                    Exit Function
                End If
            Catch excepcionHttp As Web.HttpException
                _CodError = eCodigoRespuesta.ExcepcionHttp
                _DesError = excepcionHttp.Message
                LlamadaServidor = String.Empty
                Exit Function
            Catch expcionWeb As WebException
                ' Reads the server's error body, if there is one, into _DesError.
                GestionarErrorWebException(expcionWeb)
                LlamadaServidor = String.Empty
                Exit Function
            End Try

            LlamadaServidor = responseFromServer

        Catch httpExcepcion As Web.HttpException
            _CodError = eCodigoRespuesta.ExcepcionHttp
            _DesError = httpExcepcion.Message
            LlamadaServidor = String.Empty
        Catch webExcepcion As WebException
            GestionarErrorWebException(webExcepcion)
            LlamadaServidor = String.Empty
        Catch exOtra As Exception
            _CodError = eCodigoRespuesta.ExcepcionOtra
            _DesError = exOtra.Message
            LlamadaServidor = String.Empty
        Finally
            ' Cleanup errors are swallowed, so they never replace the outcome already recorded.
            Try
                If Not requestToServer Is Nothing Then
                    requestToServer.Abort()
                    requestToServer = Nothing
                End If

                If Not dataStream Is Nothing Then
                    dataStream.Close()
                    dataStream.Dispose()
                    dataStream = Nothing
                End If
                If Not webResponse Is Nothing Then
                    webResponse.Close()
                    webResponse.Dispose()
                    webResponse = Nothing
                End If
            Catch exOtra As Exception

            End Try
        End Try
    End Function


    ''' <summary>
    ''' Streams a multipart/form-data POST: one part per parameter, then the zip file part, then the
    ''' closing boundary. First it adds up the exact byte count of everything it will write, because
    ''' ContentLength must be known before the stream opens. Any change to what is written must be
    ''' matched in the counting section, or the byte count will not match and the request fails.
    ''' </summary>
    Private Function LlamadaServidorMultiPart(url As String, listaParametros As List(Of ClasParametro), pathficherozip As String,
                                              ByRef vProgreso As cProgreso, ByRef SeHaCompletadoEnvioTramite As Boolean) As String

        Dim requestToServer As HttpWebRequest = Nothing
        Dim dataStream As Stream = Nothing
        Dim webResponse As WebResponse = Nothing
        Dim responseFromServer As String = String.Empty


        Try
            MGeneral.Log(cLog.enumNivelLog.Normal, "url: " & url & ", pathficherozip: " & pathficherozip & ", " & ListaParametrosACadena(listaParametros))

            ' Stays False until the closing boundary has been written and the stream closed.
            SeHaCompletadoEnvioTramite = False
            Dim FicheroZip As New System.IO.FileInfo(pathficherozip)
            ' A missing file throws here, and the outer handler turns that into ExcepcionOtra.
            Dim lengthFichero As Long = FicheroZip.Length

            If Not vProgreso Is Nothing Then
                ' The progress maximum is an Integer. A zip of 2^31 bytes or more makes CInt throw
                ' OverflowException, which is reported as ExcepcionOtra.
                vProgreso.IniciarProcesoConValorMaximo(CInt(lengthFichero), MGeneral.Configuracion.EnviarTramiteCancelable, MGeneral.Configuracion.SegundosTramiteCancelable)
                vProgreso.ActualizarProgresoGeneral("3/3")
            End If

            ' newLine is Environment.NewLine, while some separators use vbCrLf. The counting pass
            ' and the writing pass use the same strings, so the totals still match.
            Dim newLine As String = System.Environment.NewLine

            Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(MGeneral.Configuracion.Servicio.Encoding)

            ' The boundary is 27 dashes followed by the current tick count in lowercase hex. For
            ' example, if Ticks were 255, the boundary would be the dashes followed by "ff".
            Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")

            ' Each part starts with two dashes, the boundary and CRLF. The same byte array is used
            ' for counting and for writing.
            Dim boundaryBytesNormal As Byte() = enc.GetBytes("--" & boundary & vbCrLf)

            requestToServer = DirectCast(WebRequest.Create(url), HttpWebRequest)

            requestToServer.ClientCertificates.Add(_certificate2)

            ' Unlike LlamadaServidor, this request does not keep the connection open for reuse.
            requestToServer.KeepAlive = False
            requestToServer.Method = "POST"
            requestToServer.Headers.Clear()
            requestToServer.ContentType = "multipart/form-data; boundary=" & boundary

            ' Timeout limits the wait for the request stream and the response. ReadWriteTimeout
            ' limits each single read or write on the streams during the upload.
            requestToServer.Timeout = MGeneral.Configuracion.Servicio.MiliSegundosTimeOutMultipartTotal
            requestToServer.ReadWriteTimeout = MGeneral.Configuracion.Servicio.MiliSegundosTimeOutMultipart

            ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

            '_________________________________________________________________________  
            'Total de bytes a enviar  
            Dim TotalBytesAEnviar As Long = 0

            ' One text part: its header, a blank line, the value, then CRLF. For a field named
            ' idTramite with value T1, the part is the header line, an empty line, T1 and CRLF.
            Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""" & newLine & newLine & "{1}" & vbCrLf   'CRLF
            Dim bytesparametros As Byte()
            ' Counting pass. Each parameter adds one boundary line plus its formatted part. With
            ' the five fields EnviarTramite always sends, the boundary is counted five times here
            ' and once more below.
            For Each parametro As ClasParametro In listaParametros
                TotalBytesAEnviar += boundaryBytesNormal.Length

                Dim formItem As String = String.Format(formDataTemplate, parametro.NombreParametro, parametro.ValorParametro)
                bytesparametros = enc.GetBytes(formItem)
                TotalBytesAEnviar += bytesparametros.Length

            Next


            ' The extra boundary line that opens the file part.
            TotalBytesAEnviar += boundaryBytesNormal.Length

            'Formato del fichero  
            Dim fileHeaderTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & newLine & "Content-Type: {2}" & newLine & newLine

            ' The server receives the file under the form field "zip" with the zip MIME type,
            ' named after the file's own name.
            Dim fileKey As String = "zip"
            Dim mime As String = "application/zip"
            Dim fileHeader As String = String.Format(fileHeaderTemplate, fileKey, Path.GetFileName(pathficherozip), mime)
            Dim headerFicheroZipBytes As Byte() = enc.GetBytes(fileHeader)

            TotalBytesAEnviar += headerFicheroZipBytes.Length
            ' Uses the length measured earlier. If the file changes size before it is read, the
            ' bytes written will not match ContentLength.
            TotalBytesAEnviar += lengthFichero


            ' The leading newline ends the file data, and the trailing two dashes mark the end of
            ' the multipart body.
            Dim footerBytesFin2 As Byte() = enc.GetBytes(newLine & "--" & boundary & "--")
            TotalBytesAEnviar += footerBytesFin2.Length

            '_________________________________________________________________________  

            requestToServer.ContentLength = TotalBytesAEnviar

            ' Kept in a variable so the Finally block can close it on every path.
            dataStream = requestToServer.GetRequestStream()

            ' Writing pass. It must produce exactly the bytes counted above, in the same order.
            For Each parametro As ClasParametro In listaParametros
                dataStream.Write(boundaryBytesNormal, 0, boundaryBytesNormal.Length)
                Dim formItem As String = String.Format(formDataTemplate, parametro.NombreParametro, parametro.ValorParametro)
                bytesparametros = enc.GetBytes(formItem)
                dataStream.Write(bytesparametros, 0, bytesparametros.Length)

            Next

            dataStream.Write(boundaryBytesNormal, 0, boundaryBytesNormal.Length)


            'Parte fichero zip
            dataStream.Write(headerFicheroZipBytes, 0, headerFicheroZipBytes.Length)
            'Envío fichero zip
            Dim buffer(MGeneral.Configuracion.Servicio.BytesBufferEnvio - 1) As Byte
            Dim readBytes As Integer = 0

            Using FicheroZipStream As New FileStream(pathficherozip, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Do
                    ' Progress is updated before the end-of-file check, so the final zero-byte
                    ' read also gives the user a chance to cancel.
                    readBytes = FicheroZipStream.Read(buffer, 0, buffer.Length)
                    If Not vProgreso Is Nothing Then
                        ' A False from ActualizarProgreso means the user cancelled. The method
                        ' leaves with EnvioCancelado and an empty _DesError, the Using closes the
                        ' file, and Finally aborts the request, so SeHaCompletadoEnvioTramite
                        ' stays False.
                        If vProgreso.ActualizarProgreso("Enviando", readBytes) = False Then
                            _CodError = eCodigoRespuesta.EnvioCancelado
                            LlamadaServidorMultiPart = String.Empty
                            Exit Function
                        End If
                    End If

                    If readBytes = 0 Then Exit Do

                    dataStream.Write(buffer, 0, readBytes)

                Loop
                FicheroZipStream.Close()
            End Using


            dataStream.Write(footerBytesFin2, 0, footerBytesFin2.Length)

            ' Closing the request stream ends the body. Only after this is the upload considered
            ' complete.
            dataStream.Close()

            MGeneral.Log(cLog.enumNivelLog.Normal, "Completado envío")
            If Not vProgreso Is Nothing Then
                vProgreso.FinalizarProceso()
            End If
            ' Set before the response is awaited. Any later failure still tells the caller that
            ' the server received the whole upload.
            SeHaCompletadoEnvioTramite = True

            If Not vProgreso Is Nothing Then
                ' Switches the progress display to indeterminate mode while waiting for the
                ' server's reply.
                vProgreso.IniciarProcesoSinValorMaximo(False, 0)
                vProgreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ObteniendoRespuestaTramite, Nothing, Nothing, Nothing), 1)
                vProgreso.ActualizarProgresoGeneral("")
            End If

            Try
                ' The wait for the reply gets its own timeout, separate from the upload's total
                ' timeout.
                requestToServer.Timeout = MGeneral.Configuracion.Servicio.MiliSegundosTimeOutMultipartResponse
                webResponse = requestToServer.GetResponse()
                requestToServer.Timeout = MGeneral.Configuracion.Servicio.MiliSegundosTimeOutMultipartResponse * 2

                Using dataStream2 As Stream = webResponse.GetResponseStream()
                    Using reader As StreamReader = New StreamReader(dataStream2)
                        responseFromServer = reader.ReadToEnd()
                        MGeneral.Log(cLog.enumNivelLog.Normal, "responseFromServer: " & responseFromServer)
                    End Using
                End Using
            Catch expcionWeb As WebException
                MGeneral.Log(cLog.enumNivelLog.Excepcion, "WebException en respuesta: " & expcionWeb.Message)
                MGeneral.LogExcepcion(expcionWeb)
                'Se quita la excepción pero hay que tratarlo como error de datos
                CargarConfiguracionErrores()
                GestionarErrorWebExceptionConReintentable(expcionWeb)
                LlamadaServidorMultiPart = String.Empty
                Exit Function
            Catch ex As Exception
                CargarConfiguracionErrores()
                ReportarExcepcion(ex, ex.Message, "-1", "", "")
                If _envioreintentableactivo Then
                    _envioreintentable = FirmaEnvio.eEnvioReintentable.Reintentable
                End If
                _CodError = eCodigoRespuesta.ExcepcionOtra
                _DesError = ex.Message
                LlamadaServidorMultiPart = String.Empty
                Exit Function

            End Try

            LlamadaServidorMultiPart = responseFromServer

        Catch expcionWeb As WebException
            MGeneral.Log(cLog.enumNivelLog.Excepcion, "WebException en envío: " & expcionWeb.Message)
            MGeneral.LogExcepcion(expcionWeb)
            GestionarErrorWebException(expcionWeb)
            LlamadaServidorMultiPart = String.Empty

        Catch exOtra As Exception
            MGeneral.Log(cLog.enumNivelLog.Excepcion, "Exception en envío: " & exOtra.Message)
            MGeneral.LogExcepcion(exOtra)
            _CodError = eCodigoRespuesta.ExcepcionOtra
            _DesError = exOtra.Message
            LlamadaServidorMultiPart = String.Empty
        Finally
            ' Runs on every path, including cancellation, so the progress display is always closed
            ' and the request released. Cleanup errors are ignored.
            Try
                If Not vProgreso Is Nothing Then
                    vProgreso.FinalizarProceso()
                End If
                If Not requestToServer Is Nothing Then
                    requestToServer.Abort()
                    requestToServer = Nothing
                End If

                If Not dataStream Is Nothing Then
                    dataStream.Close()
                    dataStream.Dispose()
                    dataStream = Nothing
                End If
                If Not webResponse Is Nothing Then
                    webResponse.Close()
                    webResponse.Dispose()
                    webResponse = Nothing
                End If
            Catch exOtra As Exception

            End Try
        End Try
    End Function


    ''' <summary>
    ''' Builds the log text as "name: value" pairs joined by ", ". For example, fields a=1 and b=2
    ''' give "a: 1, b: 2".
    ''' </summary>
    Private Function ListaParametrosACadena(listaParametros As List(Of ClasParametro)) As String
        Dim CadenaParametros As String = ""
        For Each parametro As ClasParametro In listaParametros
            If CadenaParametros <> "" Then CadenaParametros &= ", "
            CadenaParametros &= parametro.NombreParametro & ": " & parametro.ValorParametro

        Next
        Return CadenaParametros
    End Function


    ''' <summary>
    ''' Accepts the server certificate only when the standard checks found no policy errors.
    ''' </summary>
    Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Records ExcepcionWeb with "Status: message". If the exception carries a response with a
    ''' non-empty body, the text is replaced by "status code-description: body". Its own errors are
    ''' swallowed, so the code already set is kept.
    ''' </summary>
    Private Sub GestionarErrorWebException(eb As WebException)
        Try
            _CodError = eCodigoRespuesta.ExcepcionWeb
            _DesError = eb.Status.ToString() & ": " &
                eb.Message
            'Si se ha solicitado el trámite al servidor gestor y falla el enviar-trámite: preguntar si consume el trámite.......
            MGeneral.Log(cLog.enumNivelLog.ErrorControlado, "_DesError: " & _DesError)
            Dim Response As WebResponse = eb.Response

            If Not Response Is Nothing Then

                ' The request is HTTP(S), so the response attached to the exception is read as
                ' HttpWebResponse to get its status and charset.
                Dim MyHttpWebResponse As HttpWebResponse = DirectCast(Response, HttpWebResponse)

                Dim reader As StreamReader
                ' Decodes the body with the charset the server declared. If none is declared, the
                ' reader detects the encoding from a byte order mark.
                If Not Formato.ValorNulo(MyHttpWebResponse.CharacterSet) Then
                    reader = New StreamReader(MyHttpWebResponse.GetResponseStream(), Encoding.GetEncoding(MyHttpWebResponse.CharacterSet))
                Else
                    reader = New StreamReader(MyHttpWebResponse.GetResponseStream(), True)
                End If

                Using reader
                    Dim responseString As String = reader.ReadToEnd()
                    If Not Formato.ValorNulo(responseString) Then
                        _DesError = MyHttpWebResponse.StatusCode & "-" & MyHttpWebResponse.StatusDescription & ": " & responseString
                    End If
                    reader.Close()
                End Using

                Response.Close()
                Response.Dispose()

            End If
            MGeneral.Log(cLog.enumNivelLog.ErrorControlado, "_DesError: " & _DesError)
        Catch exOtra As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Classifies a failed upload reply. With no response at all (for example a timeout or a
    ''' refused connection), it is retryable when retries are enabled. A body equal to the "already
    ''' sent" text becomes Correcto. Otherwise a numeric server code before the first colon is
    ''' checked against the server-code list; if there is none, the HTTP status is checked against
    ''' the HTTP list.
    ''' </summary>
    Private Sub GestionarErrorWebExceptionConReintentable(eb As WebException)
        Try
            Dim Response As WebResponse
            Dim responseString As String


            'Parte reintentable/NO reintentable
            Dim StatusErrorServer As Integer = -1
            Dim StatusWebRequest As Integer = -1


            ' Starts from NoActivo. An empty body, or a status not found in the HTTP list, leaves
            ' it that way.
            _envioreintentable = FirmaEnvio.eEnvioReintentable.NoActivo

            _CodError = eCodigoRespuesta.ExcepcionWeb
            _DesError = "Web " & eb.Status & "-" & eb.Status.ToString() & ": " &
                eb.Message
            'Si se ha solicitado el trámite al servidor gestor y falla el enviar-trámite: preguntar si consume el trámite.......
            MGeneral.Log(cLog.enumNivelLog.ErrorControlado, "_DesError: " & _DesError)
            Response = eb.Response

            If Not Response Is Nothing Then

                Dim MyHttpWebResponse As HttpWebResponse = DirectCast(Response, HttpWebResponse)

                Dim readerControlado As StreamReader
                If Not Formato.ValorNulo(MyHttpWebResponse.CharacterSet) Then
                    readerControlado = New StreamReader(Response.GetResponseStream(), Encoding.GetEncoding(MyHttpWebResponse.CharacterSet))
                Else
                    readerControlado = New StreamReader(Response.GetResponseStream(), True)
                End If

                ' The HTTP status is kept as a number for the description and for the error
                ' report.
                StatusWebRequest = MyHttpWebResponse.StatusCode

                Using readerControlado
                    responseString = readerControlado.ReadToEnd()
                    If Not Formato.ValorNulo(responseString) Then

                        If responseString = kRespuestaCuandoElEnvioConstaComoCorrecto Then

                            ' _DesError keeps the web message, but the Correcto code means no
                            ' error report is sent and EnviarTramite returns True.
                            _CodError = eCodigoRespuesta.Correcto

                        Else

                            _DesError &= " Http " & Convert.ToString(StatusWebRequest) & "-" & MyHttpWebResponse.StatusDescription & ": " & responseString
                            ' Worked example: the body "1234: text" gives a colon at index 4, the
                            ' prefix "1234" is numeric, and 1234 is looked up among the server
                            ' codes. A body starting with ":" gives index 0 and no code, so the
                            ' HTTP status is checked instead.
                            Dim positionFinCodigoError As Integer = responseString.IndexOf(":")
                            If positionFinCodigoError > 0 Then
                                Dim TextoHastaCodigoError As String = responseString.Substring(0, positionFinCodigoError)
                                If IsNumeric(TextoHastaCodigoError) Then
                                    StatusErrorServer = Convert.ToInt32(TextoHastaCodigoError)
                                End If
                            End If

                            If _envioreintentableactivo Then
                                ' A recognised server code decides either way, Reintentable or
                                ' NoReintentable. The HTTP status fallback can only mark
                                ' Reintentable; otherwise NoActivo stays.
                                If StatusErrorServer <> -1 Then
                                    If EsErroreDocReintentable(StatusErrorServer) Then
                                        _envioreintentable = FirmaEnvio.eEnvioReintentable.Reintentable
                                    Else
                                        _envioreintentable = FirmaEnvio.eEnvioReintentable.NoReintentable
                                    End If
                                Else
                                    If EsErrorHttpReintentable(MyHttpWebResponse.StatusCode) Then
                                        _envioreintentable = FirmaEnvio.eEnvioReintentable.Reintentable
                                    End If
                                End If
                            End If

                        End If

                    Else

                        _DesError &= " Http " & Convert.ToString(StatusWebRequest) & "-" & MyHttpWebResponse.StatusDescription

                    End If

                    readerControlado.Close()

                End Using


                Response.Close()
                Response.Dispose()


            Else
                If _envioreintentableactivo Then
                    _envioreintentable = FirmaEnvio.eEnvioReintentable.Reintentable
                End If
            End If
            MGeneral.Log(cLog.enumNivelLog.ErrorControlado, "_DesError: " & _DesError)

            ' Reports only errors that are still errors, so the "already sent" case is skipped.
            If _CodError = eCodigoRespuesta.ExcepcionWeb Then
                ReportarExcepcion(eb, _DesError, Convert.ToString(CInt(eb.Status)), Convert.ToString(StatusWebRequest), Convert.ToString(StatusErrorServer))
            End If


        Catch exOtra As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Joins name=value pairs with "&amp;". Each value is URL-encoded in the configured encoding
    ''' and written back into the parameter; names are not encoded. For example, the value "a
    ''' b&amp;c" becomes "a+b%26c". An empty or Nothing list gives an empty string.
    ''' </summary>
    Private Function ConcatenaParametros(listaParamtros As List(Of ClasParametro)) As String
        Dim isFirst As Boolean = True
        Dim cadenaretorno As String = String.Empty
        If Not listaParamtros Is Nothing AndAlso listaParamtros.Count > 0 Then

            For Each parametro As ClasParametro In listaParamtros
                parametro.ValorParametro = Web.HttpUtility.UrlEncode(parametro.ValorParametro, System.Text.Encoding.GetEncoding(MGeneral.Configuracion.Servicio.Encoding))
                If isFirst Then
                    cadenaretorno = parametro.NombreParametro & "=" & parametro.ValorParametro
                    isFirst = False
                Else
                    cadenaretorno &= "&" & parametro.NombreParametro & "=" & parametro.ValorParametro
                End If
            Next
        End If

        Return cadenaretorno
    End Function

    ''' <summary>
    ''' Loads the retry and reporting rules for the current application code. The flags and lists
    ''' are reset first, so a failed or partial load leaves retries off unless the ReenvioActivo
    ''' node had already been read. All errors are swallowed.
    ''' </summary>
    Private Sub CargarConfiguracionErrores()
        Try
            Dim urlXmlReenvio As String
            Dim NodoError As Xml.XmlNode
            Dim RutaErrores As String

            _envioreintentableactivo = False
            _reportarerrores = False

            urlXmlReenvio = MGeneral.Configuracion.Servicio.UrlXmlReenvio

            If Not Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio) Then
                urlXmlReenvio = MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio
            End If

            Dim ConfiguracionDoc As Xml.XmlDocument = Nothing
            _listaerroreshttpreintentables = New List(Of Integer)
            _listaerroresedocreintentables = New List(Of Integer)

            ' The prefix check ignores case, so HTTPS addresses are also fetched with a 10 second
            ' timeout and without caching. Any other value goes to XmlDocument.Load as a path or
            ' URI.
            If urlXmlReenvio.ToUpper.StartsWith("HTTP") Then
                Try
                    Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(urlXmlReenvio)
                    Request.Timeout = 10000
                    Request.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                    Using DeServer As System.IO.Stream = Request.GetResponse.GetResponseStream()
                        Using reader As New System.IO.StreamReader(DeServer, System.Text.Encoding.GetEncoding("UTF-8"))
                            ConfiguracionDoc = New Xml.XmlDocument()
                            ' Setting XmlResolver to Nothing stops the document from resolving
                            ' external DTDs or entities.
                            ConfiguracionDoc.XmlResolver = Nothing
                            ConfiguracionDoc.Load(reader)
                        End Using
                    End Using
                Catch ex As Exception
                    Exit Sub
                End Try
            Else
                ConfiguracionDoc = New Xml.XmlDocument
                ConfiguracionDoc.XmlResolver = Nothing
                ConfiguracionDoc.Load(urlXmlReenvio)
            End If

            If ConfiguracionDoc Is Nothing Then Exit Sub
            ' Expected layout: /Configuracion/<application code> with ReportarErrores,
            ' ReenvioActivo, ErroresHttpReintentables/Codigo and ErroreseDocReintentables/Codigo
            ' nodes.
            RutaErrores = "/Configuracion/" & _codigoaplicacion
            NodoError = ConfiguracionDoc.SelectSingleNode(RutaErrores & "/ReportarErrores")
            If Not (NodoError Is Nothing) Then
                If Convert.ToBoolean(NodoError.InnerText) Then
                    _reportarerrores = True
                End If
            End If

            'No lo usan en backup
            'ReportarErrores a false
            _reportarerrores = False

            NodoError = ConfiguracionDoc.SelectSingleNode(RutaErrores & "/ReenvioActivo")
            If Not (NodoError Is Nothing) Then
                ' Convert.ToBoolean accepts only "true" or "false" in any case; other text throws
                ' and ends the load.
                If Convert.ToBoolean(NodoError.InnerText) = True Then
                    _envioreintentableactivo = True
                    Dim ListaCodigos As Xml.XmlNodeList = ConfiguracionDoc.SelectNodes(RutaErrores & "/ErroresHttpReintentables/Codigo")
                    For Each NodoError In ListaCodigos
                        ' A code that is not an integer throws. Retries stay enabled, but the
                        ' lists keep only the codes read before it.
                        _listaerroreshttpreintentables.Add(Convert.ToInt32(NodoError.InnerText))
                    Next

                    ListaCodigos = ConfiguracionDoc.SelectNodes(RutaErrores & "/ErroreseDocReintentables/Codigo")
                    For Each NodoError In ListaCodigos
                        _listaerroresedocreintentables.Add(Convert.ToInt32(NodoError.InnerText))
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Linear search of the HTTP list, comparing the enum's numeric value. It is called only after
    ''' a configuration load, when the list exists.
    ''' </summary>
    Private Function EsErrorHttpReintentable(StatusCode As System.Net.HttpStatusCode) As Boolean
        For Each StatusCodeR As Integer In _listaerroreshttpreintentables
            If StatusCodeR = Convert.ToInt32(StatusCode) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Linear search of the server-code list loaded from the configuration.
    ''' </summary>
    Private Function EsErroreDocReintentable(CodigoErroreDoc As Integer) As Boolean
        For Each CodigoError As Integer In _listaerroresedocreintentables
            If CodigoError = CodigoErroreDoc Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds a small XML report of the failure in the temp folder. It uploads the file by FTP when
    ''' the target address starts with FTP (in any case), and otherwise copies it into that folder
    ''' path. Only WebException is caught here; other failures go to the caller. The temporary file
    ''' is deleted before writing and again in Finally.
    ''' </summary>
    Private Sub ReportarExcepcion(ex As Exception, CadenaError As String, StatusWeb As String, StatusHttp As String, StatuseDoc As String)

        Dim PathFile As String = ""
        Dim nombreFichero As String

        Try

            If Not _reportarerrores Then Exit Sub

            Dim urlErroresReportados As String
            urlErroresReportados = MGeneral.Configuracion.Servicio.UrlReportarErrores

            If Not Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores) Then
                urlErroresReportados = MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores
            End If

            Dim user As String = "<FTP_USER>"
            Dim pass As String = "<FTP_PASSWORD>"

            Dim Cabecera As String


            'Rellenar con los datos a devolver
            Cabecera = "<?xml version=""1.0"" encoding=""UTF-8""?>" & System.Environment.NewLine
            Cabecera &= "<Excepcion>" & System.Environment.NewLine
            Cabecera &= vbTab & "<CodigoAplicacion>" & _codigoaplicacion & "</CodigoAplicacion>" & System.Environment.NewLine
            Cabecera &= vbTab & "<StatusWeb>" & StatusWeb & "</StatusWeb>" & System.Environment.NewLine
            Cabecera &= vbTab & "<StatusHttp>" & StatusHttp & "</StatusHttp>" & System.Environment.NewLine
            Cabecera &= vbTab & "<StatuseDoc>" & StatuseDoc & "</StatuseDoc>" & System.Environment.NewLine
            ' The detail goes inside CDATA, so markup characters in it do not break the XML.
            Cabecera &= vbTab & "<Detalle><![CDATA[" & CadenaError & "]]></Detalle>" & System.Environment.NewLine
            Cabecera &= vbTab & "<Message>" & ex.Message & "</Message>" & System.Environment.NewLine
            If Not ex.InnerException Is Nothing Then
                Cabecera &= vbTab & "<MessageInnerException>" & ex.InnerException.Message & "</MessageInnerException>" & System.Environment.NewLine
            End If
            Cabecera &= "</Excepcion>" & System.Environment.NewLine
            ' The name is code_yyyyMMdd_hhmmss_id.xml. "hh" is the 12-hour clock, so 14:05:09 and
            ' 02:05:09 both give 020509.
            nombreFichero = _codigoaplicacion & "_" & DateAndTime.Now.ToString("yyyyMMdd") & "_" & DateAndTime.Now.ToString("hhmmss") & "_" & _idtramite & ".xml"
            PathFile = System.IO.Path.GetTempPath & nombreFichero
            BorraFichero(PathFile)
            System.IO.File.WriteAllText(PathFile, Cabecera, System.Text.Encoding.UTF8)

            If urlErroresReportados.ToUpper.StartsWith("FTP") Then

                ' A trailing slash is added before the file name so the FTP address names a file
                ' inside the target directory.
                If Not urlErroresReportados.EndsWith("/") Then urlErroresReportados += "/"
                urlErroresReportados += Path.GetFileName(PathFile)

                Dim FtpRequest As System.Net.FtpWebRequest = DirectCast(System.Net.FtpWebRequest.Create(urlErroresReportados), System.Net.FtpWebRequest)
                ' Uploads the bytes read back from the temporary file with an FTP upload request.
                FtpRequest.Credentials = New System.Net.NetworkCredential(user, pass)
                FtpRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                Dim DatosFichero As Byte() = System.IO.File.ReadAllBytes(PathFile)
                Dim DatosDestino As IO.Stream = FtpRequest.GetRequestStream()
                DatosDestino.Write(DatosFichero, 0, DatosFichero.Length)
                DatosDestino.Close()
                DatosDestino.Dispose()
            Else
                ' A non-FTP target is treated as a directory path, and the file name is joined
                ' with a backslash.
                System.IO.File.Copy(PathFile, urlErroresReportados & "\" & Path.GetFileName(PathFile))
            End If

        Catch webExcepcion As Net.WebException

        Finally
            BorraFichero(PathFile)
        End Try
    End Sub

    ''' <summary>
    ''' Escapamos caracteres de control y caracteres con forma de etiqueta
    ''' en la cadena de texto informada
    ''' </summary>
    Private Function EscaparCaracteres(ByVal Texto As String) As String

        Dim i As Integer
        Dim Cadena As String
        Dim Caracteres_A_Escapar(4, 1) As String
        Dim Resultado As Boolean
        Dim NuevaCadena As String

        ' The & must be replaced first so the entities added for the other characters are not
        ' escaped again. For example, a<b&c becomes a&lt;b&amp;c.
        Caracteres_A_Escapar(0, 0) = "&"
        Caracteres_A_Escapar(0, 1) = "&amp;"
        Caracteres_A_Escapar(1, 0) = "<"
        Caracteres_A_Escapar(1, 1) = "&lt;"
        Caracteres_A_Escapar(2, 0) = ">"
        Caracteres_A_Escapar(2, 1) = "&gt;"
        Caracteres_A_Escapar(3, 0) = Chr(34)
        Caracteres_A_Escapar(3, 1) = "&quot;"
        Caracteres_A_Escapar(4, 0) = "'"
        Caracteres_A_Escapar(4, 1) = "&apos;"

        '---
        EscaparCaracteres = Texto

        ' Input that is empty or only whitespace is returned as it is. Tabs and line breaks count
        ' as whitespace, so a string made only of them keeps its control characters.
        If Texto.Trim.Length = 0 Then

            EscaparCaracteres = Texto

        Else

            '-- eliminamos los caracteres de control
            NuevaCadena = String.Empty
            ' Drops characters whose code is 31 or lower, or 127. For example, "a", tab, "b<c"
            ' becomes "ab<c" here and "ab&lt;c" after the replacements below.
            For i = 0 To Texto.Length - 1
                Cadena = Texto.Substring(i, 1)
                Dim CodigoCaracter As Integer = Asc(Cadena)
                Resultado = True
                If CodigoCaracter <= 31 Then
                    Resultado = False
                End If
                If CodigoCaracter = 127 Then
                    Resultado = False
                End If
                If Resultado Then
                    NuevaCadena &= Cadena
                End If
            Next

            For i = 0 To Caracteres_A_Escapar.GetUpperBound(0)

                NuevaCadena = NuevaCadena.Replace(Caracteres_A_Escapar(i, 0), Caracteres_A_Escapar(i, 1))

            Next

            EscaparCaracteres = NuevaCadena

        End If

        '---

    End Function

    ''' <summary>
    ''' Deletes the file if it exists and ignores any failure, so it is safe to call from Finally
    ''' with an empty path.
    ''' </summary>
    Private Sub BorraFichero(PathFichero As String)
        Try
            If System.IO.File.Exists(PathFichero) Then System.IO.File.Delete(PathFichero)
        Catch ex As Exception

        End Try
    End Sub
End Class
