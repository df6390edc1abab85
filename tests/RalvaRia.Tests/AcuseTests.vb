''' <summary>
''' The entry receipt: ReportePreviewService with rptAcuseEntrada.rdlc, cBarCode and the report
''' renderer's stand-in.
''' </summary>
Public Class AcuseTests

    Private Const kIdTramite As String = "T20261215000001"

    Private Shared Function Acuse(ByVal Numero As String) As String
        Return "<?xml version=""1.0"" encoding=""ISO-8859-1""?><RENTERIX-Acuse-Entrada Id_Tramite=""" & kIdTramite & """ Fecha=""15/12/2026"" Hora=""17:05:09"">" &
            "<NumEntradaMercantil><Libro>3</Libro><Anyo>2026</Anyo><Numero>" & Numero & "</Numero></NumEntradaMercantil></RENTERIX-Acuse-Entrada>"
    End Function

    ''' <summary>
    ''' Deja MGeneral.Tramite como tras un envío correcto; devuelve la ruta del PDF.
    ''' </summary>
    Private Shared Function PrepararTramite() As String
        Dim caderror As String = String.Empty
        Dim carpeta As String = CarpetaTemporal()
        CargarGlobales()
        Assert.True(MGeneral.Tramite.eDocEntrada.Validar(EscribireDoc(carpeta), caderror), caderror)
        With MGeneral.Tramite
            .Id_Tramite = kIdTramite
            .Lista_Identificacion_Presentante.Add(New ceDocIdentificacionPresentante With {.Nif = "12345678Z", .NombreYApellidos = "Ana García López"})
            .IndiceListaIdentificacion_Presentante_Seleccionado = 0
            .CertificadoMensaje.Nombre = "Firmante de Prueba"
            .TimeStampFirmaMensaje = "15/12/2026 17:01:02"
            .PathFicheroAcuseEntrada = Path.Combine(carpeta, "eDoc_AcuseEntrada.pdf")
            .strXmlAcuseEntrada = Acuse("4567")
        End With
        Return MGeneral.Tramite.PathFicheroAcuseEntrada
    End Function

    Private Shared Function TextoPdf(ByVal PathPdf As String) As String
        Return Text.Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes(PathPdf))
    End Function

    <Fact>
    Public Sub GeneraElAcuseEnPdfDeSoloLecturaYLoReemplaza()
        Dim caderror As String = String.Empty
        Dim pathPdf As String = PrepararTramite()
        Dim codigoBarras As String = kIdTramite & "03" & "2026" & "0004567"

        Assert.True(New ReportePreviewService().GenerarReporteAcuseEntrada(caderror), caderror)
        Dim texto As String = TextoPdf(pathPdf)
        Assert.StartsWith("%PDF-", texto)
        Assert.True((File.GetAttributes(pathPdf) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
        Dim titulo As String = MGeneral.Idioma.ObtenerValor("Reportes", Reportes.rptAcuseEntrada, "TextControles", "txtTitulo", "")
        Assert.NotEqual("", titulo)
        For Each valor As String In {titulo, kIdTramite, "DOC-2026-1", "Ana García López", "12345678Z", "Registro Mercantil de Madrid",
                                     "2026 / 3 / 4567", "15/12/2026 17:05:09", "Firmante de Prueba", "15/12/2026 17:01:02", codigoBarras}
            Assert.Contains("(" & valor & ")", texto)
        Next
        ' La imagen del código de barras lleva el mismo texto.
        Using imagen As New Drawing.Bitmap(New MemoryStream(Convert.FromBase64String(New cBarCode().DameImagenCode128(codigoBarras))))
            Assert.Equal(codigoBarras, New ZXing.BarcodeReader().Decode(imagen).Text)
        End Using

        ' Una segunda llamada sustituye el PDF de solo lectura.
        MGeneral.Tramite.strXmlAcuseEntrada = Acuse("4568")
        Assert.True(New ReportePreviewService().GenerarReporteAcuseEntrada(caderror), caderror)
        texto = TextoPdf(pathPdf)
        Assert.Contains("(2026 / 3 / 4568)", texto)
        Assert.DoesNotContain("(2026 / 3 / 4567)", texto)
        Assert.True((File.GetAttributes(pathPdf) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
    End Sub

    ''' <summary>
    ''' A barcode text that Code 128 cannot hold gives False and leaves no PDF.
    ''' </summary>
    <Fact>
    Public Sub TextoNoCodificableNoGeneraAcuse()
        Dim caderror As String = String.Empty
        Dim pathPdf As String = PrepararTramite()
        MGeneral.Tramite.Id_Tramite = "TÑ1"
        Assert.False(New ReportePreviewService().GenerarReporteAcuseEntrada(caderror))
        Assert.NotEqual("", caderror)
        Assert.False(File.Exists(pathPdf))
    End Sub

End Class
