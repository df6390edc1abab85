' Holds the application-wide state that other code reads: the language, configuration and current
' procedure objects, plus an optional development log. CargaGlobales must run first. It sets the
' thread culture, creates Idioma, Tramite and Configuracion, and reports whether the configuration
' loaded. Logging does nothing until ActivarLog opens a log file, and both logging calls swallow
' their own errors so they cannot interrupt the caller.
Imports CORPMEeFirma
Imports System.IO
Imports System.Globalization
Imports RalvaRia.Util

Module MGeneral


    Public Structure sRetornoFormularios
        Public Retorno As Boolean
    End Structure

    Public Const kgNombreAplicacion As String = "CORPMEeEF" ' Vale para el título de la ventana principal, mensaje de bienvenida, etc
    Public Const KUrlRegistradores As String = "http://www.portal-registral.example"
    Public Const kMilisegundosDuracionToolTip As Integer = 30000

    Public RetornoFormulario As sRetornoFormularios

    Public Idioma As cIdioma
    Public Configuracion As cConfiguracion
    Public Tramite As cTramite

    Private vLog As cLog = Nothing

    ''' <summary>
    ''' Returns whatever Configuracion.CargaConfiguracion returns, with True meaning the
    ''' configuration loaded, and leaves in caderror any message that call wrote. The culture is set
    ''' before the three objects are built, so their constructors already run under it. A culture
    ''' failure only shows EstablecerCultura's message box and does not change the return value.
    ''' </summary>
    Public Function CargaGlobales(ByRef caderror As String) As Boolean

        Dim deverror As Boolean = False

        ' Inicializa las clases globales y carga la configuración
        EstablecerCultura()

        Idioma = New cIdioma("es")
        Tramite = New cTramite
        Configuracion = New cConfiguracion


        If Configuracion.CargaConfiguracion(caderror) = False Then
            deverror = False
        Else
            deverror = True
        End If

        Return deverror

    End Function

    ''' <summary>
    ''' Does the same culture setup as EstablecerCultura, but reports a failure only through the
    ''' False return, with no message box.
    ''' </summary>
    Public Function NO_UTILIZADA_EstablecerCultura() As Boolean

        Dim deverror As Boolean

        Try
            Dim nuevaCultura As New CultureInfo("es-ES")
            nuevaCultura.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            nuevaCultura.DateTimeFormat.DateSeparator = "/"
            nuevaCultura.NumberFormat.NumberGroupSeparator = "."
            nuevaCultura.NumberFormat.NumberDecimalSeparator = ","

            System.Threading.Thread.CurrentThread.CurrentCulture = nuevaCultura
            System.Threading.Thread.CurrentThread.CurrentUICulture = nuevaCultura
            deverror = True
        Catch ex As Exception
            deverror = False
        End Try

        Return deverror

    End Function
    Public Function EstablecerCultura() As Boolean

        Dim deverror As Boolean

        Try
            ' Fixes dd/MM/yyyy dates with '.' grouping and ',' decimals, so 1234.5 formatted as N1
            ' gives 1.234,5. Only the calling thread changes; other threads keep their own
            ' culture.
            Dim nuevaCultura As New CultureInfo("es-ES")
            nuevaCultura.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            nuevaCultura.DateTimeFormat.DateSeparator = "/"
            nuevaCultura.NumberFormat.NumberGroupSeparator = "."
            nuevaCultura.NumberFormat.NumberDecimalSeparator = ","

            System.Threading.Thread.CurrentThread.CurrentCulture = nuevaCultura
            System.Threading.Thread.CurrentThread.CurrentUICulture = nuevaCultura
            deverror = True
        Catch ex As Exception
            MsgBox(ex.Message)
            deverror = False
        End Try

        Return deverror

    End Function

    Public Sub MostrarCultura(ByVal TextoLlamada As String)

    End Sub

    ''' <summary>
    ''' Opens Desarrollo.LOG only when the folder path is not empty per Formato.ValorNulo and the
    ''' folder exists. Otherwise the current log, or the lack of one, is kept. A later successful
    ''' call replaces the log, and the executing assembly's version is recorded on it.
    ''' </summary>
    Public Sub ActivarLog(ByVal Directorio As String)
        If Not Util.Formato.ValorNulo(Directorio) Then
            If (Directory.Exists(Directorio)) Then
                Dim fichero As String = Path.Combine(Directorio, "Desarrollo.LOG")
                vLog = New cLog(fichero)
                vLog.EstablecerVersion(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns at once while no log is open, and discards any exception raised while writing.
    ''' </summary>
    Public Sub Log(ByVal NivelLog As cLog.enumNivelLog, ByVal Texto As String)
        Try
            If vLog Is Nothing Then Return
            vLog.Log(NivelLog, Texto, "")
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LogExcepcion(ByVal ex As Exception)
        Try
            If vLog Is Nothing Then Return
            vLog.LogExcepcion(ex, "", "")
        Catch ex2 As Exception
        End Try
    End Sub

End Module
