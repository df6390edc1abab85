' Carries a filing to the service: FirmaEnvio validates the input XML, has the user pick a
' certificate, obtains a procedure id, asks for confirmation, then signs, zips and sends inside a
' progress worker and writes the reply files; Reenvio resends an existing zip instead. The
' filing's state lives in MGeneral.Tramite, which FirmaEnvio and Reenvio replace at the start, and
' most failing steps record their code there via AsignaRespuesta before returning False. The
' worker reports back only through two flags, read after the progress window returns. Each entry's
' Finally copies the recorded code out and builds the summary XML; the Desarrollo variants store
' forced settings and delegate.
Imports System.ComponentModel

''' <summary>
''' Each call to FirmaEnvio or Reenvio replaces MGeneral.Tramite and resets the worker fields, so
''' calls on this class must not overlap.
''' </summary>
Public Class FirmaEnvio

    ''' <summary>
    ''' Result codes copied to the caller's CodigoRespuesta and written as an integer into the
    ''' CodigoRespuesta node of the response XML. 0 is success, 1 to 17 are failures of a particular
    ''' step, 100 to 105 mean the user cancelled a step, and 999 covers anything unexpected,
    ''' including failed initialisation; a caller can tell a cancellation from an error by the range
    ''' alone.
    ''' </summary>
    Public Enum eCodigoRespuesta
        ''' <summary>
        ''' Assigned only at the very end of FirmaEnvio or Reenvio, after the response files exist;
        ''' every earlier exit leaves a non-zero code.
        ''' </summary>
        Correcta = 0
        ErrorParametrosEntrada = 1
        ErroreDocEntrada = 2
        ErrorTamanioMaximoSuperado = 3
        ErrorSolicitarTramite = 4
        ErroreDocRespuestaSolicitarTramite = 5
        ErrorSeleccionCertificados = 6
        ErrorConfirmacionEnvio = 7
        ErrorFirmaEnvio = 8
        ErrorFirmareDocMemoriaInsuficiente = 9
        ErrorFirmareDocSolicitarTimeStamp = 10
        ErrorFirmareDocOtro = 11
        ErrorGenerarZip = 12
        ErrorEnviarTramite = 13
        ErrorProcesarRespuestaEnvioTramiteCorrecto = 14
        ErrorEnvioTramiteCorrectoSinNE = 15
        ErrorExtraerZip = 16
        ErrorReenvio = 17

        ''' <summary>
        ''' Cancellation codes are always recorded with an empty description, because there is no
        ''' error message to carry.
        ''' </summary>
        SeleccionCertificadosCancelado = 100
        ConfirmacionEnvioCancelado = 101
        FirmareDocCancelada = 102
        GenerarZipCancelado = 103
        EnviarTramiteCancelado = 104
        ExtraerZipCancelado = 105

        ''' <summary>
        ''' Starting value of every filing, so a path that returns False without recording anything,
        ''' such as an early exit of ValidarTamanioMaximoEnvio, still reports 999.
        ''' </summary>
        ErrorNoContemplado = 999
    End Enum

    ''' <summary>
    ''' Filled by cComunicaciones.EnviarTramite after each attempt and stored in
    ''' MGeneral.Tramite.EnvioReintentable. It decides whether the send loops offer the user another
    ''' attempt, and which EnvioReintentable node GenerarXmlRespuesta writes when a completed
    ''' attempt failed.
    ''' </summary>
    Public Enum eEnvioReintentable
        NoActivo = 0
        Reintentable = 1
        NoReintentable = 2
    End Enum

    ''' <summary>
    ''' Tells the shared DoWork handler which sequence of steps to run; it must be set before the
    ''' progress worker is started.
    ''' </summary>
    Private Enum eOperacionProgreso
        FirmaYEnvio = 1
        Reenvio = 2

    End Enum

    ''' <summary>
    ''' Becomes True once CargaGlobales succeeds; later Inicializa calls return at once, which lets
    ''' the Desarrollo wrappers initialise and then call an entry method that initialises again
    ''' without reloading.
    ''' </summary>
    Private _claseinicializada As Boolean
    ''' <summary>
    ''' Set by DoWork once the zip is available: created in FirmaEnvio, extracted from in Reenvio.
    ''' Reset at the start of each entry call and passed to GenerarXmlRespuesta to decide whether
    ''' NombreFicheroDPRZip is filled.
    ''' </summary>
    Private _zipgeneradocorrectamente As Boolean = False
    ''' <summary>
    ''' Set by DoWork once the send succeeded. With the flag above it is the only success signal the
    ''' entry methods read from the worker, and it decides whether the NE and acknowledgement file
    ''' names are reported.
    ''' </summary>
    Private _zipenvidadocorrectamente As Boolean = False
    ''' <summary>
    ''' Outcome of GenerarFicherosRespuestaCorrecta, assigned and checked in the same step of each
    ''' entry method.
    ''' </summary>
    Private _ficherosrespuestageneradoscorrectamente As Boolean = False

    ''' <summary>
    ''' Progress worker of the current operation, Nothing outside the sign-and-send phase, which is
    ''' why CargarDatosReenvioDelDPR tests it before use. It is handed to signing, zipping,
    ''' unzipping and sending so they can report progress, and the zip and send calls report a user
    ''' cancel through their return codes.
    ''' </summary>
    Private WithEvents _vprogreso As cProgreso = Nothing
    Private _operacionprogreso As eOperacionProgreso


    ''' <summary>
    ''' Runs the long steps on the progress worker in an order where each step needs the file the
    ''' previous one produced: sign into the DPR, zip it, check the zip size, send; or, for a
    ''' resend, check size, extract the DPR, load its data, send. Any failure sets e.Cancel and
    ''' returns, leaving the flags False, and the recorded code is whatever the failing step
    ''' assigned, or 999 from the Catch.
    ''' </summary>
    Private Sub _vprogreso_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _vprogreso.DoWork
        Try
            'Acciones que realizar en el progreso: generación de ZIP --------------------------------
            _zipgeneradocorrectamente = False
            _zipenvidadocorrectamente = False

            Select Case _operacionprogreso
                Case eOperacionProgreso.FirmaYEnvio

                    'Generación DPR
                    Dim feDoc = New cFirmaeDoc()
                    ' The signer gets the worker to report progress and is disposed on both
                    ' outcomes before the branch continues or cancels.
                    If feDoc.FirmareDoc(_vprogreso) Then
                        feDoc.Dispose()
                    Else
                        feDoc.Dispose()
                        e.Cancel = True
                        Return
                    End If

                    'Genera el Zip
                    _zipgeneradocorrectamente = GeneraZip()
                    ' The zip is built from the DPR just signed; a False here means GeneraZip
                    ' already recorded a cancel or error code.
                    If Not _zipgeneradocorrectamente Then
                        e.Cancel = True
                        Return
                    End If

                    'Valida el tamaño máximo
                    If Not ValidarTamanioMaximoEnvio() Then
                        ' Checked after zipping because the limit applies to the compressed file
                        ' that is actually sent, not to the input.
                        e.Cancel = True
                        Return
                    End If

                    'Envio Zip
                    _zipenvidadocorrectamente = EnviarTramite()
                    ' The entry method looks at this flag, not at e.Cancel, to decide whether the
                    ' send happened.
                    If Not _zipenvidadocorrectamente Then
                        e.Cancel = True
                        Return
                    End If
                ' A resend starts from an existing zip, so the size check comes first and nothing
                ' is signed.
                Case eOperacionProgreso.Reenvio

                    'Valida el tamaño máximo
                    If Not ValidarTamanioMaximoEnvio() Then
                        e.Cancel = True
                        Return
                    End If

                    'Extrae el DPR del Zip
                    _zipgeneradocorrectamente = ExtraeZip()
                    ' In this branch the flag means the DPR was extracted, and it is what later
                    ' fills NombreFicheroDPRZip in the response.
                    If Not _zipgeneradocorrectamente Then
                        e.Cancel = True
                        Return
                    End If

                    'Obtener los certificados
                    If Not CargarDatosReenvioDelDPR() Then
                        ' Needs the DPR just extracted; the called method deletes or empties that
                        ' DPR file whatever its outcome.
                        e.Cancel = True
                        Return
                    End If

                    'Envio Zip
                    _zipenvidadocorrectamente = ReenviarTramite()
                    ' Sends the same zip with the access code given to Reenvio instead of a
                    ' presenter taken from an eDoc.
                    If Not _zipenvidadocorrectamente Then
                        e.Cancel = True
                        Return
                    End If
            End Select

        Catch ex As Exception
            ' An exception that no step handled replaces any code recorded so far with 999 and the
            ' exception message.
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorNoContemplado, ex.Message)
            e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads the globals once per instance. A failure is not remembered, so the next call tries
    ''' CargaGlobales again; caderror carries the reason back for the caller to record.
    ''' </summary>
    Private Function Inicializa(ByRef caderror As String) As Boolean
        If _claseinicializada Then
            Return True
        End If

        If Not MGeneral.CargaGlobales(caderror) Then
            Return False
        End If

        _claseinicializada = True
        Return True

    End Function

    ''' <summary>
    ''' Shows the certificate form modally and reads the outcome from the shared
    ''' MGeneral.RetornoFormulario.Retorno, not from the dialog result. A False outcome records
    ''' SeleccionCertificadosCancelado (100) and an exception records ErrorSeleccionCertificados
    ''' (6). FirmaEnvio uses MGeneral.Tramite.CertificadoMensaje right after a True, so a
    ''' certificate must be in place by then.
    ''' </summary>
    Private Function SeleccionarCertificados() As Boolean
        Try

            Using _frmSeleccionCertificados As New frmSeleccionCertificados
                _frmSeleccionCertificados.WindowState = FormWindowState.Normal
                _frmSeleccionCertificados.StartPosition = FormStartPosition.CenterScreen
                _frmSeleccionCertificados.ShowDialog()
                _frmSeleccionCertificados.Dispose()
            End Using

            ' The same shared flag is read again by ConfirmarEnvio for its own form.
            If MGeneral.RetornoFormulario.Retorno Then
                Return True
            End If

            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.SeleccionCertificadosCancelado, String.Empty)
            Return False

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorSeleccionCertificados, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as SeleccionarCertificados for the confirmation form, shown after a procedure
    ''' id has been obtained; a False outcome records ConfirmacionEnvioCancelado (101), an exception
    ''' ErrorConfirmacionEnvio (7), and FirmaEnvio then stops before anything is signed.
    ''' </summary>
    Private Function ConfirmarEnvio() As Boolean
        Try
            Using _frmConfirmarEnvio As New frmConfirmarEnvio
                _frmConfirmarEnvio.WindowState = FormWindowState.Normal
                _frmConfirmarEnvio.StartPosition = FormStartPosition.CenterScreen
                _frmConfirmarEnvio.ShowDialog()
                _frmConfirmarEnvio.Dispose()
            End Using

            If MGeneral.RetornoFormulario.Retorno Then
                Return True
            End If

            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ConfirmacionEnvioCancelado, String.Empty)
            Return False

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorConfirmacionEnvio, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the FirmaEnvio inputs in order: required parameters, file existence, extension, read
    ''' access, eDoc content, total size, and finally the output file names. Plain checks throw and
    ''' are all recorded as ErrorParametrosEntrada (1). The eDoc validation and the size check
    ''' record their own codes and return False without throwing, so the Catch does not overwrite
    ''' them.
    ''' </summary>
    Private Function ValidarEntrada() As Boolean
        Dim _CadError As String = String.Empty
        Try
            ' ValorNulo decides what counts as missing; VersionAplicacion and TipoSolicitud are
            ' later sent in SolicitarTramite and CodigoAplicacion in every send.
            If Util.Formato.ValorNulo(MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "CodigoAplicacion"))
            End If

            If Util.Formato.ValorNulo(MGeneral.Tramite.ParametrosEntrada.VersionAplicacion) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "VersionAplicacion"))
            End If

            If Util.Formato.ValorNulo(MGeneral.Tramite.ParametrosEntrada.TipoSolicitud) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "TipoSolicitud"))
            End If

            If Util.Formato.ValorNulo(MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "PathFicheroeDoc"))
            End If

            ' Existence is tested before the extension and access checks, so a missing file is
            ' reported as FicheroNoExiste rather than as an access failure.
            If IO.File.Exists(MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc) = False Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FicheroNoExiste, MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc))
            End If

            ' Case-insensitive: GetExtension keeps the dot and ToUpper folds case, so data.xml and
            ' data.XmL both pass, while a name with no extension gives an empty string and fails.
            If IO.Path.GetExtension(MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc).ToUpper <> ".XML" Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ErrorFormatoFicheroEntrada, ".XML"))
            End If

            'Espera 5 seg. a la disponibilidad del fichero de entrada (xml) a consultar.
            If Util.Ficheros.FicheroHayAccesoLectura(MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc, 5000) = False Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.NoHayAccesoDeLecturaAlFichero, MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc))
            End If

            'Validamos que sea un XML eDoc válido y cargamos el xml para poder guardar datos en la clase "eDocEntrada" 
            'que usaremos para generar el GENDOC, el ZIP y el envío del ZIP mediante WS
            If Not MGeneral.Tramite.eDocEntrada.Validar(MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc, _CadError) Then
                ' Returned rather than thrown, so ErroreDocEntrada (2) is not replaced by
                ' ErrorParametrosEntrada in the Catch.
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErroreDocEntrada, _CadError)
                Return False
            End If

            'Validamos el tamaño máximo para el zip
            If Not ValidarTamanioMaximoFicherosEntrada() Then
                ' Must follow the eDoc validation, since the size comes from eDocEntrada loaded
                ' there; on failure it has already recorded its own code.
                Return False
            End If

            'Se valida el XmlEntrada y se obtienen los siguientes datos: MGeneral.Tramite.Codigo_Registro, 
            'MGeneral.Tramite.Numero_Documento, MGeneral.Tramite.Fecha_Documento, el listado de ficheros
            'y el nombre del fichero zip correspondiente.
            If Not MGeneral.Tramite.AsignaFicherosSalida(_CadError) Then
                ' Thrown so the reason from AsignaFicherosSalida is recorded as
                ' ErrorParametrosEntrada with its message.
                Throw New Exception(_CadError)
            End If

            Return True

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorParametrosEntrada, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Compares the zip at MGeneral.Tramite.PathFicheroZip with MegaBytesMaximosEnvio in whole
    ''' megabytes. An empty path or a missing file returns False without recording a code, so the
    ''' filing keeps whatever code it had; a limit of zero or less disables the check. An exception
    ''' is recorded as ErrorGenerarZip (12) in both the signing and the resend branch.
    ''' </summary>
    Private Function ValidarTamanioMaximoEnvio() As Boolean
        Try
            MGeneral.Log(cLog.enumNivelLog.Normal, "ZIP: " & MGeneral.Tramite.PathFicheroZip)

            'Valida si el control está definido
            If Util.Formato.ValorNulo(MGeneral.Tramite.PathFicheroZip) Then
                Return False
            End If

            'Valida el DPR
            If Not IO.File.Exists(MGeneral.Tramite.PathFicheroZip) Then
                Return False
            End If

            'Si no está definido el máximo, entonces correcto
            If MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio <= 0 Then
                Return True
            End If

            'Si está definido el máximo, entonces se valida
            Dim a_MegasFicherosZip As Integer = CInt(Fix(FileLen(MGeneral.Tramite.PathFicheroZip) / 1024 / 1024))
            ' Megabytes are truncated with Fix, so the limit is exceeded only from the next whole
            ' megabyte: with a limit of 5, a zip of 6,291,455 bytes counts as 5 and passes, while
            ' 6,291,456 bytes counts as 6 and fails. The measured size and the limit go to
            ' AsignaRespuesta as extra arguments.
            If a_MegasFicherosZip > MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorTamanioMaximoSuperado, String.Empty, a_MegasFicherosZip, MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio)
                Return False
            End If
            Return True

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorGenerarZip, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same whole-megabyte rule as ValidarTamanioMaximoEnvio, applied before any certificate is
    ''' requested, to the size eDocEntrada reports through TamanioFicherosZip, so an input already
    ''' too large is rejected early. Exceptions are recorded as ErrorParametrosEntrada because it
    ''' runs inside input validation.
    ''' </summary>
    Private Function ValidarTamanioMaximoFicherosEntrada() As Boolean
        Try
            'Si no está definido el máximo, entonces correcto
            If MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio <= 0 Then
                Return True
            End If

            'Si está definido el máximo, entonces se valida
            Dim a_MegasFicherosZip As Integer = CInt(Fix(MGeneral.Tramite.eDocEntrada.TamanioFicherosZip() / 1024 / 1024))
            If a_MegasFicherosZip > MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorTamanioMaximoSuperado, String.Empty, a_MegasFicherosZip, MGeneral.Configuracion.Servicio.MegaBytesMaximosEnvio)
                Return False
            End If
            Return True
        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorParametrosEntrada, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the signed zip under the procedure id from SolicitarTramite, repeating on the user's
    ''' request. The presenter's access NIF is always sent, while name, surnames and email are sent
    ''' only when that presenter is marked as pending them, and are otherwise empty strings. On
    ''' success the service's reply XML is stored in strXmleDocRespuestaNE for
    ''' GenerarFicherosRespuestaCorrecta; the communications object is disposed in Finally on every
    ''' path.
    ''' </summary>
    Private Function EnviarTramite() As Boolean
        Dim enviotramitecorrecto As Boolean
        ' Built from the certificate chosen in the certificate form, so this must run after
        ' SeleccionarCertificados.
        Dim _cComunicaciones = New cComunicaciones(MGeneral.Tramite.CertificadoMensaje.Certificate2)

        Try
            Dim strXmlRespuesta As String = String.Empty
            Dim enviocompletado As Boolean = False
            Dim Error_Reintentable As eEnvioReintentable
            Dim resolver_reintentar_envio As MsgBoxResult
            Dim cadPresentanteNombre As String = String.Empty
            Dim cadPresentanteApellidos As String = String.Empty
            Dim cadPresentanteCorreo As String = String.Empty


            MGeneral.Log(cLog.enumNivelLog.Normal, "Tramite.Id_Tramite: " & MGeneral.Tramite.Id_Tramite)

            Dim oDocIdentificacionPresentante As ceDocIdentificacionPresentante

            ' Takes the entry at the selected index; an index outside the list throws and is
            ' recorded as ErrorEnviarTramite through the Catch.
            oDocIdentificacionPresentante = MGeneral.Tramite.Lista_Identificacion_Presentante(MGeneral.Tramite.IndiceListaIdentificacion_Presentante_Seleccionado)

            If oDocIdentificacionPresentante.PendienteCompletarNombre = True Then

                ' Personality type 1 sends name and surnames, type 2 only the name; any other
                ' value leaves both empty even when completion is pending.
                If oDocIdentificacionPresentante.Tipo_Personalidad = "1" Then
                    cadPresentanteNombre = MGeneral.Tramite.PresentanteNombreConfirmado
                    cadPresentanteApellidos = MGeneral.Tramite.PresentanteApellidosConfirmados
                End If

                If oDocIdentificacionPresentante.Tipo_Personalidad = "2" Then
                    cadPresentanteNombre = MGeneral.Tramite.PresentanteNombreConfirmado
                End If

            End If

            If oDocIdentificacionPresentante.PendienteCompletarCorreoElectronico = True Then
                cadPresentanteCorreo = MGeneral.Tramite.PresentanteCorreoElectronicoConfirmado
            End If


            ' One iteration per attempt. Completion and retry state are copied into
            ' MGeneral.Tramite before deciding, so GenerarXmlRespuesta sees the last attempt.
            ' Trace: an attempt that fails with enviocompletado True and NoActivo, answered Yes by
            ' the user, loops and calls EnviarTramite again with the same arguments; answered No,
            ' it returns False.
            Do While True
                enviotramitecorrecto = _cComunicaciones.EnviarTramite(MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion, MGeneral.Tramite.Id_Tramite, oDocIdentificacionPresentante.COD_ACCESONIF, MGeneral.Configuracion.eDocCabecera.Tipo_Registro, MGeneral.Tramite.eDocEntrada.Codigo_Registro, MGeneral.Tramite.PathFicheroZip, MGeneral.Tramite.eDocEntrada.Numero_Documento, MGeneral.Tramite.eDocEntrada.Fecha_Documento, cadPresentanteNombre, cadPresentanteApellidos, cadPresentanteCorreo, _vprogreso, strXmlRespuesta, enviocompletado, Error_Reintentable)
                MGeneral.Tramite.EnvioTramiteCompletado = enviocompletado
                MGeneral.Tramite.EnvioReintentable = Error_Reintentable

                If enviotramitecorrecto Then
                    'Todo correcto
                    Exit Do
                Else
                    ' A user cancel is recognised from the communications object's own code and
                    ' recorded as EnviarTramiteCancelado (104) with no prompt.
                    Select Case _cComunicaciones.CodigoRespuesta

                        Case cComunicaciones.eCodigoRespuesta.EnvioCancelado
                            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.EnviarTramiteCancelado, String.Empty)
                            Return False
                        Case Else

                            'Error en el envío del trámite
                            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorEnviarTramite, _cComunicaciones.DescripcionError)

                            'Si el trámite se ha enviado entonces se puede reintentar
                            If Not enviocompletado Then
                                ' ErrorEnviarTramite has just been recorded; an attempt that did
                                ' not complete is never offered again.
                                Return False
                            Else
                                ' NoReintentable shows the error and stops; NoActivo and
                                ' Reintentable both ask the user, and Yes repeats the loop. On No,
                                ' NoActivo returns at once while Reintentable leaves the loop and
                                ' returns False below, so both end with ErrorEnviarTramite (13)
                                ' recorded.
                                Select Case Error_Reintentable
                                    Case eEnvioReintentable.NoReintentable
                                        MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.ErrorEnvioNoReintentable, MessageBoxIcon.Error, MessageBoxButtons.OK, _cComunicaciones.DescripcionError)
                                        Return False
                                    Case eEnvioReintentable.NoActivo
                                        resolver_reintentar_envio = MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DeseaReintentarElEnvio, MessageBoxIcon.Question, MessageBoxButtons.YesNo, _cComunicaciones.DescripcionError)
                                        If resolver_reintentar_envio = MsgBoxResult.No Then
                                            Return False
                                        End If
                                    Case eEnvioReintentable.Reintentable
                                        resolver_reintentar_envio = MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DeseaReintentarElEnvio, MessageBoxIcon.Question, MessageBoxButtons.YesNo, _cComunicaciones.DescripcionError)
                                        If resolver_reintentar_envio = MsgBoxResult.No Then
                                            Exit Do
                                        End If
                                End Select
                            End If
                    End Select
                End If
            Loop

            ' Reached after success or after Exit Do on a declined Reintentable prompt; only
            ' success leaves enviotramitecorrecto True.
            If Not enviotramitecorrecto Then
                Return False
            End If


            'Si se ha enviado el trámite correctamente, entonces añadimos los datos que hemos obtenido
            MGeneral.Tramite.strXmleDocRespuestaNE = strXmlRespuesta

            Return True

        Catch ex As Exception
            ' An exception gets the same code 13 as a reported send failure, so the two differ
            ' only in the description.
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorEnviarTramite, ex.Message)
            Return False
        Finally
            _cComunicaciones.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the extracted DPR without its attached documents through meDoc.ObtenerXmlSinDocumentos
    ''' and hands that XML to MGeneral.Tramite.CargarDatosReenvioDelDPR, which fills the data the
    ''' resend needs. Both a reported failure and an exception are recorded as ErroreDocEntrada (2).
    ''' The Finally deletes or empties the DPR on every outcome, so this must run after ExtraeZip
    ''' and the DPR cannot be read again afterwards.
    ''' </summary>
    Private Function CargarDatosReenvioDelDPR() As Boolean
        Try
            'Escribir los datos de negocio y firmas del DPR en 2 xml temporales y cargarlos
            MGeneral.Log(cLog.enumNivelLog.Normal, "Tramite.PathFicheroDPR: " & MGeneral.Tramite.PathFicheroDPR)


            ' The progress object exists only while an operation runs; 2/3 is the overall stage
            ' shown to the user for this step.
            If _vprogreso IsNot Nothing Then
                _vprogreso.IniciarProcesoSinValorMaximo()
                _vprogreso.ActualizarProgreso(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.CargandoDatos))
                _vprogreso.ActualizarProgresoGeneral("2/3")
            End If

            Dim _DatosReenvio As String = meDoc.ObtenerXmlSinDocumentos(MGeneral.Tramite.PathFicheroDPR)
            Dim CadError As String = ""
            If MGeneral.Tramite.CargarDatosReenvioDelDPR(_DatosReenvio, CadError) = False Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErroreDocEntrada, CadError)
                Return False
            End If
            Return True
        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErroreDocEntrada, ex.Message)
            Return False
        Finally
            BorraXmlTemporal()
        End Try
    End Function

    ''' <summary>
    ''' Same attempt loop and retry rules as EnviarTramite, but the access NIF comes from
    ''' ParametrosReenvio, as passed to Reenvio, and empty strings are sent for presenter name,
    ''' surnames and email. On success the reply goes to strXmleDocRespuestaNE exactly as in a first
    ''' send.
    ''' </summary>
    Private Function ReenviarTramite() As Boolean
        Dim enviotramitecorrecto As Boolean
        Dim _cComunicaciones = New cComunicaciones(MGeneral.Tramite.CertificadoMensaje.Certificate2)

        Try
            Dim strXmlRespuesta As String = String.Empty
            Dim enviocompletado As Boolean = False
            Dim Error_Reintentable As eEnvioReintentable
            Dim resolver_reintentar_envio As MsgBoxResult


            MGeneral.Log(cLog.enumNivelLog.Normal, "Tramite.Id_Tramite: " & MGeneral.Tramite.Id_Tramite)


            Do While True
                ' Reenvio loads no eDoc input file, so the eDocEntrada values sent here are only
                ' those set by the earlier resend steps.
                enviotramitecorrecto = _cComunicaciones.EnviarTramite(MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion, MGeneral.Tramite.Id_Tramite, MGeneral.Tramite.ParametrosReenvio.CodAccesoNIF, MGeneral.Configuracion.eDocCabecera.Tipo_Registro, MGeneral.Tramite.eDocEntrada.Codigo_Registro, MGeneral.Tramite.PathFicheroZip, MGeneral.Tramite.eDocEntrada.Numero_Documento, MGeneral.Tramite.eDocEntrada.Fecha_Documento, "", "", "", _vprogreso, strXmlRespuesta, enviocompletado, Error_Reintentable)
                MGeneral.Tramite.EnvioTramiteCompletado = enviocompletado
                MGeneral.Tramite.EnvioReintentable = Error_Reintentable

                If enviotramitecorrecto Then
                    'Todo correcto
                    Exit Do
                Else
                    Select Case _cComunicaciones.CodigoRespuesta
                        Case cComunicaciones.eCodigoRespuesta.EnvioCancelado
                            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.EnviarTramiteCancelado, String.Empty)
                            Return False
                        Case Else
                            'Error en el envío del trámite
                            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorEnviarTramite, _cComunicaciones.DescripcionError)
                            'Si el trámite se ha enviado entonces se puede reintentar
                            If Not enviocompletado Then
                                Return False
                            Else
                                Select Case Error_Reintentable
                                    Case eEnvioReintentable.NoReintentable
                                        MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.ErrorEnvioNoReintentable, MessageBoxIcon.Error, MessageBoxButtons.OK, _cComunicaciones.DescripcionError)
                                        Return False
                                    Case eEnvioReintentable.NoActivo
                                        resolver_reintentar_envio = MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DeseaReintentarElEnvio, MessageBoxIcon.Question, MessageBoxButtons.YesNo, _cComunicaciones.DescripcionError)
                                        If resolver_reintentar_envio = MsgBoxResult.No Then
                                            Return False
                                        End If
                                    Case eEnvioReintentable.Reintentable
                                        resolver_reintentar_envio = MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.DeseaReintentarElEnvio, MessageBoxIcon.Question, MessageBoxButtons.YesNo, _cComunicaciones.DescripcionError)
                                        If resolver_reintentar_envio = MsgBoxResult.No Then
                                            Exit Do
                                        End If
                                End Select
                            End If
                    End Select
                End If
            Loop

            If Not enviotramitecorrecto Then
                Return False
            End If


            'Si se ha enviado el trámite correctamente, entonces añadimos los datos que hemos obtenido
            MGeneral.Tramite.strXmleDocRespuestaNE = strXmlRespuesta

            Return True

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorEnviarTramite, ex.Message)
            Return False
        Finally
            _cComunicaciones.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns the service reply into files after a successful send: it saves the reply as the NE
    ''' file in UTF-8, takes the Base64 text of its Contenido node and decodes it with ISO-8859-1
    ''' into the acknowledgement XML, then asks ReportePreviewService to build the acknowledgement
    ''' report. An empty reply records ErrorEnvioTramiteCorrectoSinNE (15); any other failure
    ''' records ErrorProcesarRespuestaEnvioTramiteCorrecto (14).
    ''' </summary>
    Private Function GenerarFicherosRespuestaCorrecta() As Boolean
        Dim txml As New Util.XmlTexto
        Dim PrimeraParte As String = String.Empty
        Dim SegundaParte As String = String.Empty
        Dim miBase64 As New Util.Base64
        Dim CadError As String = String.Empty
        Try

            ' Nothing is written to disk in this case, so the response XML names no NE file.
            If MGeneral.Tramite.strXmleDocRespuestaNE = String.Empty Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorEnvioTramiteCorrectoSinNE, String.Empty)
                Return False
            End If


            'Se guarda el xml
            txml.Contenido = MGeneral.Tramite.strXmleDocRespuestaNE
            ' Saved before decoding, so the NE file exists even if the acknowledgement step fails
            ' later.
            If Not txml.GuardarEnFichero(MGeneral.Tramite.PathFicheroNE, "UTF-8") Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ErrorAlCrearFichero, MGeneral.Tramite.PathFicheroNE))
            End If

            'Obtener el contenido
            txml.LeeNodo(MGeneral.Tramite.strXmleDocRespuestaNE, "Contenido", PrimeraParte)

            'Decodifica el contenido en base 64
            SegundaParte = miBase64.CadenaBase64ACadena(PrimeraParte, "ISO-8859-1")
            ' Kept in memory before the report is requested, and written to disk below if the
            ' report cannot be built.
            MGeneral.Tramite.strXmlAcuseEntrada = SegundaParte

            Dim oReportePreviewService As New ReportePreviewService
            ' When the report fails, the decoded XML is saved as a fallback file, yet the method
            ' still throws, so the filing ends with code 14 even if the fallback was saved;
            ' CadError holds the report error plus a file error if the save failed too.
            If oReportePreviewService.GenerarReporteAcuseEntrada(CadError) = False Then

                'Guardar xml
                Util.Ficheros.FicheroBorra(MGeneral.Tramite.PathFicheroAcuseEntrada)

                txml.Contenido = SegundaParte


                ' Only the extension and folder change: name.ext becomes name.Xml in
                ' ParametrosEntrada.PathFicheros, after the file at the old path was deleted. The
                ' property itself is updated, so GenerarXmlRespuesta reports the fallback name
                ' when that file exists.
                MGeneral.Tramite.PathFicheroAcuseEntrada = IO.Path.Combine(MGeneral.Tramite.ParametrosEntrada.PathFicheros, IO.Path.GetFileNameWithoutExtension(MGeneral.Tramite.PathFicheroAcuseEntrada) & ".Xml")
                If Not txml.GuardarEnFichero(MGeneral.Tramite.PathFicheroAcuseEntrada, "ISO-8859-1") Then
                    CadError = CadError & System.Environment.NewLine & MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ErrorAlCrearFichero, MGeneral.Tramite.PathFicheroAcuseEntrada)
                End If

                Throw New Exception(CadError)
            End If

            Return True

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorProcesarRespuestaEnvioTramiteCorrecto, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the summary returned to the caller as XML text under a RalvaRia-Respuesta root, one
    ''' tab-indented node per line: the numeric code, its description, Id_Tramite, the zip, NE and
    ''' acknowledgement file names, and retry data. It reads only MGeneral.Tramite and the two flags
    ''' passed in, and is called from the Finally of each entry method, so it must cover every
    ''' outcome.
    ''' </summary>
    Private Function GenerarXmlRespuesta(ByVal DprZipGenerado As Boolean, ByVal TramiteEnviadoCorrectamente As Boolean) As String
        Dim _txml As New Util.XmlTexto
        Dim cadFicheroNENombre As String = String.Empty
        Dim cadFicheroAcuseEntradaNombre As String = String.Empty
        _txml.EscribeInicioXml()
        _txml.EscribeTexto(System.Environment.NewLine, False)

        _txml.EscribeInicioNodo("RalvaRia-Respuesta", True)
        _txml.EscribeTexto(System.Environment.NewLine, False)

        _txml.EscribeTexto(vbTab, False)
        _txml.EscribeNodo("CodigoRespuesta", CInt(MGeneral.Tramite.CodigoRespuesta).ToString, True)
        _txml.EscribeTexto(System.Environment.NewLine, False)

        _txml.EscribeTexto(vbTab, False)
        _txml.EscribeNodo("DescripcionRespuesta", MGeneral.Tramite.DescripcionRespuesta, False)
        _txml.EscribeTexto(System.Environment.NewLine, False)

        _txml.EscribeTexto(vbTab, False)
        ' Id_Tramite is reported only when the last send attempt completed, so a procedure id
        ' obtained before a cancelled confirmation is left empty.
        If MGeneral.Tramite.EnvioTramiteCompletado Then
            _txml.EscribeNodo("Id_Tramite", MGeneral.Tramite.Id_Tramite, True)
        Else
            _txml.EscribeNodo("Id_Tramite", String.Empty, True)
        End If

        _txml.EscribeTexto(System.Environment.NewLine, False)

        ' For FirmaEnvio the flag means the zip was created, for Reenvio that it was extracted
        ' from; only the file name is written, never the folder.
        If DprZipGenerado Then
            _txml.EscribeTexto(vbTab, False)
            _txml.EscribeNodo("NombreFicheroDPRZip", IO.Path.GetFileName(MGeneral.Tramite.PathFicheroZip), True)
            _txml.EscribeTexto(System.Environment.NewLine, False)
        Else
            _txml.EscribeTexto(vbTab, False)
            _txml.EscribeNodo("NombreFicheroDPRZip", String.Empty, True)
            _txml.EscribeTexto(System.Environment.NewLine, False)
        End If

        ' Names are reported only after a successful send and only for files present on disk, so a
        ' failed report build still shows the NE file but no acknowledgement unless the fallback
        ' XML was saved.
        If TramiteEnviadoCorrectamente Then
            If IO.File.Exists(MGeneral.Tramite.PathFicheroNE) Then
                cadFicheroNENombre = IO.Path.GetFileName(MGeneral.Tramite.PathFicheroNE)
            End If

            If IO.File.Exists(MGeneral.Tramite.PathFicheroAcuseEntrada) Then
                cadFicheroAcuseEntradaNombre = IO.Path.GetFileName(MGeneral.Tramite.PathFicheroAcuseEntrada)
            End If

        Else
            cadFicheroNENombre = String.Empty
            cadFicheroAcuseEntradaNombre = String.Empty

        End If

        _txml.EscribeTexto(vbTab, False)
        _txml.EscribeNodo("NombreFicheroNE", cadFicheroNENombre, True)
        _txml.EscribeTexto(System.Environment.NewLine, False)

        _txml.EscribeTexto(vbTab, False)
        _txml.EscribeNodo("NombreFicheroAcuseEntrada", cadFicheroAcuseEntradaNombre, True)
        _txml.EscribeTexto(System.Environment.NewLine, False)


        ' Retry data is written only for a failed filing whose last attempt completed. Example:
        ' code 13 with Reintentable writes True plus CodAccesoNif and the confirmed name, surnames
        ' and email, the values Reenvio accepts as parameters; NoReintentable writes False;
        ' NoActivo, success or an attempt that never completed writes an empty EnvioReintentable.
        If MGeneral.Tramite.CodigoRespuesta <> eCodigoRespuesta.Correcta And MGeneral.Tramite.EnvioTramiteCompletado Then
            Select Case MGeneral.Tramite.EnvioReintentable

                Case eEnvioReintentable.NoActivo
                    EscribeNodoCompleto(_txml, "EnvioReintentable", "")

                Case eEnvioReintentable.Reintentable
                    EscribeNodoCompleto(_txml, "EnvioReintentable", "True")
                    ' Uses the presenter at IndiceListaIdentificacion_Presentante_Seleccionado,
                    ' the entry EnviarTramite sent; the confirmed values come from
                    ' MGeneral.Tramite, not from ParametrosReenvio.
                    EscribeNodoCompleto(_txml, "CodAccesoNif", MGeneral.Tramite.Lista_Identificacion_Presentante(MGeneral.Tramite.IndiceListaIdentificacion_Presentante_Seleccionado).COD_ACCESONIF)
                    EscribeNodoCompleto(_txml, "PresentanteNombreConfirmado", MGeneral.Tramite.PresentanteNombreConfirmado)
                    EscribeNodoCompleto(_txml, "PresentanteApellidosConfirmados", MGeneral.Tramite.PresentanteApellidosConfirmados)
                    EscribeNodoCompleto(_txml, "PresentanteCorreoElectronicoConfirmado", MGeneral.Tramite.PresentanteCorreoElectronicoConfirmado)

                Case eEnvioReintentable.NoReintentable
                    EscribeNodoCompleto(_txml, "EnvioReintentable", "False")

            End Select


        Else
            EscribeNodoCompleto(_txml, "EnvioReintentable", "")
        End If


        _txml.EscribeFinNodo("RalvaRia-Respuesta")
        MGeneral.Log(cLog.enumNivelLog.Normal, _txml.Contenido)
        Return _txml.Contenido

    End Function

    ''' <summary>
    ''' Writes one node on its own tab-indented line, the same layout as the nodes written inline
    ''' above.
    ''' </summary>
    Private Sub EscribeNodoCompleto(ByVal txml As Util.XmlTexto, ByVal NombreNodo As String, ByVal ValorNodo As String)
        txml.EscribeTexto(vbTab, False)
        txml.EscribeNodo(NombreNodo, ValorNodo, True)
        txml.EscribeTexto(System.Environment.NewLine, False)
    End Sub

    ''' <summary>
    ''' Compresses the DPR into MGeneral.Tramite.PathFicheroZip, passing the worker so CreaZip can
    ''' report progress. A user cancel records GenerarZipCancelado (103), an exception inside
    ''' CreaZip records ErrorGenerarZip (12) with its message, and any other return code counts as
    ''' success. The zip helper is disposed in Finally.
    ''' </summary>
    Private Function GeneraZip() As Boolean
        Dim oZipUtil As New cZipUtil
        Dim miMensaje As String = String.Empty
        Try

            MGeneral.Log(cLog.enumNivelLog.Normal, "DPR: " & MGeneral.Tramite.PathFicheroDPR)
            ' CreaZip takes an array of paths; here it holds exactly one, the DPR.
            Dim fichero As String() = New String(0) {}
            fichero(0) = MGeneral.Tramite.PathFicheroDPR

            Select Case oZipUtil.CreaZip(fichero, MGeneral.Tramite.PathFicheroZip, _vprogreso, miMensaje)
                Case cZipUtil.eCodigoRetorno.CanceladoPorElUsuario
                    MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.GenerarZipCancelado, String.Empty)
                    Return False
                Case cZipUtil.eCodigoRetorno.Excepcion
                    MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorGenerarZip, miMensaje)
                    Return False
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorGenerarZip, ex.Message)
            Return False
        Finally
            oZipUtil.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks the service for a new procedure with the application code, version and request type,
    ''' using the selected certificate, then parses the reply with CargareDocRespuestaSolicitud to
    ''' obtain the Id_Tramite that EnviarTramite sends and GenerarXmlRespuesta reports. A service
    ''' failure records ErrorSolicitarTramite (4) and a parse failure
    ''' ErroreDocRespuestaSolicitarTramite (5).
    ''' </summary>
    Private Function SolicitarTramite() As Boolean
        Dim tramiteSolicitado As Boolean
        Dim cadRespuestaXml As String = String.Empty
        Dim miCadError As String = String.Empty
        Try
            'Vamos a obtener un identificador de sesión
            MGeneral.Log(cLog.enumNivelLog.Normal, "Se va a solicitar un nuevo trámite")

            Dim _cComunicaciones = New cComunicaciones(MGeneral.Tramite.CertificadoMensaje.Certificate2)
            tramiteSolicitado = _cComunicaciones.SolicitarTramite(MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion, MGeneral.Tramite.ParametrosEntrada.VersionAplicacion, MGeneral.Tramite.ParametrosEntrada.TipoSolicitud, cadRespuestaXml)
            If tramiteSolicitado = False Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorSolicitarTramite, _cComunicaciones.DescripcionError)
                Return False
            End If


            'Se procesa el DocRespuesta para extraer el Id_Tramite
            If MGeneral.Tramite.CargareDocRespuestaSolicitud(cadRespuestaXml, miCadError) = False Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErroreDocRespuestaSolicitarTramite, miCadError)
                Return False
            End If

            Return True

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorSolicitarTramite, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the working DPR at MGeneral.Tramite.PathFicheroDPR. If FicheroBorra reports failure,
    ''' the file is reopened with FileMode.Create, which truncates it to zero bytes, so its content
    ''' is gone even if the file stays. Errors in that fallback are swallowed because this runs from
    ''' Finally blocks, where an exception would skip the code and XML assignments that follow in
    ''' FirmaEnvio.
    ''' </summary>
    Private Sub BorraXmlTemporal()

        If Not Util.Ficheros.FicheroBorra(MGeneral.Tramite.PathFicheroDPR) Then
            'Si no se puede borrar, al menos vaciar el fichero
            Try
                Using fs As New IO.FileStream(MGeneral.Tramite.PathFicheroDPR, IO.FileMode.Create, IO.FileAccess.Write)
                    'No hacer nada
                End Using
            Catch ex As Exception
                'No hacer nada
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Extracts the DPR from the zip given to Reenvio into MGeneral.Tramite.PathFicheroDPR. A
    ''' missing zip throws and is recorded as ErrorExtraerZip (16), as is an exception reported by
    ''' the helper; a user cancel records ExtraerZipCancelado (105); any other return code counts as
    ''' success.
    ''' </summary>
    Private Function ExtraeZip() As Boolean
        Dim oZipUtil As New cZipUtil
        Dim miMensaje As String = String.Empty
        Try

            MGeneral.Log(cLog.enumNivelLog.Normal, "Tramite.PathFicheroZip: " & MGeneral.Tramite.PathFicheroZip)

            If IO.File.Exists(MGeneral.Tramite.PathFicheroZip) = False Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FicheroNoExiste, MGeneral.Tramite.PathFicheroZip))
            End If

            Select Case oZipUtil.DescomprimirUnFichero(MGeneral.Tramite.PathFicheroZip, MGeneral.Tramite.PathFicheroDPR, _vprogreso, miMensaje)

                Case cZipUtil.eCodigoRetorno.CanceladoPorElUsuario
                    MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ExtraerZipCancelado, String.Empty)
                    Return False

                Case cZipUtil.eCodigoRetorno.Excepcion
                    MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorExtraerZip, miMensaje)
                    Return False
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorExtraerZip, ex.Message)
            Return False
        Finally
            oZipUtil.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Entry for a first filing. Steps run in a strict order, each needing the previous result:
    ''' initialise, reset the shared filing, validate the eDoc, show the development warning, pick a
    ''' certificate, request a procedure id, confirm, estimate the wait, sign, zip and send on the
    ''' worker, then write the NE and acknowledgement files. Whatever happens, the Finally removes
    ''' the DPR, closes any open progress window and sets CodigoRespuesta and XmlRespuesta from the
    ''' recorded state.
    ''' </summary>
    Public Function FirmaEnvio(ByVal CodigoAplicacion As String, ByVal VersionAplicacion As String, ByVal TipoSolicitud As String, ByVal PathFicheroeDoc As String, ByVal DobleCertificado As Boolean, ByRef CodigoRespuesta As eCodigoRespuesta, ByRef XmlRespuesta As String) As Boolean
        Dim a_EstimacionBytesEnvio As Long
        Dim a_EstimacionSegundosMin As Integer
        Dim a_EstimacionSegundosMax As Long

        Try

            ' Pre-set so the ByRef outputs hold a failure value even before the Finally overwrites
            ' them.
            CodigoRespuesta = eCodigoRespuesta.ErrorNoContemplado
            XmlRespuesta = String.Empty

            '------------------------------------------------------------------------------
            'Inicializa la clase y carga el log
            '------------------------------------------------------------------------------
            Dim caderr As String = String.Empty
            If Not Inicializa(caderr) Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorNoContemplado, caderr)
                Return False
            End If

            '------------------------------------------------------------------------------
            'Se guarda en la clase los datos de entrada
            '------------------------------------------------------------------------------
            ' Every call is a new filing, so nothing of an earlier call on this instance reaches
            ' the summary.
            MGeneral.Tramite = New cTramite
            ' The zip flags are instance fields, not part of cTramite, so they are cleared
            ' separately; GenerarXmlRespuesta reads them in Finally.
            _zipgeneradocorrectamente = False
            _zipenvidadocorrectamente = False
            MGeneral.Tramite.CodigoRespuesta = RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorNoContemplado
            ' Application code and request type are upper-cased before validation and before being
            ' sent; version and path are kept as given.
            MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion = CodigoAplicacion.ToUpper
            MGeneral.Tramite.ParametrosEntrada.VersionAplicacion = VersionAplicacion
            MGeneral.Tramite.ParametrosEntrada.TipoSolicitud = TipoSolicitud.ToUpper
            MGeneral.Tramite.ParametrosEntrada.PathFicheroeDoc = PathFicheroeDoc
            MGeneral.Tramite.ParametrosEntrada.DobleCertificado = DobleCertificado

            '------------------------------------------------------------------------------
            'Validamos los datos de entrada
            '------------------------------------------------------------------------------
            If Not ValidarEntrada() Then
                Return False
            End If

            ' Only informs: each forced value that is set is listed, shown to the user and logged,
            ' so a development setup is never active silently.
            If MGeneral.Configuracion.EnDesarrollo Then
                Dim MsgDesarrollo As String = "Se está utilizando configuración en desarrollo" & System.Environment.NewLine & System.Environment.NewLine
                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza el código de registro destino:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlBase) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza la url base del servicio:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlBase & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza LDAP_Host:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza UrlXmlReenvio:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza UrlReportarErrores:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores & System.Environment.NewLine & System.Environment.NewLine
                End If

                MGeneral.Idioma.MostrarMensajeCadena(MsgDesarrollo, MessageBoxIcon.Warning, MessageBoxButtons.OK)
                MGeneral.Log(cLog.enumNivelLog.Normal, MsgDesarrollo)
            End If

            '------------------------------------------------------------------------------
            'Muestra el formulario de selección de certificados y los carga
            '------------------------------------------------------------------------------
            If Not SeleccionarCertificados() Then
                Return False
            Else
                ' Logs the hash of the chosen certificate; SolicitarTramite and the send both
                ' build their communications object from it, which is why selection comes first.
                MGeneral.Log(cLog.enumNivelLog.Normal, "Certificado seleccionado: " & MGeneral.Tramite.CertificadoMensaje.Certificate2.GetCertHashString())
            End If

            '------------------------------------------------------------------------------
            'Force TLS 1.2 (New TLS version may not work with Old .NET versions)
            '------------------------------------------------------------------------------
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            '------------------------------------------------------------------------------
            'Se solicita un trámite y se carga el Id_Tramite en la clase
            '------------------------------------------------------------------------------
            If Not SolicitarTramite() Then
                ' The procedure id is requested before confirmation, so cancelling the
                ' confirmation leaves a procedure requested but no completed send, and Id_Tramite
                ' stays empty in the response.
                Return False
            End If

            ' ------------------------------------------------------------------------------
            ' Muestra el formulario dónde se informa de la carpeta temporal, tamaño máximo i si se desea borrar el zip al
            ' finalizar el envío
            '------------------------------------------------------------------------------
            If Not ConfirmarEnvio() Then
                Return False
            End If

            '------------------------------------------------------------------------------
            'Cálculo del tamaño del DPR en bytes
            '------------------------------------------------------------------------------
            'Dentro de la estimación decimos que el tamaño de los ficheros de entrada sumado al prev por benchmarking nos
            ' dará el tamaño mínimo del DPR.
            'Coeficientes mejorados segun más información y experiencias de ordenadores potentes
            Dim a_EstimacionBytesDPR As Long = MGeneral.Tramite.eDocEntrada.TamanioFicheros() * MGeneral.Configuracion.RatioFicheosAeDoc
            ' Estimated bytes to send = input file bytes × RatioFicheosAeDoc × RatioeDocAZip.
            ' Example: 1,000,000 bytes of input with ratios 3 and 2 gives 3,000,000 bytes of DPR
            ' and 6,000,000 bytes to send. The estimate only feeds EstimarEsperaRespuesta; the
            ' real size check uses the zip on disk.
            a_EstimacionBytesEnvio = a_EstimacionBytesDPR * MGeneral.Configuracion.RatioeDocAZip

            MGeneral.Tramite.EstimarEsperaRespuesta(a_EstimacionBytesEnvio, a_EstimacionSegundosMin, a_EstimacionSegundosMax)

            '------------------------------------------------------------------------------
            'Generación de DPR y Zip junto al envío del ZIP
            '------------------------------------------------------------------------------
            _vprogreso = New cProgreso(True, True)
            ' Set before Iniciar starts the worker, because DoWork picks its branch from this
            ' field. The check below relies on DoWork having set both flags by the time Iniciar
            ' returns; the progress object is then closed and cleared so it is Nothing outside the
            ' operation.
            _operacionprogreso = eOperacionProgreso.FirmaYEnvio
            _vprogreso.Iniciar(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FirmaYEnvio), , , True)
            _vprogreso.FinalizarProgreso()
            _vprogreso = Nothing
            ' Either flag False means DoWork stopped early, and the failing step or its Catch has
            ' already recorded the code.
            If Not _zipgeneradocorrectamente Or Not _zipenvidadocorrectamente Then
                Return False
            End If

            '------------------------------------------------------------------------------
            'Generar Xml AcuseEntrada y NE
            '------------------------------------------------------------------------------
            _ficherosrespuestageneradoscorrectamente = GenerarFicherosRespuestaCorrecta()
            ' A send that succeeded but whose files failed still returns False with code 14 or 15,
            ' while the response XML still names the zip and, if present on disk, the NE file.
            If Not _ficherosrespuestageneradoscorrectamente Then
                Return False
            End If

            '------------------------------------------------------------------------------
            'Trámite enviado correctamente
            '------------------------------------------------------------------------------
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.Correcta, String.Empty)
            Return True

        Catch ex As Exception
            ' Reached for exceptions outside the steps' own handlers, for example a Nothing
            ' CodigoAplicacion or TipoSolicitud failing in ToUpper, which is then recorded as
            ' ErrorFirmaEnvio (8) rather than as a missing parameter.
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorFirmaEnvio, ex.Message)
            Return False
        Finally
            ' The DPR is removed on every outcome, success included, so after a first filing only
            ' the zip remains. The progress window is still open here only if an exception escaped
            ' while it ran; the outputs are assigned last so they reflect the final recorded code.
            BorraXmlTemporal()
            If _vprogreso IsNot Nothing Then
                _vprogreso.FinalizarProgreso()
            End If
            CodigoRespuesta = MGeneral.Tramite.CodigoRespuesta
            XmlRespuesta = GenerarXmlRespuesta(_zipgeneradocorrectamente, _zipenvidadocorrectamente)
        End Try

    End Function

    ''' <summary>
    ''' Entry for resending an existing zip. It checks the zip path and access code, derives the
    ''' working paths with AsignaFicherosSalidaReenvio, stores the access code and confirmed
    ''' presenter data in ParametrosReenvio, then runs the resend branch of DoWork: size check,
    ''' extraction, data load and send. No certificate form, procedure request or confirmation is
    ''' shown; the send uses MGeneral.Tramite.CertificadoMensaje as it stands after those steps.
    ''' </summary>
    Public Function Reenvio(ByVal CodigoAplicacion As String, ByVal PathFicheroZip As String, ByVal CodAccesoNif As String, ByVal PresentanteNombreConfirmado As String, ByVal PresentanteApellidosConfirmados As String, ByVal PresentanteCorreoElectronicoConfirmado As String, ByRef CodigoRespuesta As eCodigoRespuesta, ByRef XmlRespuesta As String) As Boolean
        Dim cadError As String = String.Empty
        Dim a_EstimacionBytesEnvio As Long : Dim a_EstimacionSegundosMin As Integer : Dim a_EstimacionSegundosMax As Long

        Try
            CodigoRespuesta = eCodigoRespuesta.ErrorNoContemplado
            XmlRespuesta = String.Empty

            '------------------------------------------------------------------------------
            'Inicializa la clase y carga el log
            '------------------------------------------------------------------------------
            Dim caderr As String = String.Empty
            If Not Inicializa(caderr) Then
                MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorNoContemplado, caderr)
                Return False
            End If

            '------------------------------------------------------------------------------
            'Se guarda en la clase los datos de entrada
            '------------------------------------------------------------------------------
            ' As in FirmaEnvio, every call is a new filing.
            MGeneral.Tramite = New cTramite
            _zipgeneradocorrectamente = False
            _zipenvidadocorrectamente = False
            MGeneral.Tramite.CodigoRespuesta = RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorNoContemplado
            MGeneral.Tramite.ParametrosEntrada.CodigoAplicacion = CodigoAplicacion.ToUpper
            ' Set on the fresh cTramite before the working paths are derived below.
            MGeneral.Tramite.TipoEnvio = cTramite.eTipoEnvio.Reenvio

            '------------------------------------------------------------------------------
            'Validamos los datos de entrada
            '------------------------------------------------------------------------------
            If Util.Formato.ValorNulo(PathFicheroZip) Then
                ' Every input check throws, so each input problem is recorded as ErrorReenvio (17)
                ' with its message; a Nothing CodigoAplicacion fails earlier in ToUpper with the
                ' same code.
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "PathFicheroZip"))
            End If

            If Util.Formato.ValorNulo(CodAccesoNif) Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.ParametroVacio, "CodAccesoNif"))
            End If

            If IO.File.Exists(PathFicheroZip) = False Then
                Throw New Exception(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FicheroNoExiste, PathFicheroZip))
            End If

            ' Nothing else in Reenvio sets the zip and DPR paths that the resend steps of DoWork
            ' read, so this must succeed before the worker starts.
            If MGeneral.Tramite.AsignaFicherosSalidaReenvio(PathFicheroZip, cadError) = False Then
                Throw New Exception(cadError)
            End If

            ' Kept in ParametrosReenvio; ReenviarTramite sends only CodAccesoNIF from it.
            MGeneral.Tramite.ParametrosReenvio.CodAccesoNIF = CodAccesoNif
            MGeneral.Tramite.ParametrosReenvio.PresentanteNombreConfirmado = PresentanteNombreConfirmado
            MGeneral.Tramite.ParametrosReenvio.PresentanteApellidosConfirmados = PresentanteApellidosConfirmados
            MGeneral.Tramite.ParametrosReenvio.PresentanteCorreoElectronicoConfirmado = PresentanteCorreoElectronicoConfirmado

            '------------------------------------------------------------------------------
            'Informar que se está utilizando configuración de desarrollo
            '------------------------------------------------------------------------------
            If MGeneral.Configuracion.EnDesarrollo Then
                Dim MsgDesarrollo As String = "Se está utilizando configuración en desarrollo" & System.Environment.NewLine & System.Environment.NewLine
                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza el código de registro destino:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlBase) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza la url base del servicio:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlBase & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza LDAP_Host:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza UrlXmlReenvio:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio & System.Environment.NewLine & System.Environment.NewLine
                End If

                If Not Util.Formato.ValorNulo(MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores) Then
                    MsgDesarrollo = MsgDesarrollo & "Se fuerza UrlReportarErrores:" & System.Environment.NewLine & MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores & System.Environment.NewLine & System.Environment.NewLine
                End If

                MGeneral.Idioma.MostrarMensajeCadena(MsgDesarrollo, MessageBoxIcon.Warning, MessageBoxButtons.OK)
                MGeneral.Log(cLog.enumNivelLog.Normal, MsgDesarrollo)
            End If

            '------------------------------------------------------------------------------
            'Force TLS 1.2 (New TLS version may not work with Old .NET versions)
            '------------------------------------------------------------------------------
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            '------------------------------------------------------------------------------
            'Cálculo del tamaño del DPRZip en bytes
            '------------------------------------------------------------------------------
            a_EstimacionBytesEnvio = New IO.FileInfo(PathFicheroZip).Length

            ' Unlike FirmaEnvio, the zip already exists, so its real length replaces the ratio
            ' estimate.
            MGeneral.Tramite.EstimarEsperaRespuesta(a_EstimacionBytesEnvio, a_EstimacionSegundosMin, a_EstimacionSegundosMax)

            '------------------------------------------------------------------------------
            'Envío de DPRZip
            '------------------------------------------------------------------------------
            _vprogreso = New cProgreso(True, True)
            ' Same worker pattern as FirmaEnvio; here _zipgeneradocorrectamente means the DPR was
            ' extracted, not that a zip was created.
            _operacionprogreso = eOperacionProgreso.Reenvio
            _vprogreso.Iniciar(MGeneral.Idioma.ObtenerMensaje(cIdioma.enumMensajes.FirmaYEnvio), , , True)
            _vprogreso.FinalizarProgreso()
            _vprogreso = Nothing
            If Not _zipgeneradocorrectamente Or Not _zipenvidadocorrectamente Then
                Return False
            End If

            '------------------------------------------------------------------------------
            'Generar Xml AcuseEntrada y NE
            '------------------------------------------------------------------------------
            _ficherosrespuestageneradoscorrectamente = GenerarFicherosRespuestaCorrecta()
            If Not _ficherosrespuestageneradoscorrectamente Then
                Return False
            End If

            '------------------------------------------------------------------------------
            'Trámite enviado correctamente
            '------------------------------------------------------------------------------
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.Correcta, String.Empty)
            Return True

        Catch exError As Exception
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorReenvio, exError.Message)
            Return False
        Finally
            ' No BorraXmlTemporal here: the extracted DPR is deleted by CargarDatosReenvioDelDPR,
            ' which runs right after a successful extraction.
            If _vprogreso IsNot Nothing Then _vprogreso.FinalizarProgreso()
            CodigoRespuesta = MGeneral.Tramite.CodigoRespuesta
            XmlRespuesta = GenerarXmlRespuesta(_zipgeneradocorrectamente, _zipenvidadocorrectamente)
        End Try
    End Function

    ''' <summary>
    ''' Development wrapper for Reenvio: it initialises, sends the log to the zip's folder, stores
    ''' the five forced settings in MGeneral.Configuracion.Desarrollo and delegates, so validation
    ''' and response building happen in Reenvio. If initialisation fails it builds the response
    ''' itself with both flags False, because Reenvio is never reached.
    ''' </summary>
    Public Function ReenvioDesarrollo(ByVal CodigoAplicacion As String, ByVal PathFicheroZip As String, ByVal CodAccesoNif As String, ByVal PresentanteNombreConfirmado As String, ByVal PresentanteApellidosConfirmados As String, ByVal PresentanteCorreoElectronicoConfirmado As String, ByRef CodigoRespuesta As eCodigoRespuesta, ByRef XmlRespuesta As String, ByVal CodigoRegistroForzado As String, ByVal UrlBaseServicioForzada As String, ByVal LDAP_HostForzada As String, ByVal UrlXmlReenvioForzada As String, ByVal UrlReportarErroresForzada As String) As Boolean
        CodigoRespuesta = eCodigoRespuesta.ErrorNoContemplado
        XmlRespuesta = String.Empty

        Dim caderr As String = String.Empty
        If Not Inicializa(caderr) Then
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorNoContemplado, caderr)
            XmlRespuesta = GenerarXmlRespuesta(False, False)
            Return False
        End If

        ' Set on the current filing only; Reenvio replaces MGeneral.Tramite with a new cTramite
        ' and sets the code again.
        MGeneral.Tramite.CodigoRespuesta = RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorNoContemplado

        '------------------------------------------------------------------------------
        'Establecer la ruta del fichero log en la ruta donde está la entrada
        '------------------------------------------------------------------------------
        MGeneral.ActivarLog(IO.Path.GetDirectoryName(PathFicheroZip))

        '------------------------------------------------------------------------------
        'Forzar el modo desarrollo
        '------------------------------------------------------------------------------

        'Forzar Codigo de registro
        MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro = CodigoRegistroForzado
        'Forzar URL BASE
        '------------------------------------------------------------------------------
        If UrlBaseServicioForzada IsNot Nothing AndAlso UrlBaseServicioForzada.EndsWith("/") Then
            'Borrar el '/' del final, sino el sistema no es capaz
            UrlBaseServicioForzada = UrlBaseServicioForzada.Substring(0, UrlBaseServicioForzada.Length - 1)
        End If
        ' At most one trailing slash is removed before storing: base/ becomes base, while base//
        ' becomes base/. A Nothing value is stored as it is.
        MGeneral.Configuracion.Desarrollo.ForzarUrlBase = UrlBaseServicioForzada

        'Forzar LDAP_Host
        MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host = LDAP_HostForzada

        'Forzar url para el Reenvio de DPRZips
        MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio = UrlXmlReenvioForzada

        'Forzar Url Reportar Errores
        MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores = UrlReportarErroresForzada

        'Forzado el modo desarrollo
        If Not Util.Formato.ValorNulo(CodigoRegistroForzado) Or Not Util.Formato.ValorNulo(UrlBaseServicioForzada) Or Not Util.Formato.ValorNulo(LDAP_HostForzada) Then
            ' Development mode is switched on only by a forced register code, base URL or LDAP
            ' host; the two other URLs are stored but do not switch it on alone. This method never
            ' sets it back to False.
            MGeneral.Configuracion.EnDesarrollo = True
        End If

        ' The ByRef outputs are passed through, so the caller receives what Reenvio's Finally
        ' assigns.
        Return Reenvio(CodigoAplicacion, PathFicheroZip, CodAccesoNif, PresentanteNombreConfirmado, PresentanteApellidosConfirmados, PresentanteCorreoElectronicoConfirmado, CodigoRespuesta, XmlRespuesta)
    End Function

    ''' <summary>
    ''' Same wrapper as ReenvioDesarrollo for a first filing: the log goes to the eDoc's folder and
    ''' the forced settings are stored before delegating to FirmaEnvio.
    ''' </summary>
    Public Function FirmaEnvioDesarrollo(ByVal CodigoAplicacion As String, ByVal VersionAplicacion As String, ByVal TipoSolicitud As String, ByVal PathFicheroeDoc As String, ByVal DobleCertificado As Boolean, ByRef CodigoRespuesta As eCodigoRespuesta, ByRef XmlRespuesta As String, ByVal CodigoRegistroForzado As String, ByVal UrlBaseServicioForzada As String, ByVal LDAP_HostForzada As String, ByVal UrlXmlReenvioForzada As String, ByVal UrlReportarErroresForzada As String) As Boolean
        CodigoRespuesta = eCodigoRespuesta.ErrorNoContemplado
        XmlRespuesta = String.Empty

        Dim caderr As String = String.Empty
        If Not Inicializa(caderr) Then
            MGeneral.Tramite.AsignaRespuesta(eCodigoRespuesta.ErrorNoContemplado, caderr)
            XmlRespuesta = GenerarXmlRespuesta(False, False)
            Return False
        End If

        MGeneral.Tramite.CodigoRespuesta = RalvaRia.FirmaEnvio.eCodigoRespuesta.ErrorNoContemplado

        '------------------------------------------------------------------------------
        'Establecer la ruta del fichero log en la ruta donde está la entrada
        '------------------------------------------------------------------------------
        MGeneral.ActivarLog(IO.Path.GetDirectoryName(PathFicheroeDoc))

        '------------------------------------------------------------------------------
        'Forzar el modo desarrollo
        '------------------------------------------------------------------------------

        'Forzar Codigo de registro
        MGeneral.Configuracion.Desarrollo.ForzarCodigoRegistro = CodigoRegistroForzado

        'Forzar URL BASE
        '------------------------------------------------------------------------------
        If UrlBaseServicioForzada IsNot Nothing AndAlso UrlBaseServicioForzada.EndsWith("/") Then
            'Borrar el '/' del final, sino el sistema no es capaz
            UrlBaseServicioForzada = UrlBaseServicioForzada.Substring(0, UrlBaseServicioForzada.Length - 1)
        End If
        MGeneral.Configuracion.Desarrollo.ForzarUrlBase = UrlBaseServicioForzada

        'Forzar LDAP_Host
        MGeneral.Configuracion.Desarrollo.ForzarLDAP_Host = LDAP_HostForzada

        'Forzar url para el Reenvio de DPRZips
        MGeneral.Configuracion.Desarrollo.ForzarUrlXmlReenvio = UrlXmlReenvioForzada

        'Forzar Url Reportar Errores
        MGeneral.Configuracion.Desarrollo.ForzarUrlReportarErrores = UrlReportarErroresForzada

        'Forzado el modo desarrollo
        If Not Util.Formato.ValorNulo(CodigoRegistroForzado) Or Not Util.Formato.ValorNulo(UrlBaseServicioForzada) Or Not Util.Formato.ValorNulo(LDAP_HostForzada) Then
            ' Same rule as in ReenvioDesarrollo; FirmaEnvio then shows the warning listing every
            ' forced value that is set.
            MGeneral.Configuracion.EnDesarrollo = True
        End If

        ' Inicializa inside FirmaEnvio returns at once, because initialisation already succeeded
        ' above.
        Return FirmaEnvio(CodigoAplicacion, VersionAplicacion, TipoSolicitud, PathFicheroeDoc, DobleCertificado, CodigoRespuesta, XmlRespuesta)

    End Function

    Public Sub DesarrolloPrueba()
    End Sub
End Class
