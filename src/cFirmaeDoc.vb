Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports RalvaRia.Util

''' <summary>
''' Builds the DPR of MGeneral.Tramite from its validated eDoc: the eDoc's data, the content of
''' every referenced file, a detached CMS signature of each file of a document marked
''' Firma_Electronica S, a time stamp over all the files and an enveloped XML signature of the
''' whole DPR by the message certificate. New does no work.
''' </summary>
Friend Class cFirmaeDoc
    Implements IDisposable

    ''' <summary>
    ''' This is the object identifier of SHA-256, used as the digest algorithm of each CMS
    ''' signature.
    ''' </summary>
    Private Const kOidSHA256 As String = "2.16.840.1.101.3.4.2.1"

    ''' <summary>
    ''' Writes the DPR at Tramite.PathFicheroDPR and sets Tramite.TimeStampFirmaMensaje. On False
    ''' the reason was given to Tramite.AsignaRespuesta: FirmareDocCancelada (the user cancelled),
    ''' ErrorFirmareDocMemoriaInsuficiente, ErrorFirmareDocSolicitarTimeStamp (with the service's
    ''' description) or ErrorFirmareDocOtro; no DPR is written then.
    ''' </summary>
    Public Function FirmareDoc(ByVal Progreso As cProgreso) As Boolean
        ' All input comes from the shared MGeneral.Tramite: eDocEntrada, the certificates, the
        ' parameters and the selected presenter must be set before this call.
        Dim tramite As cTramite = MGeneral.Tramite
        Dim oXmlTexto As New XmlTexto
        Dim dpr As New XmlTexto
        ' A single SHA-256 runs over every file in DPR order, so the time stamp covers their
        ' concatenation. It is disposed in Finally on every path.
        Dim resumen As SHA256 = SHA256.Create()
        Try
            Dim certificadoMensaje As X509Certificate2 = tramite.CertificadoMensaje.Certificate2
            ' With DobleCertificado, the files are CMS-signed with the documents certificate,
            ' while the time-stamp request and the XML signature still use the message
            ' certificate.
            Dim certificadoDocumentos As X509Certificate2 = If(tramite.ParametrosEntrada.DobleCertificado, tramite.CertificadoFirmaDocumentos.Certificate2, certificadoMensaje)
            Dim cadenaeDoc As String = tramite.eDocEntrada.strXml

            If Progreso IsNot Nothing Then
                Progreso.ActualizarProgresoGeneral("1/3")
                ' The maximum is the number of files, and each file below advances the bar by one
                ' step.
                Progreso.IniciarProcesoConValorMaximo(tramite.eDocEntrada.NumeroFicheros, True, 0)
            End If

            dpr.EscribeInicioXml()
            dpr.EscribeInicioNodo("RENTERIX-DPR", True)
            ' EscribeDatos writes only the Datos element; the root element stays open until after
            ' Sello_Tiempo.
            EscribeDatos(dpr, tramite, cadenaeDoc, certificadoMensaje)

            'Documentos: contenido de cada fichero y, si el documento va firmado, su firma CMS
            Dim cadenaDocumentos As String = String.Empty
            Dim cadenaDocumento As String = String.Empty
            Dim firmaElectronica As String = String.Empty
            Dim cadenaFicheros As String = String.Empty
            Dim cadenaFichero As String = String.Empty
            Dim nombreFichero As String = String.Empty
            Dim numeroDocumento As Integer = 0
            ' Only the first Documentos element is read; without one, cadenaDocumentos is empty
            ' and an empty Documentos element is written.
            oXmlTexto.LeeNodo(cadenaeDoc, "Documentos", cadenaDocumentos)
            dpr.EscribeInicioNodo("Documentos", True)
            ' Removing each Documento from the working copy lets the loop visit every document
            ' once and then stop; cadenaeDoc itself is not changed.
            Do While oXmlTexto.LeeNodo(cadenaDocumentos, "Documento", cadenaDocumento, True)
                numeroDocumento += 1
                ' LeeNodo empties the output when the element is missing, so no earlier document's
                ' value carries over. ToUpper makes "s" count as signed, and a missing value means
                ' unsigned.
                oXmlTexto.LeeNodo(cadenaDocumento, "Firma_Electronica", firmaElectronica)
                Dim conFirma As Boolean = (firmaElectronica.ToUpper() = "S")
                dpr.EscribeInicioNodo("Documento", False)
                ' Documents are numbered from 1 in eDoc order; the attributes and the closing ">"
                ' are written as raw text.
                dpr.EscribeTexto(String.Format(" Numero=""{0}"" Firma_Electronica=""{1}"">", numeroDocumento, If(conFirma, "S", "N")), False)

                Dim numeroFichero As Integer = 0
                oXmlTexto.LeeNodo(cadenaDocumento, "Ficheros", cadenaFicheros)
                ' File numbering restarts for each document, so the first file of the second
                ' document is numbered 1 again.
                Do While oXmlTexto.LeeNodo(cadenaFicheros, "Fichero", cadenaFichero, True)
                    numeroFichero += 1
                    oXmlTexto.LeeNodo(cadenaFichero, "Nombre_Fichero", nombreFichero)
                    ' A False from ActualizarProgreso is taken as a cancellation by the user.
                    ' Nothing written so far is saved.
                    If Progreso IsNot Nothing AndAlso Not Progreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FirmandoDocumentos) & " " & Path.GetFileName(nombreFichero), 1) Then
                        tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.FirmareDocCancelada, String.Empty)
                        Return False
                    End If

                    ' Each file is read whole into memory, and its base64 copy adds about a third
                    ' more to the DPR text. For example, a 30 MB file becomes about 40 MB of
                    ' Contenido. Running out of memory lands in the OutOfMemoryException handler
                    ' below.
                    Dim contenido As Byte() = File.ReadAllBytes(nombreFichero)
                    ' El sello de tiempo va sobre todos los ficheros, seguidos en el orden del DPR.
                    resumen.TransformBlock(contenido, 0, contenido.Length, Nothing, 0)
                    ' Nombre keeps only the file name, escaped; the folder part of the path is not
                    ' written.
                    dpr.EscribeInicioNodo("Fichero", False)
                    dpr.EscribeTexto(" Numero=""" & numeroFichero & """ Nombre=""" & XmlTexto.EscaparTexto(Path.GetFileName(nombreFichero)) & """>", False)
                    dpr.EscribeNodo("Contenido", Convert.ToBase64String(contenido), True)
                    ' Each file of a signed document gets its own detached signature, so its
                    ' content appears only once, in Contenido.
                    If conFirma Then dpr.EscribeNodo("Firma", FirmaCMS(contenido, certificadoDocumentos), True)
                    dpr.EscribeFinNodo("Fichero")
                Loop
                dpr.EscribeFinNodo("Documento")
            Loop
            dpr.EscribeFinNodo("Documentos")

            'Sello de tiempo
            resumen.TransformFinalBlock(New Byte() {}, 0, 0)
            If Progreso IsNot Nothing Then
                Progreso.IniciarProcesoSinValorMaximo(False, 0)
                Progreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.SolicitandoSelloTiempo))
            End If
            Dim sello As String = String.Empty
            Using oComunicaciones As New cComunicaciones(certificadoMensaje)
                ' Only the base64 hash is sent; the service's stamp comes back as XML text in
                ' sello.
                If Not oComunicaciones.SelladoDeTiempo(tramite.Id_Tramite, Convert.ToBase64String(resumen.Hash), "SHA-256", sello) Then
                    tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.ErrorFirmareDocSolicitarTimeStamp, oComunicaciones.DescripcionError)
                    Return False
                End If
            End Using
            Dim fecha As String = String.Empty
            Dim hora As String = String.Empty
            ' The stamp must carry both Fecha and Hora attributes; if either is missing, the
            ' exception ends as ErrorFirmareDocOtro.
            If Not oXmlTexto.LeeAtributo(sello, "Fecha", fecha) OrElse Not oXmlTexto.LeeAtributo(sello, "Hora", hora) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElAtributo, "SelloTiempo : Fecha, Hora"))
            End If
            ' The date and the time are joined with a single space.
            tramite.TimeStampFirmaMensaje = fecha & " " & hora
            dpr.EscribeInicioNodo("Sello_Tiempo", True)
            ' The stamp is inserted unescaped, so it must be well-formed markup, otherwise the
            ' LoadXml below fails.
            dpr.EscribeTexto(sello, False)
            dpr.EscribeFinNodo("Sello_Tiempo")
            dpr.EscribeFinNodo("RENTERIX-DPR")

            'Firma XML envolvente de todo el DPR con el certificado del mensaje
            Dim documentoXml As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
            ' PreserveWhitespace keeps the text as built, so the signed content matches what is
            ' saved. Without a resolver, no external resource is fetched while loading.
            documentoXml.LoadXml(dpr.Contenido)
            ' Dropping the builder before signing lets its copy of the DPR text be released while
            ' the document is signed and saved.
            dpr = Nothing
            ' The signature is appended as the last child of the root. The enveloped transform
            ' leaves it out of its own digest.
            documentoXml.DocumentElement.AppendChild(FirmaXml(documentoXml, certificadoMensaje))
            ' The DPR is written as UTF-8 without a byte order mark, replacing any file already at
            ' that path.
            Using escritor As XmlWriter = XmlWriter.Create(tramite.PathFicheroDPR, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)})
                documentoXml.Save(escritor)
            End Using
            Return True

        Catch ex As OutOfMemoryException
            ' This handler must come before the general one, because an OutOfMemoryException is
            ' also an Exception.
            tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.ErrorFirmareDocMemoriaInsuficiente, ex.Message)
            Return False
        Catch ex As Exception
            tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.ErrorFirmareDocOtro, ex.Message)
            Return False
        Finally
            resumen.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The Datos element: tramite, registry, document, selected presenter, message certificate
    ''' and the eDoc's Datos_PRIVADO as it stands.
    ''' </summary>
    Private Sub EscribeDatos(ByVal Dpr As XmlTexto, ByVal Tramite As cTramite, ByVal CadenaeDoc As String, ByVal Certificado As X509Certificate2)
        ' The selected index must be valid for the list; an index out of range throws, and
        ' FirmareDoc reports it as ErrorFirmareDocOtro.
        Dim presentante As ceDocIdentificacionPresentante = Tramite.Lista_Identificacion_Presentante(Tramite.IndiceListaIdentificacion_Presentante_Seleccionado)
        Dim datosPrivado As String = String.Empty
        Dim oXmlTexto As New XmlTexto
        ' If Datos_PRIVADO is missing, the element below is written empty.
        oXmlTexto.LeeNodo(CadenaeDoc, "Datos_PRIVADO", datosPrivado)

        Dpr.EscribeInicioNodo("Datos", True)
        Dpr.EscribeNodo("Id_Tramite", Tramite.Id_Tramite, True)
        Dpr.EscribeNodo("Codigo_Registro", Tramite.eDocEntrada.Codigo_Registro, True)
        Dpr.EscribeNodo("Numero_Documento", Tramite.eDocEntrada.Numero_Documento, True)
        Dpr.EscribeNodo("Fecha_Documento", Tramite.eDocEntrada.Fecha_Documento, True)
        Dpr.EscribeInicioNodo("Presentante", True)
        Dpr.EscribeNodo("Nif", presentante.Nif, True)
        Dpr.EscribeNodo("NombreYApellidos", presentante.NombreYApellidos, True)
        Dpr.EscribeNodo("Tipo_Personalidad", presentante.Tipo_Personalidad, True)
        Dpr.EscribeFinNodo("Presentante")
        Dpr.EscribeInicioNodo("Certificado_Mensaje", True)
        ' This writes the simple name of the certificate's subject, not of its issuer.
        Dpr.EscribeNodo("Nombre", Certificado.GetNameInfo(X509NameType.SimpleName, False), True)
        Dpr.EscribeNodo("Certificado", Convert.ToBase64String(Certificado.RawData), True)
        Dpr.EscribeFinNodo("Certificado_Mensaje")
        Dpr.EscribeInicioNodo("Datos_PRIVADO", True)
        Dpr.EscribeTexto(datosPrivado, False)
        Dpr.EscribeFinNodo("Datos_PRIVADO")
        Dpr.EscribeFinNodo("Datos")
    End Sub

    ''' <summary>
    ''' Detached CMS signature (SHA-256) of the content, with the signer's certificate, in base64.
    ''' </summary>
    Private Function FirmaCMS(ByVal Contenido As Byte(), ByVal Certificado As X509Certificate2) As String
        ' True makes the signature detached: the encoded CMS holds no copy of the content.
        Dim cms As New SignedCms(New ContentInfo(Contenido), True)
        ' EndCertOnly puts only the signer's certificate in the CMS, without its chain.
        Dim firmante As New CmsSigner(Certificado) With {.DigestAlgorithm = New Oid(kOidSHA256), .IncludeOption = X509IncludeOption.EndCertOnly}
        cms.ComputeSignature(firmante)
        Return Convert.ToBase64String(cms.Encode())
    End Function

    ''' <summary>
    ''' Enveloped signature (RSA-SHA256) of the whole document, with the certificate in KeyInfo.
    ''' </summary>
    Private Function FirmaXml(ByVal Documento As XmlDocument, ByVal Certificado As X509Certificate2) As XmlElement
        ' The certificate must give an RSA private key for the signature to be computed.
        Dim firmado As New SignedXml(Documento) With {.SigningKey = Certificado.GetRSAPrivateKey()}
        firmado.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url
        ' An empty URI references the whole document, so the digest covers Datos, Documentos and
        ' Sello_Tiempo.
        Dim referencia As New Reference("") With {.DigestMethod = SignedXml.XmlDsigSHA256Url}
        referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        firmado.AddReference(referencia)
        firmado.KeyInfo = New KeyInfo()
        firmado.KeyInfo.AddClause(New KeyInfoX509Data(Certificado))
        firmado.ComputeSignature()
        ' This returns the Signature element built for Documento; the caller appends it to the
        ' root.
        Return firmado.GetXml()
    End Function

    ''' <summary>
    ''' Nothing is held between calls.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
