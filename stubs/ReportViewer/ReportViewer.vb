' Stand-in for Microsoft.Reporting.WinForms (the ReportViewer control, which no package registry
' serves): a plain renderer, not a rebuild. It holds only the members that ReportePreviewService
' calls. LocalReport.Render("PDF") reads the embedded .rdlc, refuses a parameter that the .rdlc does
' not declare, draws its text boxes (literal text and =Parameters!X.Value) and its images (Source
' Database, =Convert.FromBase64String(Parameters!X.Value)) on an A4 page at 150 dpi and writes a
' one-page PDF: the page as a JPEG image plus the texts as an invisible Helvetica text layer.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Microsoft.Reporting.WinForms

    ''' <summary>
    ''' Hidden viewer: only holds the LocalReport.
    ''' </summary>
    Public Class ReportViewer

        Private _LocalReport As New LocalReport

        Public ReadOnly Property LocalReport As LocalReport
            Get
                Return _LocalReport
            End Get
        End Property

        Public Property Visible As Boolean

        ''' <summary>
        ''' Gives a new LocalReport: report definition and parameters are dropped.
        ''' </summary>
        Public Sub Reset()
            _LocalReport = New LocalReport
        End Sub

        ''' <summary>
        ''' Empty in this stub. On the real control, Refresh is the inherited Control.Refresh, which
        ''' redraws the control.
        ''' </summary>
        Public Sub Refresh()
        End Sub

    End Class

    ''' <summary>
    ''' A report defined by an .rdlc embedded in one of the loaded assemblies.
    ''' </summary>
    Public Class LocalReport

        Private Const kPpp As Single = 150                 ' puntos por pulgada de la página dibujada
        Private Const kAnchoPt As Single = 595, kAltoPt As Single = 842   ' A4 en puntos

        Private ReadOnly _Parametros As New Dictionary(Of String, String)

        Public Property ReportEmbeddedResource As String

        ''' <summary>
        ''' Empty here, unlike the real LocalReport.Refresh, which renders the report again. In this
        ''' stub all reading and drawing happens inside Render.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub SetParameters(ByVal Parametros As IEnumerable(Of ReportParameter))
            For Each p As ReportParameter In Parametros
                _Parametros(p.Nombre) = p.Valor
            Next
        End Sub

        ''' <summary>
        ''' Only "PDF". Throws when the resource is missing or a parameter set is not declared.
        ''' </summary>
        Public Function Render(ByVal Formato As String, ByVal InfoDispositivo As String, ByRef TipoMime As String, ByRef Codificacion As String, ByRef Extension As String, ByRef Streams As String(), ByRef Avisos As Warning()) As Byte()

            ' Only PDF is rendered and InfoDispositivo is ignored. The real LocalReport also
            ' renders formats such as Excel, Word and Image, and applies the device info settings.
            If Not String.Equals(Formato, "PDF", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Render format not supported: " & Formato)
            Dim informe As XElement = CargarInforme()
            Dim declarados As New HashSet(Of String)(From p In Elementos(informe, "ReportParameter") Select CStr(p.Attribute("Name")))
            For Each nombre As String In _Parametros.Keys
                If Not declarados.Contains(nombre) Then
                    Throw New InvalidOperationException(String.Format("The report parameter '{0}' is not declared in the report '{1}'.", nombre, ReportEmbeddedResource))
                End If
            Next

            Dim pagina As XElement = Elementos(informe, "Page").FirstOrDefault()
            Dim margenIzq As Single = Medida(Hijo(pagina, "LeftMargin"))
            Dim margenSup As Single = Medida(Hijo(pagina, "TopMargin"))
            Dim capaTexto As New StringBuilder
            Dim jpeg() As Byte

            ' The page is always A4 and drawn as a bitmap, whatever page size the .rdlc declares.
            ' The real renderer uses the report's own page size and draws text as text.
            Using pagBmp As New Bitmap(CInt(kAnchoPt * kPpp / 72), CInt(kAltoPt * kPpp / 72))
                pagBmp.SetResolution(kPpp, kPpp)
                Using g As Graphics = Graphics.FromImage(pagBmp)
                    g.Clear(Color.White)
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    For Each item As XElement In Elementos(informe, "Textbox").Concat(Elementos(informe, "Image"))
                        ' Posición en puntos, relativa al margen de la página.
                        Dim x As Single = margenIzq + Medida(Hijo(item, "Left"))
                        Dim y As Single = margenSup + Medida(Hijo(item, "Top"))
                        Dim caja As New RectangleF(x * kPpp / 72, y * kPpp / 72, Medida(Hijo(item, "Width")) * kPpp / 72, Medida(Hijo(item, "Height")) * kPpp / 72)
                        If item.Name.LocalName = "Image" Then
                            ' Only Database images are drawn; real reports also take External and
                            ' Embedded image sources.
                            If Hijo(item, "Source") <> "Database" Then Throw New NotSupportedException("Image source not supported: " & Hijo(item, "Source"))
                            Dim m As Match = Regex.Match(Hijo(item, "Value"), "^=Convert\.FromBase64String\((Parameters!\w+\.Value)\)$")
                            If Not m.Success Then Throw New NotSupportedException("Image value not supported: " & Hijo(item, "Value"))
                            Dim contenido As String = Evaluar("=" & m.Groups(1).Value)
                            Using flujo As New MemoryStream(Convert.FromBase64String(contenido)), imagen As Image = Image.FromStream(flujo)
                                If Hijo(item, "Sizing") = "FitProportional" Then
                                    Dim escala As Single = Math.Min(caja.Width / imagen.Width, caja.Height / imagen.Height)
                                    caja.Size = New SizeF(imagen.Width * escala, imagen.Height * escala)
                                End If
                                g.DrawImage(imagen, caja)
                            End Using
                        Else
                            Dim texto As String = String.Concat(From v In Elementos(item, "Value") Select Evaluar(v.Value))
                            Dim estilo As XElement = Elementos(item, "TextRun").Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Style")
                            Dim puntos As Single = If(Hijo(estilo, "FontSize") = "", 10, Medida(Hijo(estilo, "FontSize")))
                            Dim negrita As Boolean = Hijo(estilo, "FontWeight") = "Bold"
                            ' Only FontSize and FontWeight are applied, with a generic sans-serif
                            ' face; the real renderer honours the rest of the text box style.
                            Using fuente As New Font(FontFamily.GenericSansSerif, puntos, If(negrita, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point)
                                g.DrawString(texto, fuente, Brushes.Black, caja)
                            End Using
                            If texto <> "" Then
                                capaTexto.AppendFormat(CultureInfo.InvariantCulture, "BT /F1 {0:0.##} Tf 3 Tr {1:0.##} {2:0.##} Td ({3}) Tj ET" & vbLf,
                                                       puntos, x, kAltoPt - y - puntos, texto.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, "").Replace(vbLf, " "))
                            End If
                        End If
                    Next
                End Using
                Using flujo As New MemoryStream
                    pagBmp.Save(flujo, ImageFormat.Jpeg)
                    jpeg = flujo.ToArray()
                End Using
            End Using

            TipoMime = "application/pdf"
            Codificacion = Nothing
            Extension = "pdf"
            Streams = New String() {}
            ' Always empty, whereas the real Render can return warnings.
            Avisos = New Warning() {}
            Return EscribirPdf(jpeg, capaTexto.ToString())

        End Function

        Private Function CargarInforme() As XElement
            For Each ensamblado As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If ensamblado.IsDynamic Then Continue For
                Using flujo As Stream = ensamblado.GetManifestResourceStream(If(ReportEmbeddedResource, ""))
                    If flujo IsNot Nothing Then Return XDocument.Load(flujo).Root
                End Using
            Next
            Throw New InvalidOperationException(String.Format("The report definition '{0}' is not an embedded resource of any loaded assembly.", ReportEmbeddedResource))
        End Function

        ''' <summary>
        ''' A literal, or =Parameters!X.Value; no other expression is supported.
        ''' </summary>
        Private Function Evaluar(ByVal Expresion As String) As String
            ' Any expression other than a literal or =Parameters!X.Value throws, while the real
            ' LocalReport evaluates full report expressions. A parameter given no value becomes ""
            ' here, where the real one stops with a missing-parameter error.
            If Not Expresion.StartsWith("=") Then Return Expresion
            Dim m As Match = Regex.Match(Expresion, "^=Parameters!(\w+)\.Value$")
            If Not m.Success Then Throw New NotSupportedException("Report expression not supported: " & Expresion)
            Dim valor As String = Nothing
            _Parametros.TryGetValue(m.Groups(1).Value, valor)
            Return If(valor, "")
        End Function

        Private Shared Function Elementos(ByVal Padre As XElement, ByVal Nombre As String) As IEnumerable(Of XElement)
            Return Padre.Descendants().Where(Function(e) e.Name.LocalName = Nombre)
        End Function

        Private Shared Function Hijo(ByVal Padre As XElement, ByVal Nombre As String) As String
            If Padre Is Nothing Then Return ""
            Dim e As XElement = Padre.Elements().FirstOrDefault(Function(x) x.Name.LocalName = Nombre)
            Return If(e Is Nothing, "", e.Value.Trim())
        End Function

        ''' <summary>
        ''' A size in cm, mm, in or pt, in points; "" is 0.
        ''' </summary>
        Private Shared Function Medida(ByVal Texto As String) As Single
            If Texto = "" Then Return 0
            ' Units are limited to cm, mm, in and pt. RDL also allows pc, which the real viewer
            ' accepts and this stub refuses.
            Dim m As Match = Regex.Match(Texto, "^([\d.]+)\s*(cm|mm|in|pt)$")
            If Not m.Success Then Throw New NotSupportedException("Report size not supported: " & Texto)
            Dim valor As Single = Single.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            Select Case m.Groups(2).Value
                Case "cm" : Return valor * 72 / 2.54F
                Case "mm" : Return valor * 72 / 25.4F
                Case "in" : Return valor * 72
                Case Else : Return valor
            End Select
        End Function

        ''' <summary>
        ''' One A4 page: the JPEG over the whole page and the text layer (text render mode 3).
        ''' </summary>
        Private Shared Function EscribirPdf(ByVal Jpeg() As Byte, ByVal CapaTexto As String) As Byte()
            Dim ansi As Encoding = Encoding.GetEncoding(1252)
            Dim contenido() As Byte = ansi.GetBytes(String.Format("q {0} 0 0 {1} 0 0 cm /Im1 Do Q" & vbLf, kAnchoPt, kAltoPt) & CapaTexto)
            Dim desplazamientos As New List(Of Long)
            Using pdf As New MemoryStream
                Dim escribir = Sub(texto As String)
                                   Dim b() As Byte = ansi.GetBytes(texto)
                                   pdf.Write(b, 0, b.Length)
                               End Sub
                Dim objeto = Sub(cabecera As String, flujo() As Byte)
                                 desplazamientos.Add(pdf.Position)
                                 escribir(String.Format("{0} 0 obj" & vbLf & "{1}" & vbLf, desplazamientos.Count, cabecera))
                                 If flujo IsNot Nothing Then
                                     escribir("stream" & vbLf)
                                     pdf.Write(flujo, 0, flujo.Length)
                                     escribir(vbLf & "endstream" & vbLf)
                                 End If
                                 escribir("endobj" & vbLf)
                             End Sub
                escribir("%PDF-1.4" & vbLf)
                objeto("<< /Type /Catalog /Pages 2 0 R >>", Nothing)
                objeto("<< /Type /Pages /Kids [3 0 R] /Count 1 >>", Nothing)
                objeto(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0} {1}] /Resources << /XObject << /Im1 4 0 R >> /Font << /F1 5 0 R >> >> /Contents 6 0 R >>", kAnchoPt, kAltoPt), Nothing)
                objeto(String.Format("<< /Type /XObject /Subtype /Image /Width {0} /Height {1} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length {2} >>",
                                     CInt(kAnchoPt * kPpp / 72), CInt(kAltoPt * kPpp / 72), Jpeg.Length), Jpeg)
                objeto("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>", Nothing)
                objeto(String.Format("<< /Length {0} >>", contenido.Length), contenido)
                Dim inicioXref As Long = pdf.Position
                escribir(String.Format("xref" & vbLf & "0 {0}" & vbLf & "0000000000 65535 f " & vbLf, desplazamientos.Count + 1))
                For Each d As Long In desplazamientos
                    escribir(d.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                escribir(String.Format("trailer" & vbLf & "<< /Size {0} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & "{1}" & vbLf & "%%EOF" & vbLf, desplazamientos.Count + 1, inicioXref))
                Return pdf.ToArray()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' A report parameter: a name and one string value.
    ''' </summary>
    Public Class ReportParameter

        Friend ReadOnly Nombre As String
        Friend ReadOnly Valor As String

        Public Sub New(ByVal Nombre As String, ByVal Valor As String)
            Me.Nombre = Nombre
            Me.Valor = Valor
        End Sub

    End Class

    ''' <summary>
    ''' A rendering warning; this renderer gives none.
    ''' </summary>
    Public Class Warning
    End Class

End Namespace
