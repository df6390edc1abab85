Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Threading
Imports System.Xml
Imports RalvaRia

''' <summary>
''' Pruebas de la firma del DPR (cFirmaeDoc), su lectura sin documentos (meDoc), el zip (cZipUtil)
''' y la ventana de progreso (cProgreso).
''' </summary>
Public Class FirmaTests

    Private Const kIdTramite As String = "T20261215000001"

    Private Shared Function PuertoLibre() As Integer
        Dim escucha As New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        Dim puerto As Integer = CType(escucha.LocalEndpoint, IPEndPoint).Port
        escucha.Stop()
        Return puerto
    End Function

    ' Servicio mínimo que responde a /sello-tiempo con un sello del contrato; ForzarUrlBase apunta a él.
    Private Shared Function ServirSellos() As HttpListener
        Dim url As String = "http://127.0.0.1:" & PuertoLibre()
        Dim servidor As New HttpListener()
        servidor.Prefixes.Add(url & "/")
        servidor.Start()
        MGeneral.Configuracion.Desarrollo.ForzarUrlBase = url
        Dim hilo As New Thread(Sub() Atender(servidor)) With {.IsBackground = True}
        hilo.Start()
        Return servidor
    End Function

    Private Shared Sub Atender(ByVal Servidor As HttpListener)
        Try
            Do
                Dim contexto As HttpListenerContext = Servidor.GetContext()
                Dim campos As New Dictionary(Of String, String)
                Using lector As New StreamReader(contexto.Request.InputStream)
                    For Each par As String() In lector.ReadToEnd().Split("&"c).Select(Function(p) p.Split("="c))
                        campos(par(0)) = Uri.UnescapeDataString(par(1).Replace("+", " "))
                    Next
                End Using
                If contexto.Request.Url.AbsolutePath <> "/sello-tiempo" Then contexto.Response.StatusCode = 404
                Dim respuesta As Byte() = Text.Encoding.UTF8.GetBytes(String.Format("<SelloTiempo Id_Tramite=""{0}"" Fecha=""15/12/2026"" Hora=""17:01:02"" Algoritmo=""{1}"" Hash=""{2}""/>", campos("idTramite"), campos("algoritmo"), campos("hash")))
                contexto.Response.OutputStream.Write(respuesta, 0, respuesta.Length)
                contexto.Response.Close()
            Loop
        Catch ex As Exception
            ' Servidor parado.
        End Try
    End Sub

    ' MGeneral.Tramite como lo deja FirmaEnvio antes de firmar (doble certificado); da {mensaje, documentos}.
    Private Shared Function PrepararTramite(ByVal Carpeta As String) As X509Certificate2()
        Ayudas.CargarGlobales()
        Dim caderror As String = String.Empty
        Dim tramite As cTramite = MGeneral.Tramite
        Assert.True(tramite.eDocEntrada.Validar(Ayudas.EscribireDoc(Carpeta), caderror), caderror)
        tramite.Id_Tramite = kIdTramite
        Dim certificados As X509Certificate2() = {Ayudas.CrearCertificado("Mensaje", Carpeta), Ayudas.CrearCertificado("Documentos", Carpeta)}
        tramite.ParametrosEntrada.DobleCertificado = True
        tramite.CertificadoMensaje.Certificate2 = certificados(0)
        tramite.CertificadoFirmaDocumentos.Certificate2 = certificados(1)
        tramite.Lista_Identificacion_Presentante.Add(New ceDocIdentificacionPresentante With {.Nif = "12345678Z", .NombreYApellidos = "Ana García López", .Tipo_Personalidad = "1"})
        tramite.IndiceListaIdentificacion_Presentante_Seleccionado = 0
        tramite.PathFicheroDPR = Path.Combine(Carpeta, "eDoc_DPR.xml")
        Return certificados
    End Function

    ' FirmareDoc con el servicio de sellos en marcha, en la ventana de progreso o sin ella.
    Private Shared Sub Firmar(ByVal Progreso As cProgreso)
        Dim servidor As HttpListener = ServirSellos()
        Dim firmado As Boolean = False
        Try
            If Progreso Is Nothing Then
                firmado = New cFirmaeDoc().FirmareDoc(Nothing)
            Else
                AddHandler Progreso.DoWork, Sub(s, e) firmado = New cFirmaeDoc().FirmareDoc(Progreso)
                Progreso.Iniciar("Firma")
            End If
        Finally
            servidor.Close()
        End Try
        Assert.True(firmado, MGeneral.Tramite.DescripcionRespuesta)
    End Sub

    Private Shared Function FirmaXmlValida(ByVal Dpr As XmlDocument, ByVal Certificado As X509Certificate2) As Boolean
        Dim firmado As New SignedXml(Dpr)
        firmado.LoadXml(CType(Dpr.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Dim datosX509 As KeyInfoX509Data = firmado.KeyInfo.OfType(Of KeyInfoX509Data)().Single()
        Assert.Equal(Certificado.Thumbprint, CType(datosX509.Certificates(0), X509Certificate2).Thumbprint)
        Return firmado.CheckSignature()
    End Function

    Private Shared Function VerificarCMS(ByVal Fichero As XmlElement) As SignedCms
        Dim cms As New SignedCms(New ContentInfo(Convert.FromBase64String(Fichero("Contenido").InnerText)), True)
        cms.Decode(Convert.FromBase64String(Fichero("Firma").InnerText))
        cms.CheckSignature(True)
        Return cms
    End Function

    <Fact>
    Public Sub FirmareDoc_EnLaVentanaDeProgreso_DPRQueVerificaYDejaDeVerificarAlCambiarUnByte()
        Dim carpeta As String = Ayudas.CarpetaTemporal()
        Dim certificados As X509Certificate2() = PrepararTramite(carpeta)
        Firmar(New cProgreso(True, True))
        Assert.Equal("15/12/2026 17:01:02", MGeneral.Tramite.TimeStampFirmaMensaje)

        Dim dpr As New XmlDocument With {.PreserveWhitespace = True}
        dpr.Load(MGeneral.Tramite.PathFicheroDPR)
        Assert.True(FirmaXmlValida(dpr, certificados(0)))
        Assert.Equal(kIdTramite, dpr.SelectSingleNode("/RENTERIX-DPR/Datos/Id_Tramite").InnerText)
        Assert.Equal("12345678Z", dpr.SelectSingleNode("/RENTERIX-DPR/Datos/Presentante/Nif").InnerText)
        Assert.NotNull(dpr.SelectSingleNode("/RENTERIX-DPR/Datos/Datos_PRIVADO/Envio_Tramite/Objetos"))

        ' Los ficheros en el orden del eDoc; sólo el del documento 1 (Firma_Electronica S) lleva
        ' firma, hecha con el certificado de los documentos.
        Dim ficheros As XmlNodeList = dpr.SelectNodes("/RENTERIX-DPR/Documentos/Documento/Fichero")
        Assert.Equal({"escritura.pdf", "anexo.txt", "anexos.zip"}, ficheros.Cast(Of XmlElement)().Select(Function(f) f.GetAttribute("Nombre")).ToArray())
        Assert.Equal(File.ReadAllBytes(Path.Combine(carpeta, "escritura.pdf")), Convert.FromBase64String(ficheros(0)("Contenido").InnerText))
        Assert.Equal({True, False, False}, ficheros.Cast(Of XmlElement)().Select(Function(f) f("Firma") IsNot Nothing).ToArray())
        Assert.Equal(certificados(1).Thumbprint, VerificarCMS(CType(ficheros(0), XmlElement)).SignerInfos(0).Certificate.Thumbprint)

        ' El sello pedido va sobre el SHA-256 de todos los ficheros seguidos.
        Dim todos As Byte() = ficheros.Cast(Of XmlElement)().SelectMany(Function(f) Convert.FromBase64String(f("Contenido").InnerText)).ToArray()
        Dim sello As XmlElement = CType(dpr.SelectSingleNode("/RENTERIX-DPR/Sello_Tiempo/SelloTiempo"), XmlElement)
        Assert.Equal(Convert.ToBase64String(SHA256.Create().ComputeHash(todos)), sello.GetAttribute("Hash"))

        ' Un byte cambiado en el contenido: ni la firma CMS ni la XML verifican.
        Dim contenido As Byte() = Convert.FromBase64String(ficheros(0)("Contenido").InnerText)
        contenido(3) = contenido(3) Xor CByte(1)
        ficheros(0)("Contenido").InnerText = Convert.ToBase64String(contenido)
        Assert.ThrowsAny(Of CryptographicException)(Sub() VerificarCMS(CType(ficheros(0), XmlElement)))
        Assert.False(FirmaXmlValida(dpr, certificados(0)))
    End Sub

    <Fact>
    Public Sub FirmareDoc_SinServicioDeSellos_Codigo10YSinDPR()
        Dim carpeta As String = Ayudas.CarpetaTemporal()
        PrepararTramite(carpeta)
        MGeneral.Configuracion.Desarrollo.ForzarUrlBase = "http://127.0.0.1:" & PuertoLibre()
        Assert.False(New cFirmaeDoc().FirmareDoc(Nothing))
        Assert.Equal(FirmaEnvio.eCodigoRespuesta.ErrorFirmareDocSolicitarTimeStamp, MGeneral.Tramite.CodigoRespuesta)
        Assert.False(File.Exists(MGeneral.Tramite.PathFicheroDPR))
    End Sub

    <Fact>
    Public Sub Cancelar_EnLaVentana_DetieneFirmaYZip_EIniciarEsperaAlTrabajo()
        Dim carpeta As String = Ayudas.CarpetaTemporal()
        PrepararTramite(carpeta)
        Dim pathZip As String = Path.Combine(carpeta, "eDoc_DPR.zip")
        Dim progreso As New cProgreso(True, True)
        Dim firmado As Boolean = True
        Dim codigoZip As cZipUtil.eCodigoRetorno = cZipUtil.eCodigoRetorno.Correcto
        Dim terminado As Boolean = False
        AddHandler progreso.DoWork, Sub(s, e)
            ' La ventana sigue abierta y atiende Invoke desde este hilo.
            Dim ventana As frmProgreso = Application.OpenForms.OfType(Of frmProgreso)().Single()
            Assert.True(ventana.InvokeRequired)
            ventana.Invoke(New MethodInvoker(Sub() ventana.ProcesoCancelado = True))
            firmado = New cFirmaeDoc().FirmareDoc(progreso)
            codigoZip = New cZipUtil().CreaZip({Path.Combine(carpeta, "eDoc.xml")}, pathZip, progreso, "")
            Thread.Sleep(300)
            terminado = True
        End Sub
        progreso.Iniciar("Firma y envío")
        Assert.True(terminado)
        Assert.Empty(Application.OpenForms.OfType(Of frmProgreso)())
        progreso.FinalizarProgreso()

        Assert.False(firmado)
        Assert.Equal(FirmaEnvio.eCodigoRespuesta.FirmareDocCancelada, MGeneral.Tramite.CodigoRespuesta)
        Assert.Equal(cZipUtil.eCodigoRetorno.CanceladoPorElUsuario, codigoZip)
        Assert.False(File.Exists(pathZip))
    End Sub

    <Fact>
    Public Sub Zip_IdaYVuelta_DevuelveLosMismosBytes_YUnErrorDaExcepcion()
        Dim carpeta As String = Ayudas.CarpetaTemporal()
        Dim origen As String = Path.Combine(carpeta, "eDoc_DPR.xml")
        Dim bytes As Byte() = Enumerable.Range(0, 70000).Select(Function(i) CByte(i * 7 Mod 251)).ToArray()
        File.WriteAllBytes(origen, bytes)
        Dim pathZip As String = Path.Combine(carpeta, "eDoc_DPR.zip")
        Dim destino As String = Path.Combine(carpeta, "extraido.xml")
        Dim mensaje As String = Nothing
        Using zip As New cZipUtil
            Assert.Equal(cZipUtil.eCodigoRetorno.Correcto, zip.CreaZip({origen}, pathZip, Nothing, mensaje))
            Assert.Equal(cZipUtil.eCodigoRetorno.Correcto, zip.DescomprimirUnFichero(pathZip, destino, Nothing, mensaje))
            Assert.Equal(bytes, File.ReadAllBytes(destino))

            Assert.Equal(cZipUtil.eCodigoRetorno.Excepcion, zip.CreaZip({Path.Combine(carpeta, "no-existe.xml")}, pathZip, Nothing, mensaje))
            Assert.False(String.IsNullOrEmpty(mensaje))
        End Using
    End Sub

    <Fact>
    Public Sub ObtenerXmlSinDocumentos_QuitaLosContenidosYConservaLosDatosDelReenvio()
        Dim carpeta As String = Ayudas.CarpetaTemporal()
        Dim certificados As X509Certificate2() = PrepararTramite(carpeta)
        Firmar(Nothing)

        Dim texto As String = meDoc.ObtenerXmlSinDocumentos(MGeneral.Tramite.PathFicheroDPR)
        Assert.DoesNotContain("<Contenido", texto)
        Dim sinDocumentos As New XmlDocument
        sinDocumentos.LoadXml(texto)
        Assert.Equal(1, sinDocumentos.SelectNodes("//Fichero[Firma]").Count)
        Assert.Equal(1, sinDocumentos.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl).Count)

        ' Lo que lee un reenvío.
        Dim reenvio As New cTramite
        Dim caderror As String = String.Empty
        Assert.True(reenvio.CargarDatosReenvioDelDPR(texto, caderror), caderror)
        Assert.Equal(kIdTramite, reenvio.Id_Tramite)
        Assert.Equal("28", reenvio.eDocEntrada.Codigo_Registro)
        Assert.Equal("DOC-2026-1", reenvio.eDocEntrada.Numero_Documento)
        Assert.Equal("15/12/2026 17:01:02", reenvio.TimeStampFirmaMensaje)
        Assert.Equal(certificados(0).Thumbprint, reenvio.CertificadoMensaje.Certificate2.Thumbprint)
    End Sub

End Class
