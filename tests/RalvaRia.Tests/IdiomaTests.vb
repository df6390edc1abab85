''' <summary>
''' Textos del recurso (cIdioma), ajustes (cConfiguracion) y la validación de entrada de
''' FirmaEnvio que los usa.
''' </summary>
Public Class IdiomaTests

    <Fact>
    Public Sub Idioma_DaTextosConParametrosValoresYMaestros()
        ' Every assertion below reads MGeneral.Idioma and MGeneral.Configuracion, so
        ' CargarGlobales runs before any of them.
        CargarGlobales()
        ' The three trailing arguments fill the message's placeholders in order: document "2",
        ' file "3", then the node name.
        Assert.Equal("Documento 2, fichero 3: no existe el nodo Nombre_Fichero o no tiene valor.", MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.DocumentoFicheroNoExisteNodoONoTieneValor, "2", "3", "Nombre_Fichero"))
        Assert.Equal("Número de entrada:", MGeneral.Idioma.ObtenerValor("Reportes", "rptAcuseEntrada", "TextControles", "lblNumeroEntrada", "x"))
        ' A control the resource does not list returns the supplied default ("por defecto")
        ' instead of failing.
        Assert.Equal("por defecto", MGeneral.Idioma.ObtenerValor("Reportes", "rptAcuseEntrada", "TextControles", "lblNoExiste", "por defecto"))
        Assert.Equal("Registro Mercantil de Madrid", MGeneral.Idioma.MaestroObtenerDescripcion("Registros", "28"))
        ' A master code with no entry comes back unchanged as its own description, so "99" yields
        ' "99".
        Assert.Equal("99", MGeneral.Idioma.MaestroObtenerDescripcion("Registros", "99"))
        Assert.Equal("http://127.0.0.1:8490", MGeneral.Configuracion.Servicio.UrlBase)
        Assert.Equal(1.37, MGeneral.Configuracion.RatioFicheosAeDoc)
    End Sub

    <Fact>
    Public Sub FirmaEnvio_ParametrosNoValidos_Codigo1ConElMensajeDelRecurso()
        Dim codigo As RalvaRia.FirmaEnvio.eCodigoRespuesta
        Dim xml As String = String.Empty
        Dim noExiste As String = Path.Combine(CarpetaTemporal(), "noexiste.xml")

        ' The eDoc path names a file that was never written, so input validation rejects the call;
        ' codigo and xml come back through the ByRef arguments.
        Assert.False(New RalvaRia.FirmaEnvio().FirmaEnvio("app", "1.0", "t", noExiste, False, codigo, xml))
        Assert.Equal(RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorParametrosEntrada, codigo)
        Dim respuesta As New Xml.XmlDocument
        respuesta.LoadXml(xml)
        Assert.Equal("1", respuesta.SelectSingleNode("RalvaRia-Respuesta/CodigoRespuesta").InnerText)
        ' EndsWith leaves room for whatever text precedes the resource message inside
        ' DescripcionRespuesta.
        Assert.EndsWith("No existe el fichero " & noExiste & ".", respuesta.SelectSingleNode("RalvaRia-Respuesta/DescripcionRespuesta").InnerText)

        ' An empty application code gets the same response code, and the XML names that parameter.
        Assert.False(New RalvaRia.FirmaEnvio().FirmaEnvio("", "1.0", "t", noExiste, False, codigo, xml))
        Assert.Equal(RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorParametrosEntrada, codigo)
        Assert.Contains("El parámetro CodigoAplicacion está vacío.", xml)
    End Sub

End Class
