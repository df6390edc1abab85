Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>
''' Arranca el servicio sustituto (stubs/ServicioRegistro, copiado junto a las pruebas) en un
''' puerto libre e instala un certificado de prueba; lo comparten las pruebas de este fichero.
''' </summary>
Public Class cServicioEnMarcha
    Implements IDisposable

    ''' <summary>
    ''' The stub's base address, built from the free port; tests append paths such as
    ''' /configuracion-errores and /control/fallar-envios to it.
    ''' </summary>
    Public ReadOnly Property Url As String
    ''' <summary>
    ''' The certificate installed for this fixture; Responder picks it by thumbprint in the
    ''' certificate dialog.
    ''' </summary>
    Public ReadOnly Property Certificado As X509Certificate2
    Private ReadOnly _proceso As Process
    ''' <summary>
    ''' Collects the stub's standard output. The process output event writes to it from another
    ''' thread and Registro reads it, so both sides lock on it.
    ''' </summary>
    Private ReadOnly _salida As New Text.StringBuilder

    Public Sub New()
        ' The port is found free here and handed to the stub on its command line.
        Dim puerto As Integer = ServicioTests.PuertoLibre()
        ' CodeBase is a URI, so Uri.LocalPath turns it into a file path; the stub executable must
        ' sit in the test assembly's folder.
        Dim carpetaPruebas As String = Path.GetDirectoryName(New Uri(GetType(cServicioEnMarcha).Assembly.CodeBase).LocalPath)
        Dim exe As String = Path.Combine(carpetaPruebas, "ServicioRegistro.exe")
        If Not File.Exists(exe) Then Throw New FileNotFoundException("Falta el servicio sustituto", exe)
        ' Runs the stub under mono with the quoted executable path and the port as arguments;
        ' standard output is redirected so it can be captured.
        _proceso = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & exe & """ " & puerto) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler _proceso.OutputDataReceived, Sub(s, e)
                                                    SyncLock _salida
                                                        _salida.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        _proceso.Start()
        ' Asynchronous reading can only begin after Start; from then on each output line reaches
        ' the handler above.
        _proceso.BeginOutputReadLine()
        Url = "http://127.0.0.1:" & puerto
        ' Polls the configuration endpoint up to 100 times, 100 ms apart (about 10 seconds in
        ' all), until the stub answers. A WebException means it is not listening yet. If every
        ' attempt fails, the constructor still goes on and the tests fail later.
        For intento As Integer = 1 To 100
            Try
                Using cliente As New WebClient
                    cliente.DownloadString(Url & "/configuracion-errores")
                End Using
                Exit For
            Catch ex As WebException
                Thread.Sleep(100)
            End Try
        Next
        ' Putting the port in the subject gives each fixture run a distinctly named certificate.
        Certificado = InstalarCertificado("Servicio Pruebas " & puerto)
    End Sub

    ''' <summary>
    ''' A snapshot of everything the stub has printed so far; tests attach it to assertion messages
    ''' and search it for registration lines.
    ''' </summary>
    Public ReadOnly Property Registro As String
        Get
            SyncLock _salida
                Return _salida.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the stub only if it is still running, then releases the Process object.
        If Not _proceso.HasExited Then _proceso.Kill()
        _proceso.Dispose()
    End Sub
End Class

''' <summary>
''' Las cuatro llamadas públicas de extremo a extremo contra el servicio sustituto, con los
''' diálogos respondidos desde otro hilo, y la clasificación de un envío fallido de
''' cComunicaciones.
''' </summary>
Public Class ServicioTests
    Implements IClassFixture(Of cServicioEnMarcha)

    ''' <summary>
    ''' xUnit creates one cServicioEnMarcha for the whole class through IClassFixture, so every test
    ''' here shares the same stub and certificate.
    ''' </summary>
    Private ReadOnly _servicio As cServicioEnMarcha

    Public Sub New(ByVal Servicio As cServicioEnMarcha)
        _servicio = Servicio
    End Sub

    Public Shared Function PuertoLibre() As Integer
        ' Binding to port 0 lets the operating system choose a free port; the listener stops at
        ' once so that number can be handed to another listener.
        Dim oyente As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        Dim puerto As Integer = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
        Return puerto
    End Function

    ''' <summary>
    ''' Runs Flujo on an STA thread and, while it lasts, answers from here every form it opens:
    ''' Responder gets each new form (seen open on two passes) on the form's own thread.
    ''' </summary>
    Private Shared Sub ConDialogos(ByVal Flujo As Action, ByVal Responder As Action(Of Form))
        ' Holds an exception thrown by Flujo on the worker thread, so it can be rethrown on the
        ' test thread once the thread ends.
        Dim fallo As Exception = Nothing
        Dim hilo As New Thread(Sub()
                                   Try
                                       Flujo()
                                   Catch ex As Exception
                                       fallo = ex
                                   End Try
                               End Sub)
        ' WinForms dialogs need a single-threaded apartment, so the flow runs on its own STA
        ' thread and not on the runner's.
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
        Dim vistos As New List(Of Form), respondidos As New List(Of Form)
        Dim limite As DateTime = DateTime.Now.AddMinutes(3)
        ' Join(300) both waits for the flow and paces the scan: each time it returns False after
        ' 300 ms, the open forms are checked again.
        Do Until hilo.Join(300)
            Dim abiertos As New List(Of Form)
            ' OpenForms can change while the flow thread opens or closes forms; a failed snapshot
            ' is dropped and the next pass tries again.
            Try
                For i As Integer = 0 To Application.OpenForms.Count - 1
                    abiertos.Add(Application.OpenForms(i))
                Next
            Catch ex As Exception
            End Try
            If DateTime.Now > limite Then
                ' Closed, so that the flow ends and the next test finds no modal form
                abiertos.Where(Function(x) x.IsHandleCreated).ToList().ForEach(Sub(x) x.BeginInvoke(New Action(AddressOf x.Close)))
                ' Assert.Fail throws, so the loop ends here with the names of the form types still
                ' open.
                Assert.Fail("El flujo no ha terminado en 3 minutos; abiertos: " & String.Join(", ", abiertos.Select(Function(x) x.GetType().Name)))
            End If
            For Each formulario As Form In abiertos
                ' Skips forms already answered and forms not yet shown, since BeginInvoke needs a
                ' created handle.
                If respondidos.Contains(formulario) OrElse Not formulario.IsHandleCreated OrElse Not formulario.Visible Then Continue For
                ' A form is answered only on the second pass that finds it visible, which gives it
                ' at least one interval to finish loading. For example, it is seen at 300 ms and
                ' answered at 600 ms.
                If Not vistos.Contains(formulario) Then
                    vistos.Add(formulario)
                Else
                    respondidos.Add(formulario)
                    ' Responder runs on the form's own thread through BeginInvoke; adding the form
                    ' to respondidos first keeps it from being answered twice.
                    formulario.BeginInvoke(Sub() Responder(formulario))
                End If
            Next
        Loop
        ' The flow's exception becomes the inner exception, so the test fails with its original
        ' stack.
        If fallo IsNot Nothing Then Throw New Exception("El flujo lanzó una excepción", fallo)
    End Sub

    ''' <summary>
    ''' Picks the fixture's certificate and accepts; accepts the confirmation; answers No to a
    ''' Yes/No message box (the retry prompt) and OK to any other.
    ''' </summary>
    Private Sub Responder(ByVal Formulario As Form)
        ' Controles walks nested containers, so buttons inside panels are found as well.
        Dim botones As IEnumerable(Of Button) = Controles(Formulario).OfType(Of Button)()
        Select Case Formulario.GetType().Name
            Case "frmSeleccionCertificados"
                ' Find with True searches child controls too. Each item's Tag holds an
                ' X509Certificate2, and only the item whose thumbprint matches the fixture's
                ' certificate stays selected.
                For Each elemento As ListViewItem In CType(Formulario.Controls.Find("lvCertificadoMensaje", True)(0), ListView).Items
                    elemento.Selected = CType(elemento.Tag, X509Certificate2).Thumbprint = _servicio.Certificado.Thumbprint
                Next
                botones.First(Function(b) b.Name = "btnAceptar").PerformClick()
            Case "frmConfirmarEnvio"
                botones.First(Function(b) b.Name = "btnAceptar").PerformClick()
            Case "MessageBoxForm"
                ' The Replace strips the ampersand mnemonic from button text. A box without a No
                ' button gets its first button clicked. Call is needed because a statement cannot
                ' begin with an If(...) expression.
                Call If(botones.FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No"), botones.First()).PerformClick()
        End Select
    End Sub

    Private Shared Function Controles(ByVal Padre As Control) As IEnumerable(Of Control)
        ' Depth-first: each child control is followed by all of its descendants, found
        ' recursively.
        Return Padre.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controles(c)))
    End Function

    Private Shared Function Resumen(ByVal Xml As String, ByVal Nodo As String) As String
        Dim documento As New Xml.XmlDocument
        documento.LoadXml(Xml)
        ' Reads one child of the RalvaRia-Respuesta root. If the node is missing, SelectSingleNode
        ' returns Nothing and InnerText throws.
        Return documento.SelectSingleNode("RalvaRia-Respuesta/" & Nodo).InnerText
    End Function

    <Fact>
    Public Sub FirmaEnvioDesarrollo_DosDocumentos_RegistraYDejaNEAcuseYZip()
        Dim carpeta As String = CarpetaTemporal()
        Dim eDoc As String = EscribireDoc(carpeta)
        Dim codigo As RalvaRia.FirmaEnvio.eCodigoRespuesta, xml As String = ""
        Dim llamada As New RalvaRia.FirmaEnvio
        ' The call runs inside ConDialogos because it opens the certificate and confirmation
        ' dialogs. The base address here ends in a slash; the reenvío test passes it without one.
        ConDialogos(Sub() llamada.FirmaEnvioDesarrollo("PRUEBA", "1.0", "ENVIO", eDoc, False, codigo, xml, "", _servicio.Url & "/", "", _servicio.Url & "/configuracion-errores", ""), AddressOf Responder)

        ' The response XML plus the stub's log form the failure message, so a failed run shows
        ' both.
        Assert.True(codigo = RalvaRia.FirmaEnvio.eCodigoRespuesta.Correcta, xml & _servicio.Registro)
        Assert.Equal("eDoc_NE.xml", Resumen(xml, "NombreFicheroNE"))
        Assert.Equal("eDoc_AcuseEntrada.pdf", Resumen(xml, "NombreFicheroAcuseEntrada"))
        Assert.Equal("eDoc_DPR.zip", Resumen(xml, "NombreFicheroDPRZip"))
        Dim idTramite As String = Resumen(xml, "Id_Tramite")
        ' The NE file written next to the eDoc must carry the same Id_Tramite that the summary
        ' reports.
        Assert.Contains("<RENTERIX-NE Id_Tramite=""" & idTramite & """>", File.ReadAllText(Path.Combine(carpeta, "eDoc_NE.xml")))
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(carpeta, "eDoc_AcuseEntrada.pdf")))
        Assert.True(File.Exists(Path.Combine(carpeta, "eDoc_DPR.zip")))
        Assert.True(File.Exists(Path.Combine(carpeta, "Desarrollo.LOG")))
        ' The stub logs "<Id_Tramite> registrado" once it accepts the trámite.
        Assert.Contains(idTramite & " registrado", _servicio.Registro)

        ' La misma instancia con un eDoc que no existe: el resumen no nombra nada del envío anterior
        llamada.FirmaEnvio("PRUEBA", "1.0", "ENVIO", Path.Combine(carpeta, "falta.xml"), False, codigo, xml)
        Assert.Equal(RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorParametrosEntrada, codigo)
        ' Each node must exist, because Resumen would throw otherwise, and each must be empty.
        Assert.Equal({"", "", "", ""}, {"Id_Tramite", "NombreFicheroDPRZip", "NombreFicheroNE", "NombreFicheroAcuseEntrada"}.Select(Function(n) Resumen(xml, n)))
    End Sub

    <Fact>
    Public Sub ReenvioDesarrollo_DelZipQueDejoUn503_Registra_YOtraVezDaYaEnviado()
        Using cliente As New WebClient
            ' Tells the stub to fail the next n=1 sends, so the first send below fails while the
            ' reenvío after it succeeds.
            cliente.UploadString(_servicio.Url & "/control/fallar-envios?n=1", "")
        End Using
        Dim carpeta As String = CarpetaTemporal()
        Dim eDoc As String = EscribireDoc(carpeta)
        Dim codigo As RalvaRia.FirmaEnvio.eCodigoRespuesta, xml As String = ""
        ' The base address goes without a trailing slash here.
        ConDialogos(Sub() Call New RalvaRia.FirmaEnvio().FirmaEnvioDesarrollo("PRUEBA", "1.0", "ENVIO", eDoc, False, codigo, xml, "", _servicio.Url, "", _servicio.Url & "/configuracion-errores", ""), AddressOf Responder)
        Assert.True(codigo = RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorEnviarTramite, xml & _servicio.Registro)
        ' The failed send is marked retryable and names no acuse; the summary still carries the
        ' zip name and confirmed presenter data that the reenvío below needs.
        Assert.Equal("True", Resumen(xml, "EnvioReintentable"))
        Assert.Equal("", Resumen(xml, "NombreFicheroAcuseEntrada"))

        Dim zip As String = Path.Combine(carpeta, Resumen(xml, "NombreFicheroDPRZip"))
        Dim acceso As String = Resumen(xml, "CodAccesoNif"), nombre As String = Resumen(xml, "PresentanteNombreConfirmado")
        Dim apellidos As String = Resumen(xml, "PresentanteApellidosConfirmados"), correo As String = Resumen(xml, "PresentanteCorreoElectronicoConfirmado")
        Assert.Equal({"A1B2C3", "Ana", "García López", "ana@example.com"}, {acceso, nombre, apellidos, correo})
        ' Kept in a lambda so the same reenvío can run twice with identical arguments; codigo and
        ' xml are overwritten each time.
        Dim Reenviar = Sub() ConDialogos(Sub() Call New RalvaRia.FirmaEnvio().ReenvioDesarrollo("PRUEBA", zip, acceso, nombre, apellidos, correo, codigo, xml, "", _servicio.Url, "", _servicio.Url & "/configuracion-errores", ""), AddressOf Responder)
        Reenviar()
        Assert.True(codigo = RalvaRia.FirmaEnvio.eCodigoRespuesta.Correcta, xml & _servicio.Registro)
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(carpeta, "eDoc_AcuseEntrada.pdf")))

        ' Re-sending a trámite that is already registered gives ErrorEnvioTramiteCorrectoSinNE
        ' rather than Correcta.
        Reenviar()
        Assert.Equal(RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorEnvioTramiteCorrectoSinNE, codigo)

        ' Sin URL base (Nothing) sigue hasta Reenvio, que rechaza el zip que no existe
        Call New RalvaRia.FirmaEnvio().ReenvioDesarrollo("PRUEBA", Path.Combine(carpeta, "falta.zip"), acceso, nombre, apellidos, correo, codigo, xml, "", Nothing, "", "", "")
        Assert.Equal(RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorReenvio, codigo)
        ' ErrorReenvio appears as code "17" in the response XML.
        Assert.Equal("17", Resumen(xml, "CodigoRespuesta"))
    End Sub

    <Fact>
    Public Sub EnviarTramite_ClasificaLosFallosYLaRespuestaDeYaEnviado()
        CargarGlobales()
        ' One status code and body for each POST, shared with the listener thread; any other
        ' method gets the configuration XML below.
        Dim respuestas As New Queue(Of KeyValuePair(Of Integer, String))
        Dim puerto As Integer = PuertoLibre()
        ' A local HttpListener replaces the stub so the test can choose each answer exactly.
        Dim oyente As New HttpListener
        oyente.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
        oyente.Start()
        Dim hilo As New Thread(
            Sub()
                Try
                    Do
                        Dim contexto As HttpListenerContext = oyente.GetContext()
                        ' The uploaded body is read to the end and discarded before the answer is
                        ' written.
                        contexto.Request.InputStream.CopyTo(Stream.Null)
                        ' Default answer: configuration for PRUEBA with reenvío active, HTTP 503
                        ' retryable and eDoc error code 30 retryable.
                        Dim respuesta As New KeyValuePair(Of Integer, String)(200, "<Configuracion><PRUEBA><ReenvioActivo>true</ReenvioActivo><ErroresHttpReintentables><Codigo>503</Codigo></ErroresHttpReintentables><ErroreseDocReintentables><Codigo>30</Codigo></ErroreseDocReintentables></PRUEBA></Configuracion>")
                        ' Each POST takes the next queued answer; on an empty queue Dequeue
                        ' throws, and the catch below ends the thread.
                        If contexto.Request.HttpMethod = "POST" Then respuesta = respuestas.Dequeue()
                        Dim datos As Byte() = Text.Encoding.UTF8.GetBytes(respuesta.Value)
                        contexto.Response.StatusCode = respuesta.Key
                        contexto.Response.ContentType = "text/plain; charset=utf-8"
                        contexto.Response.OutputStream.Write(datos, 0, datos.Length)
                        contexto.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        ' The thread is a background thread, and GetContext throws once the listener is closed in
        ' Finally, which ends the loop.
        hilo.Start()

        Try
            ' Points both the base address and the reenvío configuration of cComunicaciones at the
            ' local listener.
            MGeneral.Configuracion.Desarrollo.ForzarUrlBase = "http://127.0.0.1:" & puerto
            MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio = "http://127.0.0.1:" & puerto & "/configuracion-errores"
            Dim carpeta As String = CarpetaTemporal()
            Dim certificado As X509Certificate2 = CrearCertificado("Clasificacion", carpeta)
            Dim zip As String = Path.Combine(carpeta, "x_DPR.zip")
            ' The zip's bytes are arbitrary, because the listener discards every body.
            File.WriteAllBytes(zip, New Byte() {1, 2, 3})

            ' Each case holds a status, a body and the expected retry class. A body starting with
            ' 30 matches the retryable eDoc code and 22 does not; 503 is a retryable HTTP code;
            ' 500 matches neither list and is expected as NoActivo.
            Dim casos As New List(Of Tuple(Of Integer, String, RalvaRia.FirmaEnvio.eEnvioReintentable)) From {
                Tuple.Create(400, "30: Registro temporalmente no disponible", RalvaRia.FirmaEnvio.eEnvioReintentable.Reintentable),
                Tuple.Create(400, "22: El zip no contiene el DPR del trámite", RalvaRia.FirmaEnvio.eEnvioReintentable.NoReintentable),
                Tuple.Create(503, "Servicio no disponible", RalvaRia.FirmaEnvio.eEnvioReintentable.Reintentable),
                Tuple.Create(500, "Error interno", RalvaRia.FirmaEnvio.eEnvioReintentable.NoActivo)}
            For Each caso In casos
                respuestas.Enqueue(New KeyValuePair(Of Integer, String)(caso.Item1, caso.Item2))
                ' ne starts non-empty, so the test proves EnviarTramite clears it on failure.
                Dim ne As String = "previo", completado As Boolean, reintentable As RalvaRia.FirmaEnvio.eEnvioReintentable
                Using comunicaciones As New cComunicaciones(certificado)
                    Assert.False(comunicaciones.EnviarTramite("PRUEBA", "T1", "A1B2C3", "M", "28", zip, "", "", "", "", "", Nothing, ne, completado, reintentable), caso.Item2)
                    Assert.Equal(cComunicaciones.eCodigoRespuesta.ExcepcionWeb, comunicaciones.CodigoRespuesta)
                    ' The description carries the HTTP status followed by a hyphen, for example
                    ' "503-".
                    Assert.Contains(caso.Item1 & "-", comunicaciones.DescripcionError)
                    Assert.Contains(caso.Item2.Replace("'", "&apos;"), comunicaciones.DescripcionError)
                End Using
                ' completado is True even though the send failed.
                Assert.True(completado)
                Assert.Equal(caso.Item3, reintentable)
                Assert.Equal("", ne)
            Next

            ' A 409 whose body says the send already succeeded is treated as success without an
            ' NE.
            respuestas.Enqueue(New KeyValuePair(Of Integer, String)(409, "El envío que está intentando realizar ya se llevó a cabo con éxito"))
            Using comunicaciones As New cComunicaciones(certificado)
                Dim ne As String = "previo", completado As Boolean, reintentable As RalvaRia.FirmaEnvio.eEnvioReintentable
                Assert.True(comunicaciones.EnviarTramite("PRUEBA", "T1", "A1B2C3", "M", "28", zip, "", "", "", "", "", Nothing, ne, completado, reintentable))
                Assert.Equal(cComunicaciones.eCodigoRespuesta.Correcto, comunicaciones.CodigoRespuesta)
                Assert.Equal("", ne)
                Assert.True(completado)
            End Using
        Finally
            oyente.Close()
        End Try
    End Sub

End Class
