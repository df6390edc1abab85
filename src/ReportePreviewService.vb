' Renders the embedded rptAcuseEntrada.rdlc report to a PDF file at the path held by
' Tramite.PathFicheroAcuseEntrada. GenerarReporteAcuseEntrada fills the report parameters with
' label texts from Idioma and with values from the global Tramite. It also adds the entry date,
' entry number and barcode text that ObtenerDatosAcuseEntrada extracts from
' Tramite.strXmlAcuseEntrada. One hidden ReportViewer per service instance does the rendering and
' is reset at the start of each generation. CargaGlobales must have run first so that Idioma and
' Tramite exist.
Imports System.IO
Imports Microsoft.Reporting.WinForms
Imports RalvaRia.Util


Class ReportePreviewService

    Dim visorInstancia As Microsoft.Reporting.WinForms.ReportViewer

    Public Sub New()
        ' Init del service
        visorInstancia = New Microsoft.Reporting.WinForms.ReportViewer

    End Sub

    ''' <summary>
    ''' Parses the fixed HTML colour string into a Color on every call.
    ''' </summary>
    Public Function DameColorCorporativo() As Color

        Return ColorTranslator.FromHtml("#C5112F")

    End Function

    ''' <summary>
    ''' Returns True only after the PDF has been written and marked read-only. On an exception,
    ''' caderror gets the inner exception's message when there is one, otherwise the exception's own
    ''' message, and any partly written file is closed and deleted.
    ''' </summary>
    Public Function GenerarReporteAcuseEntrada(ByRef caderror As String) As Boolean

        Dim resultado As Boolean = False
        Dim PathFicheroDestino As String = String.Empty
        Dim outfile As FileStream = Nothing

        Try

            PathFicheroDestino = Tramite.PathFicheroAcuseEntrada

            ' An earlier run leaves the file read-only, and FileMode.Create below cannot overwrite
            ' a read-only file, so the old file is removed first. If FicheroBorra reports failure,
            ' Exit Try goes straight to returning False and leaves caderror untouched.
            If Not Ficheros.FicheroBorra(PathFicheroDestino) Then Exit Try

            ' Reset clears the report and parameters left by a previous call before the embedded
            ' definition is loaded again. The resource name is the assembly name followed by
            ' .rptAcuseEntrada.rdlc.
            visorInstancia.Reset()
            visorInstancia.LocalReport.ReportEmbeddedResource = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".rptAcuseEntrada.rdlc"
            visorInstancia.LocalReport.Refresh()
            visorInstancia.Refresh()
            visorInstancia.Visible = False

            ' Each label text is looked up in Idioma under section Reportes with key
            ' rptAcuseEntrada, and each value comes from Tramite. The parameter names have to
            ' match those the report definition declares.
            Dim parameters As New List(Of ReportParameter)
            parameters.Add(New ReportParameter("partxtTitulo", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "txtTitulo", "")))
            parameters.Add(New ReportParameter("parlblIdentificador", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblIdentificador", "")))
            parameters.Add(New ReportParameter("partxtIdentificador", Tramite.Id_Tramite))
            parameters.Add(New ReportParameter("parlblReferenciaDocumento", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblReferenciaDocumento", "")))
            parameters.Add(New ReportParameter("partxtReferenciaDocumento", Tramite.eDocEntrada.Numero_Documento))
            parameters.Add(New ReportParameter("parlblEnviadoPor", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblEnviadoPor", "")))
            ' The sender's name and NIF both come from the presentante entry at the index
            ' currently selected in Tramite.
            parameters.Add(New ReportParameter("partxtEnviadoPor", Tramite.Lista_Identificacion_Presentante(Tramite.IndiceListaIdentificacion_Presentante_Seleccionado).NombreYApellidos))
            parameters.Add(New ReportParameter("parlblEnviadoPorNif", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblEnviadoPorNif", "")))
            parameters.Add(New ReportParameter("partxtEnviadoPorNif", Tramite.Lista_Identificacion_Presentante(Tramite.IndiceListaIdentificacion_Presentante_Seleccionado).Nif))
            parameters.Add(New ReportParameter("parlblRecibidoEn", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblRecibidoEn", "")))
            parameters.Add(New ReportParameter("partxtRecibidoEn", Idioma.MaestroObtenerDescripcion("Registros", Tramite.eDocEntrada.Codigo_Registro)))
            parameters.Add(New ReportParameter("parlblNumeroEntrada", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblNumeroEntrada", "")))
            Dim FechaEntrada As String = String.Empty
            Dim Entrada As String = String.Empty
            Dim CodigoBarras As String = String.Empty
            ' Fills the entry date, the formatted entry number and the barcode text from the
            ' stored XML in a single pass.
            ObtenerDatosAcuseEntrada(FechaEntrada, Entrada, CodigoBarras)
            parameters.Add(New ReportParameter("partxtNumeroEntrada", Entrada))
            parameters.Add(New ReportParameter("parlblFechaEntrada", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblFechaEntrada", "")))
            parameters.Add(New ReportParameter("partxtFechaEntrada", FechaEntrada))
            parameters.Add(New ReportParameter("parlblDichoDocumento", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblDichoDocumento", "")))
            parameters.Add(New ReportParameter("parlblDon", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblDon", "")))
            parameters.Add(New ReportParameter("partxtDon", Tramite.CertificadoMensaje.Nombre))
            parameters.Add(New ReportParameter("parlblFechaFirma", Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "lblFechaFirma", "")))
            parameters.Add(New ReportParameter("partxtFechaFirma", Tramite.TimeStampFirmaMensaje))
            Dim imagencb As New cBarCode
            ' The same barcode text goes into the report twice: as readable text and, through
            ' cBarCode.DameImagenCode128, as the barcode image parameter.
            parameters.Add(New Microsoft.Reporting.WinForms.ReportParameter("partxtCodigoBarrasDescripcion", CodigoBarras))
            parameters.Add(New Microsoft.Reporting.WinForms.ReportParameter("parBarcodeBinaryContent", imagencb.DameImagenCode128(CodigoBarras)))

            visorInstancia.LocalReport.SetParameters(parameters)

            Dim advertencias() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim tipomime As String = String.Empty
            Dim formatoextension As String = String.Empty
            Dim codificacion As String = String.Empty

            ' Captures both thread cultures before rendering and restores them afterwards, so the
            ' application keeps formatting with the culture it had before the render.
            Dim saveci As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            Dim saveuici As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
            Dim binarioinforme() As Byte = visorInstancia.LocalReport.Render("PDF", Nothing, tipomime, formatoextension, codificacion, streamids, advertencias)
            System.Threading.Thread.CurrentThread.CurrentCulture = saveci
            System.Threading.Thread.CurrentThread.CurrentUICulture = saveuici

            ' FileMode.Create creates the file or truncates an existing one. Setting outfile to
            ' Nothing afterwards stops the Catch from closing the stream a second time.
            outfile = New FileStream(PathFicheroDestino, FileMode.Create)

            outfile.Write(binarioinforme, 0, binarioinforme.Length)
            outfile.Close()
            outfile.Dispose()

            outfile = Nothing

            ' Marking the file read-only is why the next run has to delete it before writing.
            Ficheros.FicheroSoloLectura(PathFicheroDestino, True)
            resultado = True

        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then
                caderror = ex.InnerException.Message
            Else
                caderror = ex.Message
            End If
            ' Cleanup errors are swallowed so that caderror keeps the original failure message.
            Try
                If Not (outfile Is Nothing) Then outfile.Close()
                Ficheros.FicheroBorra(PathFicheroDestino)
            Catch

            End Try
        End Try

        Return resultado

    End Function

    ''' <summary>
    ''' Reads the date and time attributes of the RENTERIX-Acuse-Entrada node and joins them with a
    ''' space into FechaEntrada. It reads Libro, Anyo and Numero under NumEntradaMercantil, shows
    ''' them as "Anyo / Libro / Numero", and builds the barcode from the same three values.
    ''' </summary>
    Private Sub ObtenerDatosAcuseEntrada(ByRef FechaEntrada As String, ByRef Entrada As String, ByRef CodigoBarras As String)


        Dim vXmlTexto As New XmlTexto
        Entrada = String.Empty
        CodigoBarras = String.Empty
        Dim StrXml As String = Tramite.strXmlAcuseEntrada

        Dim nodo As String = String.Empty
        Dim nodoconcontenido As String = String.Empty
        Dim Hora As String = String.Empty
        Dim Fecha As String = String.Empty
        Dim nodoEntrada As String = String.Empty
        Dim nodoLibro As String = String.Empty
        Dim nodoAnyo As String = String.Empty
        Dim nodoNumero As String = String.Empty

        vXmlTexto.LeeNodo(StrXml, "RENTERIX-Acuse-Entrada", nodo, False, nodoconcontenido)
        vXmlTexto.LeeAtributo(nodoconcontenido, "Fecha", Fecha)
        vXmlTexto.LeeAtributo(nodoconcontenido, "Hora", Hora)
        Fecha = String.Format("{0} {1}", Fecha, Hora)
        FechaEntrada = Fecha

        vXmlTexto.LeeNodo(StrXml, "NumEntradaMercantil", nodoEntrada, False, "")
        vXmlTexto.LeeNodo(nodoEntrada, "Libro", nodoLibro, False, "")
        vXmlTexto.LeeNodo(nodoEntrada, "Anyo", nodoAnyo, False, "")
        vXmlTexto.LeeNodo(nodoEntrada, "Numero", nodoNumero, False, "")
        nodoEntrada = String.Format("{0} / {1} / {2}", nodoAnyo, nodoLibro, nodoNumero)
        Entrada = nodoEntrada
        ' contruir el código de barras
        nodoEntrada = Tramite.Id_Tramite & nodoLibro.PadLeft(2, "0"c) & nodoAnyo.PadLeft(4, "0"c) & nodoNumero.PadLeft(7, "0"c)
        CodigoBarras = nodoEntrada
    End Sub


End Class
