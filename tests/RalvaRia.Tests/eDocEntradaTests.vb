Imports RalvaRia.Util

''' <summary>
''' ceDocEntrada.Validar y la lectura y escritura de XmlTexto en que se apoya.
''' </summary>
Public Class eDocEntradaTests

    ''' <summary>
    ''' Builds a fresh eDoc in its own temporary folder, passes its text through Cambiar, and
    ''' validates it. It returns Nothing on success or the validation message on failure, and hands
    ''' back the validated object and the folder so callers can inspect both.
    ''' </summary>
    Private Function Validar(ByVal Cambiar As Func(Of String, String), ByRef eDoc As ceDocEntrada, Optional ByRef Carpeta As String = Nothing) As String
        CargarGlobales()
        Carpeta = CarpetaTemporal()
        Dim patheDoc As String = EscribireDoc(Carpeta)
        File.WriteAllText(patheDoc, Cambiar(File.ReadAllText(patheDoc)))
        eDoc = New ceDocEntrada
        Dim caderror As String = String.Empty
        If eDoc.Validar(patheDoc, caderror) Then Return Nothing
        Return caderror
    End Function

    <Fact>
    Public Sub Validar_eDocConDosDocumentos_CuentaFicherosYTamanios()
        Dim eDoc As ceDocEntrada = Nothing
        Dim carpeta As String = String.Empty
        ' Adds an Entrada node after Fecha_Documento. Its Libro 5, Anyo 21 and Numero 1034 are
        ' expected back later as "5/21/1034".
        Dim caderror As String = Validar(Function(x) x.Replace("</Fecha_Documento>", "</Fecha_Documento><Entrada><Tipo>2</Tipo><NumEntradaMercantil><Libro>5</Libro><Anyo>21</Anyo><Numero>1034</Numero></NumEntradaMercantil></Entrada>"), eDoc, carpeta)

        Assert.Null(caderror)
        Assert.Equal(2, eDoc.NumeroDocumentos)
        Assert.Equal(3, eDoc.NumeroFicheros)
        ' The three slots hold 0, 1 and 2 for two documents: document 1 holds escritura.pdf and
        ' document 2 holds anexo.txt plus one more file, which gives the total of 3.
        Assert.Equal(New Integer() {0, 1, 2}, eDoc.NumeroFicherosPorDocumento)
        Assert.Equal(1, eDoc.NumeroFicherosConFirma)
        ' The 22 extra bytes are the same 22 reported as TamanioFicherosZip, so the total size
        ' includes the zip-counted file.
        Assert.Equal(New FileInfo(Path.Combine(carpeta, "escritura.pdf")).Length + New FileInfo(Path.Combine(carpeta, "anexo.txt")).Length + 22, eDoc.TamanioFicheros)
        Assert.Equal(22, eDoc.TamanioFicherosZip)
        ' The &amp; stored in the XML comes back as a plain &. Each line of the description, the
        ' last one included, ends with Environment.NewLine.
        Assert.Equal("Denominación social: Ejemplo & Hijos SL" & Environment.NewLine & "CIF: B12345678" & Environment.NewLine & "Hoja: M-1234" & Environment.NewLine, eDoc.SociedadDescripcionDetallada)
        Assert.Equal("5/21/1034", eDoc.Numero_Entrada_Subsanada)
        Assert.Equal("28", eDoc.Codigo_Registro)
        Assert.Equal("DOC-2026-1", eDoc.Numero_Documento)
        Assert.Equal("García López", eDoc.Identificacion_PresentanteApellidos)
        Assert.Equal("ana@example.com", eDoc.Identificacion_PresentanteCorreo_Electronico)
    End Sub

    <Fact>
    Public Sub Validar_eDocIncompleto_DevuelveElMensajeDelPrimerFallo()
        Dim eDoc As ceDocEntrada = Nothing
        ' Each call starts from a new folder, so every broken input is checked on its own, against
        ' a fresh eDoc.
        Assert.Equal("No existe el nodo Datos_Facturacion.", Validar(Function(x) x.Replace("<Datos_Facturacion><NIF>B12345678</NIF></Datos_Facturacion>", ""), eDoc))
        ' The message carries the full path of the missing file, so only its ending is matched.
        Assert.Matches("^Documento 2, fichero 1: no existe el fichero .*falta\.txt\.$", Validar(Function(x) x.Replace("anexo.txt", "falta.txt"), eDoc))
        ' [^<]* absorbs whatever path precedes escritura.pdf inside Nombre_Fichero.
        Assert.Equal("El nodo Ficheros del documento 1 no contiene ningún Fichero.", Validar(Function(x) System.Text.RegularExpressions.Regex.Replace(x, "<Ficheros><Fichero><Nombre_Fichero>[^<]*escritura.pdf</Nombre_Fichero></Fichero></Ficheros>", "<Ficheros/>"), eDoc))
        Assert.Equal("El nodo Documentos no contiene ningún Documento.", Validar(Function(x) System.Text.RegularExpressions.Regex.Replace(x, "<Documentos>.*</Documentos>", "<Documentos></Documentos>"), eDoc))
        Assert.Equal("Documento 1, fichero 1: no existe el nodo Nombre_Fichero o no tiene valor.", Validar(Function(x) System.Text.RegularExpressions.Regex.Replace(x, "<Nombre_Fichero>[^<]*escritura.pdf</Nombre_Fichero>", "<Nombre_Fichero/>"), eDoc))
    End Sub

    <Fact>
    Public Sub XmlTexto_LeeNodosRepetidosConNombresQueEmpiezanIgual()
        Dim txml As New XmlTexto
        Dim cadena As String = "<Documentos N=""2""><Documento Numero_Ficheros=""1"" Firma='S'><Ficheros><Fichero><Nombre_Fichero>a&amp;b.pdf</Nombre_Fichero></Fichero></Ficheros></Documento><Documento/><Documento><X>2</X></Documento></Documentos>"
        Dim contenido As String = String.Empty
        Dim completo As String = String.Empty

        ' Searching for Documentos must not stop at a Documento tag. With False, contenido stays
        ' intact, and completo receives the opening tag with its attributes.
        Assert.True(txml.LeeNodo(cadena, "Documentos", contenido, False, completo))
        Assert.StartsWith("<Documento ", contenido)
        Dim valor As String = String.Empty
        Assert.True(txml.LeeAtributo(completo, "N", valor))
        Assert.Equal("2", valor)

        Dim documentos As New List(Of String)
        Dim nodo As String = String.Empty
        ' With True, each matched Documento is removed from contenido. The loop therefore ends
        ' once all three are read and contenido is empty, and the self-closing <Documento/> yields
        ' "".
        Do While txml.LeeNodo(contenido, "Documento", nodo, True, completo)
            documentos.Add(nodo)
            If documentos.Count = 1 Then
                ' The attribute value is in single quotes, which shows that both quote styles are
                ' read.
                Assert.True(txml.LeeAtributo(completo, "Firma", valor))
                Assert.Equal("S", valor)
                ' The attribute Numero_Ficheros ends in "Ficheros", yet no value is returned, so
                ' attribute names must match whole.
                Assert.False(txml.LeeAtributo(completo, "Ficheros", valor))
                Dim fichero As String = String.Empty
                ' Fichero must be found without matching the Ficheros tag that contains it.
                ' Content that contains child elements is returned raw, entities included.
                Assert.True(txml.LeeNodo(nodo, "Fichero", fichero))
                Assert.Equal("<Nombre_Fichero>a&amp;b.pdf</Nombre_Fichero>", fichero)
                Assert.True(txml.LeeNodo(fichero, "Nombre_Fichero", fichero))
                ' A leaf value is unescaped.
                Assert.Equal("a&b.pdf", fichero)
            End If
        Loop
        Assert.Equal(New String() {"<Ficheros><Fichero><Nombre_Fichero>a&amp;b.pdf</Nombre_Fichero></Fichero></Ficheros>", "", "<X>2</X>"}, documentos.ToArray())
        Assert.Equal("", contenido)
        Assert.False(txml.LeeNodo(cadena, "Sociedad", nodo))
        ' A failed read also clears the output argument.
        Assert.Equal("", nodo)
    End Sub

    <Fact>
    Public Sub XmlTexto_EscribeEscapandoUnaSolaVez()
        Dim txml As New XmlTexto
        txml.EscribeInicioNodo("R", True)
        txml.EscribeNodo("A", "a<b & 'c'", True)
        ' With False, existing entities are kept as they are, while the bare &, < and > are still
        ' escaped.
        txml.EscribeNodo("B", "ya escapado &amp; &lt;x&gt; & <y>", False)
        txml.EscribeFinNodo("R")
        Assert.Equal("<R><A>a&lt;b &amp; &apos;c&apos;</A><B>ya escapado &amp; &lt;x&gt; &amp; &lt;y&gt;</B></R>", txml.Contenido)
        Dim documento As New Xml.XmlDocument
        ' Loading the output shows it is well-formed, and InnerText returns the original unescaped
        ' text.
        documento.LoadXml(txml.Contenido)
        Assert.Equal("a<b & 'c'", documento.SelectSingleNode("R/A").InnerText)
    End Sub

End Class
