Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>
''' cTramite y los diálogos de selección de certificados y de confirmación, abiertos de verdad.
''' </summary>
Public Class TramiteTests

    ''' <summary>
    ''' Builds one Identificacion_Presentante node from five values in order: access code, Nif,
    ''' name, personality type and the S/N pending-email flag. PendienteCompletarNombre is always S.
    ''' </summary>
    Private Shared Function Presentante(ParamArray v() As String) As String
        Return String.Format("<Identificacion_Presentante><COD_ACCESONIF>{0}</COD_ACCESONIF><Nif>{1}</Nif><NombreYApellidos>{2}</NombreYApellidos><Tipo_Personalidad>{3}</Tipo_Personalidad>" &
            "<PendienteCompletarNombre>S</PendienteCompletarNombre><PendienteCompletarCorreoElectronico>{4}</PendienteCompletarCorreoElectronico></Identificacion_Presentante>", v)
    End Function

    ''' <summary>
    ''' Two presenters: index 0 has pending email N, index 1 has S.
    ''' </summary>
    Private ReadOnly kRespuesta As String = "<RENTERIX-Respuesta-Solicitud><Id_Tramite>T20261215000001</Id_Tramite><Lista_Identificacion_Presentante>" &
        Presentante("A1B2C3", "12345678Z", "Ana García López", "1", "N") & Presentante("Z9", "B12345678", "Gestoría SL", "2", "S") & "</Lista_Identificacion_Presentante></RENTERIX-Respuesta-Solicitud>"

    <Fact>
    Public Sub CargareDocRespuestaSolicitud_LeePresentantesYFallaSinIdTramiteOSinLista()
        CargarGlobales()
        Dim caderror As String = String.Empty
        Assert.True(Tramite.CargareDocRespuestaSolicitud(kRespuesta, caderror), caderror)
        Assert.Equal("T20261215000001", Tramite.Id_Tramite)
        Dim p As ceDocIdentificacionPresentante = Tramite.Lista_Identificacion_Presentante(1)
        ' The S flags read back as True, so CStr gives "True".
        Assert.Equal({"Z9", "B12345678", "Gestoría SL", "2", "True", "True"}, {p.COD_ACCESONIF, p.Nif, p.NombreYApellidos, p.Tipo_Personalidad, CStr(p.PendienteCompletarNombre), CStr(p.PendienteCompletarCorreoElectronico)})
        Assert.False(Tramite.Lista_Identificacion_Presentante(0).PendienteCompletarCorreoElectronico)

        ' Without Id_Tramite the load fails, and the message names that node.
        Assert.False(Tramite.CargareDocRespuestaSolicitud(kRespuesta.Replace("<Id_Tramite>T20261215000001</Id_Tramite>", ""), caderror))
        Assert.Equal("No existe el nodo Id_Tramite.", caderror)
        ' An empty presenter list also fails, and the message names Identificacion_Presentante.
        Assert.False(Tramite.CargareDocRespuestaSolicitud("<R><Id_Tramite>T2</Id_Tramite><Lista_Identificacion_Presentante/></R>", caderror))
        Assert.Contains("Identificacion_Presentante", caderror)
    End Sub

    <Fact>
    Public Sub AsignaFicherosSalida_NombresJuntoAleDocYJuntoAlZipDeReenvio()
        CargarGlobales()
        Dim carpeta As String = CarpetaTemporal()
        Dim caderror As String = String.Empty
        Dim en As Func(Of String, String) = Function(x) Path.Combine(carpeta, x)
        Tramite.ParametrosEntrada.PathFicheroeDoc = en("Escritura.xml")
        ' Output names come from the eDoc's base name plus _DPR.xml, _DPR.zip, _NE.xml and
        ' _AcuseEntrada.pdf, all in the eDoc's folder, which also becomes PathFicheros. For
        ' example, Escritura.xml gives Escritura_DPR.zip.
        Assert.True(Tramite.AsignaFicherosSalida(caderror), caderror)
        Assert.Equal(carpeta, Tramite.ParametrosEntrada.PathFicheros)
        Assert.Equal({en("Escritura_DPR.xml"), en("Escritura_DPR.zip"), en("Escritura_NE.xml"), en("Escritura_AcuseEntrada.pdf")},
                     {Tramite.PathFicheroDPR, Tramite.PathFicheroZip, Tramite.PathFicheroNE, Tramite.PathFicheroAcuseEntrada})

        CargarGlobales()
        ' For reenvío the base is the zip name without its _DPR suffix, so Otra_DPR.zip gives
        ' Otra_NE.xml and Otra_AcuseEntrada.pdf in the same folder.
        Assert.True(Tramite.AsignaFicherosSalidaReenvio(en("Otra_DPR.zip"), caderror), caderror)
        Assert.Equal({en("Otra_DPR.zip"), en("Otra_DPR.xml"), en("Otra_NE.xml"), en("Otra_AcuseEntrada.pdf")},
                     {Tramite.PathFicheroZip, Tramite.PathFicheroDPR, Tramite.PathFicheroNE, Tramite.PathFicheroAcuseEntrada})
    End Sub

    <Fact>
    Public Sub AsignaRespuesta_TamanioSuperadoLlevaLosMegasYElDetalleTrasDosPuntos()
        CargarGlobales()
        ' The two numbers are sizes in MB, shown as the actual size (60) then the maximum (50).
        Tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.ErrorTamanioMaximoSuperado, String.Empty, 60, 50)
        Assert.Equal(FirmaEnvio.eCodigoRespuesta.ErrorTamanioMaximoSuperado, Tramite.CodigoRespuesta)
        Assert.Equal("El tamaño del envío (60 MB) supera el máximo permitido (50 MB)", Tramite.DescripcionRespuesta)
        ' The detail string follows the resource text after a colon and a space.
        Tramite.AsignaRespuesta(FirmaEnvio.eCodigoRespuesta.ErrorEnviarTramite, "30: no disponible")
        Assert.Equal("Error al enviar el trámite: 30: no disponible", Tramite.DescripcionRespuesta)
    End Sub

    <Fact>
    Public Sub CargarDatosReenvioDelDPR_LeeDatosCertificadoSelloYPresentante()
        CargarGlobales()
        Dim certificado As X509Certificate2 = CrearCertificado("Firmante Reenvio", CarpetaTemporal())
        ' The forced registry code 46 wins over the 28 stored in the DPR, as the assertion below
        ' expects.
        Configuracion.Desarrollo.ForzarCodigoRegistro = "46"
        ' Values the DPR does not hold: the access code ends up on the selected presenter and the
        ' confirmed email on Tramite.
        Tramite.ParametrosReenvio.CodAccesoNIF = "A1B2C3"
        Tramite.ParametrosReenvio.PresentanteCorreoElectronicoConfirmado = "ana@example.com"
        Dim dpr As String = "<RENTERIX-DPR><Datos><Id_Tramite>T7</Id_Tramite><Codigo_Registro>28</Codigo_Registro><Numero_Documento>DOC-1</Numero_Documento>" &
            "<Presentante><Nif>12345678Z</Nif><NombreYApellidos>Ana García</NombreYApellidos><Tipo_Personalidad>1</Tipo_Personalidad></Presentante>" &
            "<Certificado_Mensaje><Nombre>Firmante Reenvio</Nombre><Certificado>" & Convert.ToBase64String(certificado.RawData) & "</Certificado></Certificado_Mensaje>" &
            "</Datos><Sello_Tiempo><SelloTiempo Id_Tramite=""T7"" Fecha=""15/12/2026"" Hora=""17:01:02""/></Sello_Tiempo></RENTERIX-DPR>"
        Dim caderror As String = String.Empty
        Assert.True(Tramite.CargarDatosReenvioDelDPR(dpr, caderror), caderror)
        ' The stamp's Fecha and Hora attributes are joined with a space to form
        ' TimeStampFirmaMensaje.
        Assert.Equal({"T7", "46", "DOC-1", "15/12/2026 17:01:02", "Firmante Reenvio"},
                     {Tramite.Id_Tramite, Tramite.eDocEntrada.Codigo_Registro, Tramite.eDocEntrada.Numero_Documento, Tramite.TimeStampFirmaMensaje, Tramite.CertificadoMensaje.Nombre})
        Assert.Equal(certificado.Thumbprint, Tramite.CertificadoMensaje.Certificate2.Thumbprint)
        Dim presentante As ceDocIdentificacionPresentante = Tramite.Lista_Identificacion_Presentante(Tramite.IndiceListaIdentificacion_Presentante_Seleccionado)
        Assert.Equal({"A1B2C3", "12345678Z", "Ana García"}, {presentante.COD_ACCESONIF, presentante.Nif, presentante.NombreYApellidos})
        Assert.Equal("ana@example.com", Tramite.PresentanteCorreoElectronicoConfirmado)

        ' Renaming Sello_Tiempo makes loading fail, and the message gives the full node path.
        Assert.False(Tramite.CargarDatosReenvioDelDPR(dpr.Replace("<Sello_Tiempo>", "<Otro>").Replace("</Sello_Tiempo>", "</Otro>"), caderror))
        Assert.Equal("No existe el nodo RENTERIX-DPR/Sello_Tiempo.", caderror)
    End Sub

    ' Modal; otro hilo da cada paso por BeginInvoke cuando está la ventana en que actúa. Los pasos
    ' alternan: uno en el formulario (abierto y sin MessageBox) y el siguiente en el MessageBox que
    ' ese abrió; tras el último, el formulario se cierra. Si una ventana no llega en un minuto, la
    ' prueba falla con su nombre y se cierra todo.
    Private Sub Conducir(ByVal Formulario As Form, ByVal ParamArray Pasos() As Action)
        ' Set by the driver thread or by a step on the UI thread; the If(fallo, ...) calls keep
        ' the first failure.
        Dim fallo As String = Nothing
        Dim nombre As String = Formulario.GetType().Name
        Dim hilo As New Thread(
            Sub()
                Try
                    For i As Integer = 0 To Pasos.Length - 1
                        ' Even indexes (0, 2, 4) act on the form, and odd ones act on the
                        ' MessageBox that the previous step opened. So i=1 waits for a MessageBox,
                        ' and i=2 waits until none remains.
                        Dim paso As Action = Pasos(i), numero As Integer = i + 1, enMensaje As Boolean = i Mod 2 = 1
                        If Not Esperar(Function() Formulario.Visible AndAlso HayMensaje(Formulario) = enMensaje, fallo) Then
                            ' For a MessageBox the zero-based i is used, which equals the
                            ' one-based number of the step that opened it.
                            fallo = If(fallo, If(enMensaje, "No apareció el MessageBox del paso " & i & " de " & nombre, nombre & " no quedó libre para el paso " & numero))
                            Exit For
                        End If
                        ' The form is modal on the test thread, so each step runs there through
                        ' BeginInvoke. An exception in a step sets fallo, which makes the next
                        ' Esperar stop.
                        Formulario.BeginInvoke(New Action(Sub()
                                                              Try
                                                                  paso()
                                                              Catch ex As Exception
                                                                  fallo = "El paso " & numero & " de " & nombre & " falló: " & ex.ToString()
                                                              End Try
                                                          End Sub))
                    Next
                    ' After the last step the form must close by itself, for example because
                    ' Aceptar was accepted.
                    If fallo Is Nothing AndAlso Not Esperar(Function() Not Formulario.Visible, fallo) Then fallo = If(fallo, nombre & " sigue abierto tras el último paso")
                Catch ex As Exception
                    fallo = If(fallo, ex.ToString())
                End Try
                ' On failure, every form is closed from the UI thread so that ShowDialog returns
                ' and Join does not hang.
                If fallo IsNot Nothing AndAlso Formulario.Visible Then Formulario.BeginInvoke(New Action(AddressOf CerrarTodos))
            End Sub)
        ' The driver starts only after Shown, so its first wait does not race the dialog's
        ' creation.
        AddHandler Formulario.Shown, Sub() hilo.Start()
        Formulario.ShowDialog()
        ' ShowDialog returns once the form closes; Join then waits for the driver to record its
        ' result.
        hilo.Join()
        Assert.True(fallo Is Nothing, fallo)
    End Sub

    ' Sondea la condición hasta que se cumple (True), hasta un fallo de un paso o durante un minuto.
    Private Function Esperar(ByVal Condicion As Func(Of Boolean), ByRef Fallo As String) As Boolean
        Dim limite As DateTime = DateTime.Now.AddMinutes(1)
        ' Fallo is passed ByRef from the shared variable, so a step failure seen on any pass ends
        ' the wait early.
        Do While Fallo Is Nothing AndAlso DateTime.Now < limite
            Try
                If Condicion() Then Return True
            Catch ex As InvalidOperationException ' OpenForms cambió mientras se leía
            End Try
            Thread.Sleep(50)
        Loop
        Return False
    End Function

    Private Function HayMensaje(ByVal Formulario As Form) As Boolean
        ' Any visible form other than the driven one whose type name contains MessageBox counts as
        ' a message.
        Return Application.OpenForms.Cast(Of Form)().Any(Function(x) x IsNot Formulario AndAlso x.Visible AndAlso x.GetType().Name.Contains("MessageBox"))
    End Function

    Private Sub CerrarTodos()
        ' Newest forms close first, so message boxes close before their owner. ToList takes a
        ' snapshot, because closing changes OpenForms.
        For Each abierto As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            abierto.Close()
        Next
    End Sub

    ' Cierra el MessageBox (en Mono, un Form); True si lo había, y el formulario sigue abierto sin Retorno.
    Private Function CerrarMensaje(ByVal Formulario As Form) As Boolean
        For Each abierto As Form In Application.OpenForms
            If abierto IsNot Formulario AndAlso abierto.GetType().Name.Contains("MessageBox") Then
                abierto.Close()
                ' True marks a rejection: a message was shown, and the form stayed open without
                ' setting Retorno.
                Return Formulario.Visible AndAlso Not RetornoFormulario.Retorno
            End If
        Next
        Return False
    End Function

    Private Sub Seleccionar(ByVal Lista As ListView, ByVal Nombre As String)
        ' Selects every item whose text equals the name, and none if nothing matches.
        Lista.Items.Cast(Of ListViewItem)().Where(Function(x) x.Text = Nombre).ToList().ForEach(Sub(x) x.Selected = True)
    End Sub

    <Fact>
    Public Sub frmSeleccionCertificados_RechazaSinEleccionGuardaLosDosYCancelaSinRetorno()
        CargarGlobales()
        ' A random suffix keeps this test's certificates distinct from any others in the store.
        Dim sufijo As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim mensaje As X509Certificate2 = InstalarCertificado("Mensaje " & sufijo)
        Dim documentos As X509Certificate2 = InstalarCertificado("Documentos " & sufijo)
        Tramite.ParametrosEntrada.DobleCertificado = True
        Dim rechazos As New List(Of Boolean)

        ' Retorno starts True, so the True results expected in rechazos show that the form set it
        ' to False while it rejected the choices.
        RetornoFormulario.Retorno = True
        Using frm As New frmSeleccionCertificados
            ' Steps: Aceptar with nothing chosen is rejected; choosing only the message
            ' certificate is rejected; adding the documents certificate lets the form close.
            Conducir(frm,
                     Sub() frm.btnAceptar.PerformClick(),
                     Sub() rechazos.Add(CerrarMensaje(frm)),
                     Sub()
                         Seleccionar(frm.lvCertificadoMensaje, "Mensaje " & sufijo)
                         frm.btnAceptar.PerformClick()
                     End Sub,
                     Sub() rechazos.Add(CerrarMensaje(frm)),
                     Sub()
                         Seleccionar(frm.lvCertificadoDocumentos, "Documentos " & sufijo)
                         frm.btnAceptar.PerformClick()
                     End Sub)
        End Using
        Assert.Equal({True, True}, rechazos)
        Assert.True(RetornoFormulario.Retorno)
        Assert.Equal("Mensaje " & sufijo, Tramite.CertificadoMensaje.Nombre)
        Assert.Equal(mensaje.Thumbprint, Tramite.CertificadoMensaje.Certificate2.Thumbprint)
        Assert.Equal(documentos.Thumbprint, Tramite.CertificadoFirmaDocumentos.Certificate2.Thumbprint)

        ' Con un solo certificado el de los documentos es el mismo; Cancelar deja False
        CargarGlobales()
        Using frm As New frmSeleccionCertificados
            ' After CargarGlobales one selection is enough to close the form.
            Conducir(frm, Sub()
                              Seleccionar(frm.lvCertificadoMensaje, "Documentos " & sufijo)
                              frm.btnAceptar.PerformClick()
                          End Sub)
        End Using
        Assert.Equal(documentos.Thumbprint, Tramite.CertificadoFirmaDocumentos.Certificate2.Thumbprint)
        Using frm As New frmSeleccionCertificados
            Conducir(frm, Sub() frm.btnCancelar.PerformClick())
        End Using
        Assert.False(RetornoFormulario.Retorno)
    End Sub

    <Fact>
    Public Sub frmConfirmarEnvio_ExigeLosCamposPendientesDelPresentanteElegido()
        CargarGlobales()
        Dim caderror As String = String.Empty
        ' Both the eDoc and the request response are loaded first, because the form shows data
        ' from each.
        Assert.True(Tramite.eDocEntrada.Validar(EscribireDoc(CarpetaTemporal()), caderror), caderror)
        Assert.True(Tramite.CargareDocRespuestaSolicitud(kRespuesta, caderror), caderror)
        Dim vistos As New List(Of String)
        Dim rechazos As New List(Of Boolean)

        RetornoFormulario.Retorno = True
        Using frm As New frmConfirmarEnvio
            Conducir(frm,
                     Sub()
                         ' Records what the form pre-fills for presenter 0: the registry
                         ' description, first name, email and the combo text "name (Nif)".
                         vistos.AddRange({frm.lblRegistroValor.Text, frm.txtNombre.Text, frm.txtCorreoElectronico.Text, frm.cboPresentante.Text})
                         ' Step 1 blanks the surname and expects a rejection. Step 3 picks the
                         ' second presenter with an email of one space, also rejected. Step 5
                         ' gives a real email and is accepted, though the surname stays empty.
                         frm.txtApellidos.Text = ""
                         frm.btnAceptar.PerformClick()
                     End Sub,
                     Sub() rechazos.Add(CerrarMensaje(frm)),
                     Sub()
                         frm.cboPresentante.SelectedIndex = 1
                         frm.txtCorreoElectronico.Text = " "
                         frm.btnAceptar.PerformClick()
                     End Sub,
                     Sub() rechazos.Add(CerrarMensaje(frm)),
                     Sub()
                         frm.txtCorreoElectronico.Text = "gestoria@example.com"
                         frm.btnAceptar.PerformClick()
                     End Sub)
        End Using
        Assert.Equal({"Registro Mercantil de Madrid", "Ana", "ana@example.com", "Ana García López (12345678Z)"}, vistos)
        Assert.Equal({True, True}, rechazos)
        Assert.True(RetornoFormulario.Retorno)
        ' The presenter chosen in the combo is stored as index 1.
        Assert.Equal(1, Tramite.IndiceListaIdentificacion_Presentante_Seleccionado)
        Assert.Equal({"Ana", "", "gestoria@example.com"}, {Tramite.PresentanteNombreConfirmado, Tramite.PresentanteApellidosConfirmados, Tramite.PresentanteCorreoElectronicoConfirmado})

        Using frm As New frmConfirmarEnvio
            ' Cancelar closes the form and leaves Retorno False.
            Conducir(frm, Sub() frm.btnCancelar.PerformClick())
        End Using
        Assert.False(RetornoFormulario.Retorno)
    End Sub

End Class
