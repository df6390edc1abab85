' Reads an eDoc XML file, checks that its required nodes exist, and copies their values into
' fields that ceDocEntrada exposes as properties. Validar is the single entry point. It resets all
' state through Inicializa, normalizes the file into _strXml, then walks the tree fragment by
' fragment, with each LeeNodo call searching only inside the text returned by the previous one.
' Along the way it builds a readable company description, loads billing data into a
' ceDocEntradaDatosFacturacion, and totals the count and byte size of the files referenced on
' disk. A failure inside its Try block becomes a message in CadError and a False result, so the
' properties are meaningful only after Validar returns True.
Imports System.IO
Imports System.Xml
Imports RalvaRia.Util

''' <summary>
''' Holds the results of one Validar call; the read-only properties stay at their Inicializa
''' defaults until Validar fills them.
''' </summary>
Friend Class ceDocEntrada
    ''' <summary>
    ''' Whole normalized XML of the last file given to Validar, the text from which every later node
    ''' lookup starts.
    ''' </summary>
    Private _strXml As String
    Private _NumeroDocumentos As Integer
    Private _NumeroFicheros As Integer
    Private _TamanioFicheros As Long
    ''' <summary>
    ''' Files per document, indexed from 1 by document position, so element 0 is never assigned;
    ''' stays Nothing until the first document is counted.
    ''' </summary>
    Private _NumeroFicherosPorDocumento() As Integer
    ''' <summary>
    ''' Counts files, not documents: each file of a document whose Firma_Electronica is S adds one.
    ''' </summary>
    Private _NumeroFicherosConFirma As Integer
    ''' <summary>
    ''' Byte total of files with a .zip extension; these bytes are also included in
    ''' _TamanioFicheros.
    ''' </summary>
    Private _TamanioFicherosZip As Long

    'Datos del nodo Envio_Tramite
    Private _Codigo_Registro As String
    ''' <summary>
    ''' Raw inner text of the Objetos node, kept as a fragment rather than parsed into separate
    ''' fields.
    ''' </summary>
    Private _Objetos As String
    Private _Identificacion_Documento As String
    Private _Numero_Documento As String
    Private _Fecha_Documento As String
    ''' <summary>
    ''' Set only when the Entrada block describes a type 2 entry with Libro, Anyo and Numero all
    ''' present; otherwise it stays empty.
    ''' </summary>
    Private _Numero_Entrada_Subsanada As String

    'Datos de facturacion
    Private _Datos_Facturacion As ceDocEntradaDatosFacturacion

    'Datos de la Sociedad
    Private _SociedadDenominacion As String
    Private _SociedadCIF As String
    Private _SociedadDescripcionDetallada As String

    ''' <summary>
    ''' Presentante fields are optional; each stays empty when its node is missing from the file.
    ''' </summary>
    Private _Identificacion_PresentanteTipo_Personalidad As String
    Private _Identificacion_PresentanteNombre As String
    Private _Identificacion_PresentanteApellidos As String
    Private _Identificacion_PresentanteCorreo_Electronico As String

    Public Sub New()
        Inicializa()
    End Sub

    ''' <summary>
    ''' Resets every field to its empty default, so a second Validar call starts from scratch
    ''' instead of adding to the counts and sizes of the previous one.
    ''' </summary>
    Private Sub Inicializa()
        _strXml = String.Empty
        _NumeroDocumentos = 0
        _NumeroFicheros = 0
        _TamanioFicheros = 0
        _TamanioFicherosZip = 0
        ' Reset to Nothing rather than an empty array, so a caller must check for Nothing before
        ' reading its length.
        _NumeroFicherosPorDocumento = Nothing
        _NumeroFicherosConFirma = 0
        _Objetos = String.Empty
        _SociedadDenominacion = String.Empty
        _SociedadCIF = String.Empty
        _SociedadDescripcionDetallada = String.Empty
        _Identificacion_Documento = String.Empty
        _Codigo_Registro = String.Empty
        ' A fresh billing object on every reset, so data loaded by an earlier Validar call is not
        ' carried over.
        _Datos_Facturacion = New ceDocEntradaDatosFacturacion

        _Numero_Documento = String.Empty
        _Fecha_Documento = String.Empty
        _Numero_Entrada_Subsanada = String.Empty

        _Identificacion_PresentanteTipo_Personalidad = String.Empty
        _Identificacion_PresentanteNombre = String.Empty
        _Identificacion_PresentanteApellidos = String.Empty
        _Identificacion_PresentanteCorreo_Electronico = String.Empty
    End Sub

    Public ReadOnly Property strXml() As String
        Get
            Return _strXml
        End Get
    End Property
    Public ReadOnly Property NumeroDocumentos() As Integer
        Get
            Return _NumeroDocumentos
        End Get
    End Property
    Public ReadOnly Property NumeroFicheros() As Integer
        Get
            Return _NumeroFicheros
        End Get
    End Property
    Public ReadOnly Property TamanioFicheros() As Long
        Get
            Return _TamanioFicheros
        End Get
    End Property
    Public ReadOnly Property TamanioFicherosZip() As Long
        Get
            Return _TamanioFicherosZip
        End Get
    End Property

    ''' <summary>
    ''' Returns the field's own array reference, so changes a caller makes to its elements are seen
    ''' by later reads of this property.
    ''' </summary>
    Public ReadOnly Property NumeroFicherosPorDocumento() As Integer()
        Get
            Return _NumeroFicherosPorDocumento
        End Get
    End Property

    ''' <summary>
    ''' Writable, but Validar overwrites it: Inicializa zeroes it and the Fichero loop recounts it.
    ''' </summary>
    Public Property NumeroFicherosConFirma() As Integer
        Get
            Return _NumeroFicherosConFirma
        End Get
        Set(ByVal value As Integer)
            _NumeroFicherosConFirma = value
        End Set
    End Property

    Public ReadOnly Property Objetos() As String
        Get
            Return _Objetos
        End Get
    End Property

    Public ReadOnly Property SociedadDenominacion() As String
        Get
            Return _SociedadDenominacion
        End Get
    End Property

    Public ReadOnly Property SociedadCIF() As String
        Get
            Return _SociedadCIF
        End Get
    End Property

    Public ReadOnly Property SociedadDescripcionDetallada() As String
        Get
            Return _SociedadDescripcionDetallada
        End Get
    End Property

    Public ReadOnly Property IdentificacionDocumento() As String
        Get
            Return _Identificacion_Documento
        End Get
    End Property

    ''' <summary>
    ''' Same object for the whole of one Validar call; CargarDatos fills it from the
    ''' Datos_Facturacion fragment.
    ''' </summary>
    Public ReadOnly Property Datos_Facturacion() As ceDocEntradaDatosFacturacion
        Get
            Return _Datos_Facturacion
        End Get
    End Property

    ''' <summary>
    ''' Settable from outside, but Validar replaces it with the file's attribute or with the forced
    ''' development value.
    ''' </summary>
    Public Property Codigo_Registro() As String
        Get
            Return _Codigo_Registro
        End Get

        Set(ByVal value As String)
            _Codigo_Registro = value
        End Set
    End Property

    Public Property Numero_Documento() As String
        Get
            Return _Numero_Documento
        End Get
        Set(ByVal value As String)
            _Numero_Documento = value
        End Set
    End Property

    Public Property Fecha_Documento() As String
        Get
            Return _Fecha_Documento
        End Get
        Set(ByVal value As String)
            _Fecha_Documento = value
        End Set
    End Property

    Public ReadOnly Property Numero_Entrada_Subsanada() As String
        Get
            Return _Numero_Entrada_Subsanada
        End Get
    End Property

    Public ReadOnly Property Identificacion_PresentanteTipo_Personalidad() As String
        Get
            Return _Identificacion_PresentanteTipo_Personalidad
        End Get
    End Property

    Public ReadOnly Property Identificacion_PresentanteNombre() As String
        Get
            Return _Identificacion_PresentanteNombre
        End Get
    End Property

    Public ReadOnly Property Identificacion_PresentanteApellidos() As String
        Get
            Return _Identificacion_PresentanteApellidos
        End Get
    End Property

    Public ReadOnly Property Identificacion_PresentanteCorreo_Electronico() As String
        Get
            Return _Identificacion_PresentanteCorreo_Electronico
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the file passes every check. Otherwise it returns False with the message
    ''' in CadError, because exceptions raised inside the Try block are caught at its end. Required
    ''' nodes are checked in a fixed order, so the first missing one determines the message.
    ''' </summary>
    Public Function Validar(ByVal PathFicheroeDoc As String, ByRef CadError As String) As Boolean
        Dim CadenaEDOC = String.Empty
        Dim CadenaRENTERIX_eDoc = String.Empty
        Dim CodigoRegistro As String = String.Empty
        Dim CadenaDatos_PRIVADO = String.Empty
        Dim CadenaEnvio_Tramite = String.Empty
        Dim CadenaObjetos = String.Empty
        Dim CadenaSociedades = String.Empty
        Dim CadenaSociedad = String.Empty
        Dim CadenaDenominacion_Social = String.Empty
        Dim CadenaCIF = String.Empty
        Dim CadenaSeccion = String.Empty
        Dim CadenaHoja = String.Empty
        Dim CadenaHoja_Bis = String.Empty
        Dim CadenaIUS = String.Empty
        Dim CadenaIdentificacion_Documento = String.Empty
        Dim CadenaNumero_Documento = String.Empty
        Dim CadenaFecha_Documento = String.Empty
        Dim TipoOperacion = String.Empty

        Dim CadenaEntrada = String.Empty
        Dim CadenaEntrada_Tipo = String.Empty
        Dim CadenaEntrada_AA = String.Empty
        Dim CadenaEntrada_Libro = String.Empty
        Dim CadenaEntrada_Anyo = String.Empty
        Dim CadenaEntrada_Numero = String.Empty

        Dim CadenaIdentificacion_Presentante = String.Empty
        Dim CadenaPresentante = String.Empty
        Dim CadenaTipo_Personalidad = String.Empty
        Dim CadenaNombre = String.Empty
        Dim CadenaApellidos = String.Empty
        Dim CadenaDatos_Contacto = String.Empty

        Dim CadenaDatos_Facturacion = String.Empty

        Dim CadenaDocumentos = String.Empty
        Dim NumeroDocumentosRecibidos = String.Empty
        Dim CadenaDocumento = String.Empty
        Dim FirmaElectronica As String = String.Empty
        Dim CadenaFicheros = String.Empty
        Dim NumeroFicherosRecibidos = String.Empty
        Dim CadenaFichero = String.Empty
        Dim NombreFichero As String = String.Empty

        Dim xmlDoc As New XmlDocument
        Dim OManejoXml As New ManejoXml
        Dim OXmlTexto As New XmlTexto

        Try
            ' Cleared first so that a True result leaves CadError empty.
            CadError = String.Empty
            Inicializa()

            ' Checked up front so that a missing path produces the localized FicheroNoExiste
            ' message before any XML loading is attempted.
            If Not File.Exists(PathFicheroeDoc) Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.FicheroNoExiste, PathFicheroeDoc, Nothing, Nothing))
            End If

            'cogemos todo el contenido del eDoc
            xmlDoc = OManejoXml.NormalizarXMLeDoc(PathFicheroeDoc, "UTF-8")
            ' Only the XML text is kept; all later reads search this string through XmlTexto
            ' rather than the DOM, which is dropped on the next line.
            _strXml = xmlDoc.InnerXml
            xmlDoc = Nothing

            '********************************************************************
            'Validamos que tenga el nodo eDoc
            If Not OXmlTexto.LeeNodo(_strXml, "RENTERIX-eDoc", CadenaEDOC, False, CadenaRENTERIX_eDoc) Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc", Nothing, Nothing))
            End If
            ' CadenaRENTERIX_eDoc, passed as the last argument of the previous LeeNodo call, is
            ' the text searched here; a missing attribute rejects the file.
            If Not OXmlTexto.LeeAtributo(CadenaRENTERIX_eDoc, "Codigo_Registro", CodigoRegistro) Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElAtributo, "RENTERIX-eDoc : Codigo_Registro", Nothing, Nothing))
            End If

            _Codigo_Registro = CodigoRegistro
            ' A non-empty ForzarCodigoRegistro in the development configuration replaces the code
            ' read from the file, but the attribute must still exist, since its absence already
            ' threw above.
            If Not Util.Formato.ValorNulo(Configuracion.Desarrollo.ForzarCodigoRegistro) Then
                _Codigo_Registro = Configuracion.Desarrollo.ForzarCodigoRegistro
            End If

            '********************************************************************
            'Validamos que tenga el nodo Datos_PRIVADO
            If Not OXmlTexto.LeeNodo(CadenaEDOC, "Datos_PRIVADO", CadenaDatos_PRIVADO, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO", Nothing, Nothing))
            End If

            '********************************************************************
            'Validamos que tenga el nodo Envio_Tramite
            If Not OXmlTexto.LeeNodo(CadenaDatos_PRIVADO, "Envio_Tramite", CadenaEnvio_Tramite, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite", Nothing, Nothing))
            End If

            '********************************************************************
            'validamos que tenga el nodo Objetos
            If Not OXmlTexto.LeeNodo(CadenaEnvio_Tramite, "Objetos", CadenaObjetos, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite/Objetos", Nothing, Nothing))
            End If
            ' Objetos is required and stored whole; Sociedades is then searched only within it.
            _Objetos = CadenaObjetos

            '********************************************************************
            'validamos que tenga el nodo Sociedades
            If Not OXmlTexto.LeeNodo(CadenaObjetos, "Sociedades", CadenaSociedades, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite/Objetos/Sociedades", Nothing, Nothing))
            End If

            '********************************************************************
            'validamos que tenga el nodo Sociedad
            If Not OXmlTexto.LeeNodo(CadenaSociedades, "Sociedad", CadenaSociedad, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite/Objetos/Sociedades/Sociedad", Nothing, Nothing))
            End If

            '********************************************************************
            'validamos que tenga el nodo Denominacion_Social
            If Not OXmlTexto.LeeNodo(CadenaSociedad, "Denominacion_Social", CadenaDenominacion_Social, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite/Objetos/Sociedades/Sociedad/Denominacion_Social", Nothing, Nothing))
            End If
            ' Denominacion_Social is the only required company field. The lookups for CIF,
            ' Seccion, Hoja, Hoja_Bis and IUS ignore their result, so those values simply stay
            ' empty when absent.
            _SociedadDenominacion = CadenaDenominacion_Social

            '********************************************************************
            'leemos el nodo CIF (opcional)
            OXmlTexto.LeeNodo(CadenaSociedad, "CIF", CadenaCIF, False, "")
            _SociedadCIF = CadenaCIF

            '********************************************************************
            'leemos el nodo Seccion (opcional)
            OXmlTexto.LeeNodo(CadenaSociedad, "Seccion", CadenaSeccion, False, "")

            '********************************************************************
            'leemos el nodo Hoja (opcional)
            OXmlTexto.LeeNodo(CadenaSociedad, "Hoja", CadenaHoja, False, "")

            '********************************************************************
            'leemos el nodo Hoja_Bis (opcional)
            OXmlTexto.LeeNodo(CadenaSociedad, "Hoja_Bis", CadenaHoja_Bis, False, "")

            '********************************************************************
            'leemos el nodo IUS (opcional)
            OXmlTexto.LeeNodo(CadenaSociedad, "IUS", CadenaIUS, False, "")

            ' Builds one localized line per present value, each ending in a new line, with the
            ' denomination line always first. For example, a company with a denomination and a
            ' Hoja but no CIF, Seccion, Hoja_Bis or IUS gets exactly two lines.
            _SociedadDescripcionDetallada = Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadDenominacionSocial, _SociedadDenominacion, Nothing, Nothing) & Environment.NewLine
            If Not Util.Formato.ValorNulo(_SociedadCIF) Then _SociedadDescripcionDetallada &= Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadCIF, _SociedadCIF, Nothing, Nothing) & Environment.NewLine

            ' Seccion, Hoja, Hoja_Bis and IUS appear only in this description; no field keeps them
            ' on their own.
            If Not Util.Formato.ValorNulo(CadenaSeccion) Then _SociedadDescripcionDetallada &= Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadSeccion, CadenaSeccion, Nothing, Nothing) & Environment.NewLine
            If Not Util.Formato.ValorNulo(CadenaHoja) Then _SociedadDescripcionDetallada &= Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadHoja, CadenaHoja, Nothing, Nothing) & Environment.NewLine
            If Not Util.Formato.ValorNulo(CadenaHoja_Bis) Then _SociedadDescripcionDetallada &= Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadHojaBis, CadenaHoja_Bis, Nothing, Nothing) & Environment.NewLine
            If Not Util.Formato.ValorNulo(CadenaIUS) Then _SociedadDescripcionDetallada &= Idioma.ObtenerMensaje(cIdioma.enumMensajes.SociedadIUS, CadenaIUS, Nothing, Nothing) & Environment.NewLine

            '********************************************************************
            'Validamos que tenga el nodo Identificacion_Documento
            If Not OXmlTexto.LeeNodo(CadenaEnvio_Tramite, "Identificacion_Documento", CadenaIdentificacion_Documento, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "RENTERIX-eDoc/Datos_PRIVADO/Envio_Tramite/Identificacion_Documento", Nothing, Nothing))
            End If
            ' Identificacion_Documento is required and stored whole, while its children
            ' Numero_Documento and Fecha_Documento are optional and stay empty when missing.
            _Identificacion_Documento = CadenaIdentificacion_Documento

            OXmlTexto.LeeNodo(CadenaIdentificacion_Documento, "Tipo_Operacion", TipoOperacion, True, "")

            OXmlTexto.LeeNodo(CadenaIdentificacion_Documento, "Numero_Documento", CadenaNumero_Documento, False, "")
            _Numero_Documento = CadenaNumero_Documento

            OXmlTexto.LeeNodo(CadenaIdentificacion_Documento, "Fecha_Documento", CadenaFecha_Documento, False, "")
            _Fecha_Documento = CadenaFecha_Documento

            ' Each nested LeeNodo must succeed for the next one to run, so any missing level
            ' leaves _Numero_Entrada_Subsanada empty instead of failing validation.
            If OXmlTexto.LeeNodo(CadenaIdentificacion_Documento, "Entrada", CadenaEntrada, False, "") Then
                If OXmlTexto.LeeNodo(CadenaEntrada, "Tipo", CadenaEntrada_Tipo, False, "") Then
                    ' Only the exact text 2 enables the corrected entry number; values such as 1,
                    ' or an empty Tipo, skip it.
                    If CadenaEntrada_Tipo = "2" Then
                        If OXmlTexto.LeeNodo(CadenaEntrada, "NumEntradaMercantil", CadenaEntrada_AA, False, "") Then
                            If OXmlTexto.LeeNodo(CadenaEntrada_AA, "Libro", CadenaEntrada_Libro, False, "") Then
                                If OXmlTexto.LeeNodo(CadenaEntrada_AA, "Anyo", CadenaEntrada_Anyo, False, "") Then
                                    If OXmlTexto.LeeNodo(CadenaEntrada_AA, "Numero", CadenaEntrada_Numero, False, "") Then
                                        ' Joined with slashes in Libro/Anyo/Numero order; Libro
                                        ' 12, Anyo 21 and Numero 345 give 12/21/345.
                                        _Numero_Entrada_Subsanada = CadenaEntrada_Libro & "/" & CadenaEntrada_Anyo & "/" & CadenaEntrada_Numero
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If


            '********************************************************************
            'leemos el nodo Identificacion_Presentante (opcional)
            If OXmlTexto.LeeNodo(CadenaEnvio_Tramite, "Identificacion_Presentante", CadenaIdentificacion_Presentante, False, "") Then
                ' Presentante and Datos_Contacto are looked up independently, so either may be
                ' present inside Identificacion_Presentante without the other.
                If OXmlTexto.LeeNodo(CadenaIdentificacion_Presentante, "Presentante", CadenaPresentante, False, "") Then
                    If OXmlTexto.LeeNodo(CadenaPresentante, "Tipo_Personalidad", CadenaTipo_Personalidad, False, "") Then
                        _Identificacion_PresentanteTipo_Personalidad = CadenaTipo_Personalidad
                    End If

                    If OXmlTexto.LeeNodo(CadenaPresentante, "Nombre", CadenaNombre, False, "") Then
                        _Identificacion_PresentanteNombre = CadenaNombre
                    End If

                    If OXmlTexto.LeeNodo(CadenaPresentante, "Apellidos", CadenaApellidos, False, "") Then
                        _Identificacion_PresentanteApellidos = CadenaApellidos
                    End If
                End If

                If OXmlTexto.LeeNodo(CadenaIdentificacion_Presentante, "Datos_Contacto", CadenaDatos_Contacto, False, "") Then
                    ' The field itself is the output argument here rather than a local variable.
                    OXmlTexto.LeeNodo(CadenaDatos_Contacto, "Correo_Electronico", _Identificacion_PresentanteCorreo_Electronico, False, "")
                End If
            End If

            '********************************************************************
            'Validamos que tenga el nodo Datos_Facturacion
            If Not OXmlTexto.LeeNodo(CadenaEnvio_Tramite, "Datos_Facturacion", CadenaDatos_Facturacion, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "Datos_Facturacion", Nothing, Nothing))
            End If
            ' Required. Its parsing is left to CargarDatos, which receives only this fragment; any
            ' exception it raises ends up in CadError through the Catch below.
            _Datos_Facturacion.CargarDatos(CadenaDatos_Facturacion)

            '********************************************************************
            'validamos que tenga el nodo Documentos
            If Not OXmlTexto.LeeNodo(CadenaEDOC, "Documentos", CadenaDocumentos, False, "") Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoExisteElNodo, "Documentos", Nothing, Nothing))
            End If
            ' Documentos was looked up in CadenaEDOC, as a sibling of Datos_PRIVADO rather than
            ' inside it. The counts kept below come from the Documento and Fichero nodes actually
            ' found.
            OXmlTexto.LeeAtributo(CadenaEDOC, "Numero_Documentos", NumeroDocumentosRecibidos)

            ' Local one-based position of the current document, used in error messages and as the
            ' array index; _NumeroDocumentos tracks the same value in the field.
            Dim NumeroDocumentos = 0

            ' Repeats until LeeNodo returns False for Documento within CadenaDocumentos.
            Do While OXmlTexto.LeeNodo(CadenaDocumentos, "Documento", CadenaDocumento, True, "")
                _NumeroDocumentos += 1
                NumeroDocumentos += 1
                ' Restarted for each document, so each entry of _NumeroFicherosPorDocumento holds
                ' that document's own file count.
                Dim NumeroFicheros As Integer = 0

                Dim DocumentoConFirma As Boolean = False
                OXmlTexto.LeeNodo(CadenaDocumento, "Firma_Electronica", FirmaElectronica, True, "")
                FirmaElectronica = FirmaElectronica.ToUpper
                ' Normalizes to S or N. After ToUpper, s and S become S, and anything else,
                ' including an empty value or Si, becomes N.
                If Not FirmaElectronica = "S" Then FirmaElectronica = "N"

                If FirmaElectronica = "S" Then
                    DocumentoConFirma = True
                End If

                OXmlTexto.LeeAtributo(CadenaDocumento, "Numero_Ficheros", NumeroFicherosRecibidos)

                ' Every document must have a Ficheros node; the message names the document by its
                ' one-based position.
                If Not OXmlTexto.LeeNodo(CadenaDocumento, "Ficheros", CadenaFicheros, True, "") Then
                    Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.DocumentoNoExisteNodo, NumeroDocumentos.ToString, "Ficheros", Nothing))
                End If


                ' Each file is counted before its name is checked, so the number in an error
                ' message is the failing file's one-based place within this document.
                Do While OXmlTexto.LeeNodo(CadenaFicheros, "Fichero", CadenaFichero, True, "")
                    _NumeroFicheros += 1
                    NumeroFicheros += 1
                    ' Every file of a signed document counts, so a signed document with three
                    ' files adds three.
                    If DocumentoConFirma Then _NumeroFicherosConFirma += 1

                    If Not OXmlTexto.LeeNodo(CadenaFichero, "Nombre_Fichero", NombreFichero, False, "") Then
                        Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.DocumentoFicheroNoExisteNodoONoTieneValor, NumeroDocumentos.ToString, NumeroFicheros.ToString, "Nombre_Fichero"))
                    End If
                    ' Nombre_Fichero is used as the path exactly as given; File.Exists and FileLen
                    ' resolve a relative name against the process's current directory.
                    Dim PathFichero As String = NombreFichero

                    ' A Nombre_Fichero node that is present but empty gets the same message as a
                    ' missing one.
                    If Util.Formato.ValorNulo(PathFichero) Then
                        Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.DocumentoFicheroNoExisteNodoONoTieneValor, NumeroDocumentos.ToString, NumeroFicheros.ToString, "Nombre_Fichero"))
                    End If

                    If Not File.Exists(PathFichero) Then
                        Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.DocumentoFicheroFicheroNoExiste, NumeroDocumentos.ToString, NumeroFicheros.ToString, PathFichero))
                    End If

                    ' FileLen returns the size in bytes as a Long, so totals beyond the Integer
                    ' range still fit.
                    _TamanioFicheros += FileLen(PathFichero)
                    ' The extension comparison ignores case through ToUpper. A 1000-byte
                    ' report.Zip adds 1000 to both totals, while report.zip.bak adds only to
                    ' _TamanioFicheros.
                    If Path.GetExtension(PathFichero).ToUpper = ".ZIP" Then _TamanioFicherosZip += FileLen(PathFichero)
                Loop

                ' A Ficheros node with no Fichero children is rejected, so every stored
                ' per-document count is at least 1.
                If NumeroFicheros = 0 Then
                    Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NodoFicherosSinNingunFichero, NumeroDocumentos.ToString, Nothing, Nothing))
                End If

                ' ReDim Preserve with upper bound NumeroDocumentos grows the array to
                ' NumeroDocumentos plus one elements and keeps earlier counts. Two documents with
                ' 3 and 1 files leave {0, 3, 1}.
                ReDim Preserve _NumeroFicherosPorDocumento(NumeroDocumentos)
                _NumeroFicherosPorDocumento(NumeroDocumentos) = NumeroFicheros

            Loop
            ' A Documentos node without any Documento child is rejected only after the loop, since
            ' the count is known only at that point.
            If _NumeroDocumentos = 0 Then
                Throw New Exception(Idioma.ObtenerMensaje(cIdioma.enumMensajes.NodoDocumentosSinNingunDocumento, Nothing, Nothing, Nothing))
            End If

            Return True

        Catch ex As Exception
            ' Any exception from the checks above, including those from CargarDatos or file
            ' access, becomes the returned message. Fields filled before the failure are not reset
            ' here, so their values should be ignored when the result is False.
            CadError = ex.Message
            Return False
        End Try

    End Function

End Class
