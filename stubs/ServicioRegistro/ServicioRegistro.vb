' Stand-in for the registry's web service: nothing serves it here, so this console program answers
' solicitar-tramite, sello-tiempo, enviar-tramite and configuracion-errores on
' http://127.0.0.1:PORT/ in the formats that the library's cTramite, cFirmaeDoc and ReportePreviewService read and write,
' keeping its state in memory.
' Uso: mono ServicioRegistro.exe [PUERTO] [--fallar-envios N]   (PUERTO por defecto 8490)
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml

''' <summary>
''' Issues tramites with the presenters of presentantes.xml (beside the program), stamps hashes,
''' checks and registers filings, and serves the retry configuration. One line per request goes to
''' the console.
''' </summary>
Module Programa

    Private Const kYaEnviado As String = "El envío que está intentando realizar ya se llevó a cabo con éxito"
    Private ReadOnly Utf8 As New UTF8Encoding(False)

    Private _presentantes As New XmlDocument
    Private ReadOnly _tramites As New HashSet(Of String)
    Private ReadOnly _sellos As New Dictionary(Of String, String)
    Private ReadOnly _registrados As New HashSet(Of String)
    Private ReadOnly _aplicaciones As New List(Of String)
    Private _contadorTramites As Integer = 0
    Private _numeroEntrada As Integer = 0
    Private _fallarEnvios As Integer = 0
    Private _detalle As String = ""

    ''' <summary>
    ''' A refused request: HTTP status and body.
    ''' </summary>
    Private Class cRechazo
        Inherits Exception
        Public ReadOnly Property Estado As Integer
        Public Sub New(ByVal Estado As Integer, ByVal Texto As String)
            MyBase.New(Texto)
            Me.Estado = Estado
        End Sub
    End Class

    Sub Main(ByVal args As String())
        Dim puerto As Integer = 8490
        Dim i As Integer = 0
        Do While i < args.Length
            If args(i) = "--fallar-envios" AndAlso i + 1 < args.Length Then
                _fallarEnvios = CInt(args(i + 1))
                i += 1
            Else
                puerto = CInt(args(i))
            End If
            i += 1
        Loop

        _presentantes.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "presentantes.xml"))

        Dim oyente As New HttpListener
        oyente.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
        oyente.Start()
        Console.WriteLine("ServicioRegistro (stand-in) en http://127.0.0.1:" & puerto & "/, fallar-envios " & _fallarEnvios)
        Do
            Atender(oyente.GetContext())
        Loop
    End Sub

    Private Sub Atender(ByVal Contexto As HttpListenerContext)
        Dim peticion As HttpListenerRequest = Contexto.Request
        Dim estado As Integer = 200
        Dim tipo As String = "text/xml; charset=utf-8"
        Dim cuerpo As String
        _detalle = ""
        Try
            Select Case peticion.HttpMethod & " " & peticion.Url.AbsolutePath.TrimEnd("/"c)
                Case "POST /solicitar-tramite"
                    cuerpo = SolicitarTramite(LeerFormulario(peticion))
                Case "POST /sello-tiempo"
                    cuerpo = SelloTiempo(LeerFormulario(peticion))
                Case "POST /enviar-tramite"
                    cuerpo = EnviarTramite(peticion)
                Case "GET /configuracion-errores"
                    cuerpo = ConfiguracionErrores()
                Case "POST /control/fallar-envios"
                    _fallarEnvios = CInt(peticion.QueryString("n"))
                    cuerpo = "fallar-envios: " & _fallarEnvios
                    _detalle = cuerpo
                    tipo = "text/plain; charset=utf-8"
                Case Else
                    Throw New cRechazo(404, "No encontrado")
            End Select
        Catch ex As cRechazo
            estado = ex.Estado
            cuerpo = ex.Message
            tipo = "text/plain; charset=utf-8"
        Catch ex As Exception
            estado = 500
            cuerpo = ex.Message
            tipo = "text/plain; charset=utf-8"
        End Try

        Try
            Dim datos As Byte() = Utf8.GetBytes(cuerpo)
            Contexto.Response.StatusCode = estado
            Contexto.Response.StatusDescription = System.Web.HttpWorkerRequest.GetStatusDescription(estado)
            Contexto.Response.ContentType = tipo
            Contexto.Response.ContentLength64 = datos.Length
            Contexto.Response.OutputStream.Write(datos, 0, datos.Length)
            Contexto.Response.Close()
        Catch ex As Exception
            _detalle &= " (respuesta no entregada: " & ex.Message & ")"
        End Try
        Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3} {4}", DateTime.Now, peticion.HttpMethod, peticion.Url.PathAndQuery, estado, If(estado = 200, _detalle, cuerpo))
    End Sub

    Private Function LeerFormulario(ByVal Peticion As HttpListenerRequest) As Specialized.NameValueCollection
        Using lector As New StreamReader(Peticion.InputStream, Utf8)
            Return System.Web.HttpUtility.ParseQueryString(lector.ReadToEnd(), Utf8)
        End Using
    End Function

    Private Function Vacio(ByVal Valor As String) As Boolean
        Return String.IsNullOrEmpty(Valor)
    End Function

    Private Function Nodo(ByVal Nombre As String, ByVal Valor As String) As String
        Return "<" & Nombre & ">" & System.Security.SecurityElement.Escape(Valor) & "</" & Nombre & ">"
    End Function

    Private Function Texto(ByVal Padre As XmlNode, ByVal Ruta As String) As String
        Dim hallado As XmlNode = Padre.SelectSingleNode(Ruta)
        Return If(hallado Is Nothing, "", hallado.InnerText)
    End Function

    Private Function Presentantes() As IEnumerable(Of XmlElement)
        Return _presentantes.SelectNodes("/Presentantes/Presentante").Cast(Of XmlElement)()
    End Function

    Private Function SolicitarTramite(ByVal Formulario As Specialized.NameValueCollection) As String
        Dim codigo As String = Formulario("codigoAplicacion")
        If Vacio(codigo) OrElse Vacio(Formulario("versionAplicacion")) OrElse Vacio(Formulario("tipoSolicitud")) Then
            Throw New cRechazo(400, "25: Faltan parámetros")
        End If
        If Not _aplicaciones.Contains(codigo) Then _aplicaciones.Add(codigo)

        _contadorTramites += 1
        Dim idTramite As String = "T" & DateTime.Now.ToString("yyyyMMdd") & _contadorTramites.ToString("000000")
        _tramites.Add(idTramite)
        _detalle = idTramite & " (" & codigo & ")"

        Dim xml As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<RENTERIX-Respuesta-Solicitud>" & vbLf)
        xml.Append("  " & Nodo("Id_Tramite", idTramite) & vbLf & "  <Lista_Identificacion_Presentante>" & vbLf)
        For Each p As XmlElement In Presentantes()
            xml.Append("    <Identificacion_Presentante>" & Nodo("COD_ACCESONIF", Texto(p, "COD_ACCESONIF")) & Nodo("Nif", Texto(p, "Nif")))
            xml.Append(Nodo("NombreYApellidos", (Texto(p, "Nombre") & " " & Texto(p, "Apellidos")).Trim()) & Nodo("Tipo_Personalidad", Texto(p, "Tipo_Personalidad")))
            xml.Append(Nodo("PendienteCompletarNombre", Texto(p, "PendienteCompletarNombre")))
            xml.Append(Nodo("PendienteCompletarCorreoElectronico", Texto(p, "PendienteCompletarCorreoElectronico")) & "</Identificacion_Presentante>" & vbLf)
        Next
        xml.Append("  </Lista_Identificacion_Presentante>" & vbLf & "</RENTERIX-Respuesta-Solicitud>")
        Return xml.ToString()
    End Function

    Private Function SelloTiempo(ByVal Formulario As Specialized.NameValueCollection) As String
        Dim idTramite As String = Formulario("idTramite")
        If Vacio(idTramite) OrElse Vacio(Formulario("hash")) OrElse Vacio(Formulario("algoritmo")) Then
            Throw New cRechazo(400, "25: Faltan parámetros")
        End If
        If Not _tramites.Contains(idTramite) Then Throw New cRechazo(400, "20: Trámite no solicitado")

        Dim ahora As DateTime = DateTime.Now
        Dim sello As New XmlDocument
        Dim raiz As XmlElement = sello.CreateElement("SelloTiempo")
        raiz.SetAttribute("Id_Tramite", idTramite)
        raiz.SetAttribute("Fecha", ahora.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
        raiz.SetAttribute("Hora", ahora.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        raiz.SetAttribute("Algoritmo", Formulario("algoritmo"))
        raiz.SetAttribute("Hash", Formulario("hash"))
        _sellos(idTramite) = raiz.OuterXml.Replace(" />", "/>")
        _detalle = idTramite & " " & Formulario("hash")
        Return _sellos(idTramite)
    End Function

    Private Function EnviarTramite(ByVal Peticion As HttpListenerRequest) As String
        If _fallarEnvios > 0 Then
            _fallarEnvios -= 1
            Throw New cRechazo(503, "Servicio no disponible")
        End If

        Dim campos As New Dictionary(Of String, String)
        Dim zip As Byte() = LeerMultipart(Peticion, campos)
        For Each campo As String In {"idTramite", "codAccesoNif", "tipoRegistro", "codigoRegistro", "ip"}
            If Not campos.ContainsKey(campo) OrElse Vacio(campos(campo)) Then Throw New cRechazo(400, "25: Faltan parámetros (" & campo & ")")
        Next
        If zip Is Nothing Then Throw New cRechazo(400, "25: Faltan parámetros (zip)")

        Dim idTramite As String = campos("idTramite")
        If Not _tramites.Contains(idTramite) Then Throw New cRechazo(400, "20: Trámite no solicitado")
        If _registrados.Contains(idTramite) Then Throw New cRechazo(409, kYaEnviado)
        If Not Presentantes().Any(Function(p) Texto(p, "COD_ACCESONIF") = campos("codAccesoNif")) Then
            Throw New cRechazo(400, "21: El codAccesoNif no es de ningún presentante")
        End If
        Dim dpr As XmlDocument = LeerDPR(zip, idTramite)
        If dpr Is Nothing Then Throw New cRechazo(400, "22: El zip no contiene el DPR del trámite")
        Dim motivo As String = ComprobarFirmas(dpr)
        If motivo <> "" Then Throw New cRechazo(400, "23: Firma no válida (" & motivo & ")")
        If Not ComprobarSello(dpr, idTramite) Then Throw New cRechazo(400, "24: Sello de tiempo no válido")

        _registrados.Add(idTramite)
        _numeroEntrada += 1
        Dim ahora As DateTime = DateTime.Now
        Dim acuse As String = String.Format("<?xml version=""1.0"" encoding=""ISO-8859-1""?><RENTERIX-Acuse-Entrada Id_Tramite=""{0}"" Fecha=""{1}"" Hora=""{2}""><NumEntradaMercantil><Libro>1</Libro><Anyo>{3}</Anyo><Numero>{4}</Numero></NumEntradaMercantil></RENTERIX-Acuse-Entrada>",
                                            idTramite, ahora.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), ahora.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture), ahora.Year, _numeroEntrada)
        _detalle = idTramite & " registrado: Libro 1, Anyo " & ahora.Year & ", Numero " & _numeroEntrada
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<RENTERIX-NE Id_Tramite=""" & idTramite & """>" & vbLf &
            "  " & Nodo("Codigo_Registro", campos("codigoRegistro")) & vbLf &
            "  " & Nodo("Contenido", Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(acuse))) & vbLf & "</RENTERIX-NE>"
    End Function

    ''' <summary>
    ''' Splits a multipart/form-data body: text fields into Campos, and returns the bytes of the
    ''' file part "zip" (Nothing when absent). Header lines may end in CRLF or LF.
    ''' </summary>
    Private Function LeerMultipart(ByVal Peticion As HttpListenerRequest, ByVal Campos As Dictionary(Of String, String)) As Byte()
        Dim posLimite As Integer = Peticion.ContentType.IndexOf("boundary=")
        If posLimite < 0 Then Throw New cRechazo(400, "25: Faltan parámetros (multipart)")
        Dim limite As Byte() = Encoding.ASCII.GetBytes("--" & Peticion.ContentType.Substring(posLimite + 9).Trim(""""c))
        Dim cuerpo As Byte()
        Using ms As New MemoryStream
            Peticion.InputStream.CopyTo(ms)
            cuerpo = ms.ToArray()
        End Using

        Dim zip As Byte() = Nothing
        Dim inicio As Integer = Buscar(cuerpo, limite, 0)
        Do While inicio >= 0
            inicio += limite.Length
            Dim fin As Integer = Buscar(cuerpo, limite, inicio)
            If fin < 0 Then Exit Do
            Dim finCabecera As Integer = Buscar(cuerpo, New Byte() {13, 10, 13, 10}, inicio, fin)
            Dim saltoCabecera As Integer = 4
            Dim finLf As Integer = Buscar(cuerpo, New Byte() {10, 10}, inicio, fin)
            If finLf >= 0 AndAlso (finCabecera < 0 OrElse finLf < finCabecera) Then finCabecera = finLf : saltoCabecera = 2
            If finCabecera >= 0 Then
                Dim cabecera As String = Utf8.GetString(cuerpo, inicio, finCabecera - inicio)
                Dim nombre As String = RegularExpressions.Regex.Match(cabecera, "name=""([^""]*)""").Groups(1).Value
                Dim desde As Integer = finCabecera + saltoCabecera
                Dim hasta As Integer = fin
                If hasta > desde AndAlso cuerpo(hasta - 1) = 10 Then hasta -= 1
                If hasta > desde AndAlso cuerpo(hasta - 1) = 13 Then hasta -= 1
                If cabecera.Contains("filename=") Then
                    If nombre = "zip" Then
                        zip = New Byte(hasta - desde - 1) {}
                        Array.Copy(cuerpo, desde, zip, 0, zip.Length)
                    End If
                Else
                    Campos(nombre) = Utf8.GetString(cuerpo, desde, hasta - desde)
                End If
            End If
            inicio = fin
        Loop
        Return zip
    End Function

    Private Function Buscar(ByVal Datos As Byte(), ByVal Patron As Byte(), ByVal Desde As Integer, Optional ByVal Hasta As Integer = -1) As Integer
        If Hasta < 0 Then Hasta = Datos.Length
        Dim i As Integer = Array.IndexOf(Datos, Patron(0), Desde)
        Do While i >= 0 AndAlso i + Patron.Length <= Hasta
            Dim j As Integer = 1
            Do While j < Patron.Length AndAlso Datos(i + j) = Patron(j)
                j += 1
            Loop
            If j = Patron.Length Then Return i
            i = Array.IndexOf(Datos, Patron(0), i + 1)
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' The zip's XML entry whose root is RENTERIX-DPR for this tramite, or Nothing.
    ''' </summary>
    Private Function LeerDPR(ByVal Zip As Byte(), ByVal IdTramite As String) As XmlDocument
        Try
            Using archivo As New ZipArchive(New MemoryStream(Zip), ZipArchiveMode.Read)
                For Each entrada As ZipArchiveEntry In archivo.Entries
                    Dim dpr As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
                    Try
                        Using flujo As Stream = entrada.Open()
                            dpr.Load(flujo)
                        End Using
                    Catch ex As XmlException
                        Continue For
                    End Try
                    If dpr.DocumentElement.Name = "RENTERIX-DPR" AndAlso Texto(dpr, "/RENTERIX-DPR/Datos/Id_Tramite") = IdTramite Then Return dpr
                Next
            End Using
        Catch ex As InvalidDataException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the enveloped XML signature over the whole DPR and the detached CMS signature of
    ''' every file (required in documents marked S). Returns "" when valid, else what failed.
    ''' </summary>
    Private Function ComprobarFirmas(ByVal Dpr As XmlDocument) As String
        Try
            Dim nodos As XmlNodeList = Dpr.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
            If nodos.Count <> 1 Then Return "Signature"
            Dim firmado As New SignedXml(Dpr)
            firmado.LoadXml(CType(nodos(0), XmlElement))
            If Not firmado.SignedInfo.References.Cast(Of Reference)().Any(Function(r) r.Uri = "") Then Return "Signature sin referencia al DPR"
            If Not firmado.CheckSignature() Then Return "Signature"
        Catch ex As Exception
            Return "Signature: " & ex.Message
        End Try

        For Each documento As XmlElement In Dpr.SelectNodes("/RENTERIX-DPR/Documentos/Documento")
            For Each fichero As XmlElement In documento.SelectNodes("Fichero")
                Dim firma As String = Texto(fichero, "Firma")
                If firma = "" Then
                    If documento.GetAttribute("Firma_Electronica") = "S" Then Return "sin firma " & fichero.GetAttribute("Nombre")
                    Continue For
                End If
                Try
                    Dim cms As New SignedCms(New ContentInfo(Convert.FromBase64String(Texto(fichero, "Contenido"))), True)
                    cms.Decode(Convert.FromBase64String(firma))
                    cms.CheckSignature(True)
                Catch ex As Exception
                    Return fichero.GetAttribute("Nombre") & ": " & ex.Message
                End Try
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The DPR's SelloTiempo must carry the attributes of the token issued for the tramite, and
    ''' its Hash must be the SHA-256 of every file's bytes, concatenated in DPR order.
    ''' </summary>
    Private Function ComprobarSello(ByVal Dpr As XmlDocument, ByVal IdTramite As String) As Boolean
        If Not _sellos.ContainsKey(IdTramite) Then Return False
        Dim sello As XmlElement = TryCast(Dpr.SelectSingleNode("/RENTERIX-DPR/Sello_Tiempo/SelloTiempo"), XmlElement)
        If sello Is Nothing Then Return False
        Dim emitido As New XmlDocument
        emitido.LoadXml(_sellos(IdTramite))
        For Each atributo As XmlAttribute In emitido.DocumentElement.Attributes
            If sello.GetAttribute(atributo.Name) <> atributo.Value Then Return False
        Next

        Using ficheros As New MemoryStream, sha As SHA256 = SHA256.Create()
            For Each contenido As XmlElement In Dpr.SelectNodes("/RENTERIX-DPR/Documentos/Documento/Fichero/Contenido")
                Dim bytes As Byte() = Convert.FromBase64String(contenido.InnerText)
                ficheros.Write(bytes, 0, bytes.Length)
            Next
            Return Convert.ToBase64String(sha.ComputeHash(ficheros.ToArray())) = sello.GetAttribute("Hash")
        End Using
    End Function

    Private Function ConfiguracionErrores() As String
        Dim xml As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<Configuracion>" & vbLf)
        For Each codigo As String In _aplicaciones
            Try
                XmlConvert.VerifyName(codigo)
            Catch ex As XmlException
                Continue For
            End Try
            xml.Append("  <" & codigo & "><ReportarErrores>false</ReportarErrores><ReenvioActivo>true</ReenvioActivo>" &
                       "<ErroresHttpReintentables><Codigo>503</Codigo></ErroresHttpReintentables>" &
                       "<ErroreseDocReintentables><Codigo>30</Codigo></ErroreseDocReintentables></" & codigo & ">" & vbLf)
        Next
        _detalle = String.Join(", ", _aplicaciones)
        Return xml.Append("</Configuracion>").ToString()
    End Function

End Module
