Imports System.Xml

''' <summary>
''' Texts of the application in one language, read from the embedded resource that
''' MGeneralRuta.RecursosApp names: messages, report labels and masters (code to description).
''' </summary>
Friend Class cIdioma

    Public Enum enumMensajes
        CargandoDatos
        DeseaReintentarElEnvio
        DocumentoFicheroFicheroNoExiste
        DocumentoFicheroNoExisteNodoONoTieneValor
        DocumentoNoExisteNodo
        ErrorAlCrearFichero
        ErrorEnvioNoReintentable
        ErrorFormatoFicheroEntrada
        FicheroNoExiste
        FirmaYEnvio
        NoExisteElAtributo
        NoExisteElNodo
        NoHayAccesoDeLecturaAlFichero
        NodoDocumentosSinNingunDocumento
        NodoFicherosSinNingunFichero
        ObteniendoRespuestaTramite
        ParametroVacio
        RespuestaDelServicioSinContenido
        SociedadCIF
        SociedadDenominacionSocial
        SociedadHoja
        SociedadHojaBis
        SociedadIUS
        SociedadSeccion
        DebeSeleccionarCertificado
        DebeSeleccionarCertificadoDocumentos
        CampoObligatorio
        FirmandoDocumentos
        SolicitandoSelloTiempo
        GenerandoZip
        DescomprimiendoZip
    End Enum

    Private _idioma As XmlNode = Nothing

    ''' <summary>
    ''' Keeps the Idioma node of the resource whose Codigo is CodigoIdioma. Without the resource
    ''' every text falls back to its key (or to the default given).
    ''' </summary>
    Public Sub New(ByVal CodigoIdioma As String)
        Dim recursos As XmlDocument = CargarRecursosApp()
        If recursos Is Nothing Then Return
        For Each nodo As XmlNode In recursos.DocumentElement.SelectNodes("Idioma")
            If nodo.Attributes("Codigo") IsNot Nothing AndAlso nodo.Attributes("Codigo").Value = CodigoIdioma Then _idioma = nodo
        Next
    End Sub

    ''' <summary>
    ''' The embedded resource as a document, or Nothing when it is missing or unreadable.
    ''' </summary>
    Public Shared Function CargarRecursosApp() As XmlDocument
        Try
            Using flujo As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(MGeneralRuta.RecursosApp)
                If flujo Is Nothing Then Return Nothing
                Dim documento As New XmlDocument
                documento.XmlResolver = Nothing
                documento.Load(flujo)
                Return documento
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The message's text with {0}, {1} and {2} replaced by the parameters given.
    ''' </summary>
    Public Function ObtenerMensaje(ByVal Mensaje As enumMensajes, Optional ByVal Parametro1 As String = Nothing, Optional ByVal Parametro2 As String = Nothing, Optional ByVal Parametro3 As String = Nothing) As String
        Dim texto As String = BuscarElemento("Mensajes", Mensaje.ToString(), Mensaje.ToString())
        Return texto.Replace("{0}", Parametro1).Replace("{1}", Parametro2).Replace("{2}", Parametro3)
    End Function

    ''' <summary>
    ''' Value at Seccion/Elemento/Subseccion/Clave, or PorDefecto when there is none.
    ''' </summary>
    Public Function ObtenerValor(ByVal Seccion As String, ByVal Elemento As String, ByVal Subseccion As String, ByVal Clave As String, ByVal PorDefecto As String) As String
        Return BuscarElemento(String.Join("/", Seccion, Elemento, Subseccion), Clave, PorDefecto)
    End Function

    ''' <summary>
    ''' Description of a code in a master (Maestros/Maestro/*[@Codigo]); an unknown code gives the
    ''' code itself.
    ''' </summary>
    Public Function MaestroObtenerDescripcion(ByVal Maestro As String, ByVal Codigo As String) As String
        If _idioma IsNot Nothing Then
            For Each nodo As XmlNode In _idioma.SelectNodes("Maestros/" & Maestro & "/*")
                If nodo.Attributes("Codigo") IsNot Nothing AndAlso nodo.Attributes("Codigo").Value = Codigo Then Return nodo.InnerText
            Next
        End If
        Return Codigo
    End Function

    Public Function MostrarMensaje(ByVal Mensaje As enumMensajes, ByVal Icono As MessageBoxIcon, ByVal Botones As MessageBoxButtons, Optional ByVal Parametro1 As String = Nothing) As MsgBoxResult
        Return MostrarMensajeCadena(ObtenerMensaje(Mensaje, Parametro1), Icono, Botones)
    End Function

    ''' <summary>
    ''' Shows a message box titled kgNombreAplicacion and returns the answer. Called from a worker
    ''' thread while a form is open (the progress window), the box is shown on that form's thread
    ''' and owned by it.
    ''' </summary>
    Public Function MostrarMensajeCadena(ByVal Texto As String, ByVal Icono As MessageBoxIcon, ByVal Botones As MessageBoxButtons) As MsgBoxResult
        Dim formulario As Form = Nothing
        If Application.OpenForms.Count > 0 Then formulario = Application.OpenForms(Application.OpenForms.Count - 1)
        If formulario IsNot Nothing AndAlso formulario.InvokeRequired Then
            Return CType(formulario.Invoke(New Func(Of MsgBoxResult)(Function() CType(MessageBox.Show(formulario, Texto, MGeneral.kgNombreAplicacion, Botones, Icono), MsgBoxResult))), MsgBoxResult)
        End If
        Return CType(MessageBox.Show(Texto, MGeneral.kgNombreAplicacion, Botones, Icono), MsgBoxResult)
    End Function

    Private Function BuscarElemento(ByVal Ruta As String, ByVal Clave As String, ByVal PorDefecto As String) As String
        If _idioma Is Nothing Then Return PorDefecto
        Dim seccion As XmlNode = _idioma.SelectSingleNode(Ruta)
        If seccion Is Nothing Then Return PorDefecto
        For Each nodo As XmlNode In seccion.ChildNodes
            If nodo.NodeType = XmlNodeType.Element AndAlso nodo.Name = Clave Then Return nodo.InnerText
        Next
        Return PorDefecto
    End Function

End Class
