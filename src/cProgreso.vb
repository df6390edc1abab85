Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Runs a long step (DoWork) on a worker thread while frmProgreso shows its progress. The progress
''' calls come from the worker thread and reach the window on its own thread through Invoke; while
''' DoWork runs the window stays open, so message boxes can be shown on its thread too.
''' </summary>
Friend Class cProgreso

    Public Event DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

    Private ReadOnly _escancelable As Boolean
    Private ReadOnly _mostrartiempos As Boolean

    ''' <summary>
    ''' Not Nothing only while Iniciar shows the window.
    ''' </summary>
    Private _formulario As frmProgreso = Nothing
    Private _trabajoterminado As Boolean
    Private _excepciontrabajo As Exception

    Public Sub New(ByVal EsCancelable As Boolean, ByVal MostrarTiempos As Boolean)
        _escancelable = EsCancelable
        _mostrartiempos = MostrarTiempos
    End Sub

    ''' <summary>
    ''' Shows the window modally and, once it is shown, raises DoWork on a worker thread; the
    ''' window closes when DoWork ends. Iniciar returns only after DoWork has ended and the window
    ''' has closed, whatever EsperarFinalizacion says. An exception escaping DoWork is thrown here.
    ''' </summary>
    Public Sub Iniciar(ByVal TextoProgresoGeneral As String, Optional ByVal TextoProceso As String = "", Optional ByVal ActivarDebug As Boolean = False, Optional ByVal EsperarFinalizacion As Boolean = True)
        Dim trabajador As Thread = Nothing
        _trabajoterminado = False
        _excepciontrabajo = Nothing

        Using formulario As New frmProgreso
            formulario.InicializarProgreso(TextoProgresoGeneral, TextoProceso, _escancelable, ActivarDebug)
            If Not _mostrartiempos Then
                formulario.lblTexTiempoTranscurrido.Visible = False
                formulario.lblTiempoTranscurrido.Visible = False
                formulario.lblTexTiempoRestante.Visible = False
                formulario.lblTiempoRestante.Visible = False
            End If
            ' El trabajo empieza con la ventana ya visible y su bucle de mensajes en marcha.
            AddHandler formulario.Shown, Sub()
                                             trabajador = New Thread(AddressOf Trabajar) With {.IsBackground = True}
                                             trabajador.Start()
                                         End Sub
            ' Sólo se cierra cuando el trabajo ha terminado.
            AddHandler formulario.FormClosing, Sub(sender As Object, e As FormClosingEventArgs) e.Cancel = Not _trabajoterminado
            _formulario = formulario
            Try
                formulario.ShowDialog()
            Finally
                _formulario = Nothing
            End Try
        End Using

        If trabajador IsNot Nothing Then trabajador.Join()
        If _excepciontrabajo IsNot Nothing Then Throw New Exception(_excepciontrabajo.Message, _excepciontrabajo)
    End Sub

    Private Sub Trabajar()
        Dim formulario As frmProgreso = _formulario
        Try
            RaiseEvent DoWork(Me, New DoWorkEventArgs(Nothing))
        Catch ex As Exception
            _excepciontrabajo = ex
        Finally
            _trabajoterminado = True
            formulario.Invoke(New MethodInvoker(AddressOf formulario.Finalizar))
        End Try
    End Sub

    Public Sub IniciarProcesoConValorMaximo(ByVal ValorMaximo As Integer, ByVal EsCancelable As Boolean, ByVal SegundosParaCancelable As Integer)
        EnVentana(Sub(f) f.IniciarProcesoConValorMaximo(ValorMaximo, EsCancelable, SegundosParaCancelable))
    End Sub

    Public Sub IniciarProcesoSinValorMaximo(Optional ByVal EsCancelable As Boolean = False, Optional ByVal SegundosParaCancelable As Integer = 0)
        EnVentana(Sub(f) f.IniciarProcesoSinValorMaximo(EsCancelable, SegundosParaCancelable))
    End Sub

    ''' <summary>
    ''' Shows the text and adds Incremento to the current step. False once the user has pressed
    ''' Cancelar (the flag lasts for the rest of the window's life); True when no window is open.
    ''' </summary>
    Public Function ActualizarProgreso(ByVal Texto As String, Optional ByVal Incremento As Integer = 0) As Boolean
        Dim cancelado As Boolean = False
        EnVentana(Sub(f)
                      f.ActualizarEtiquetaProgreso(Texto)
                      f.IncrementarProceso(Incremento)
                      cancelado = f.ProcesoCancelado
                  End Sub)
        Return Not cancelado
    End Function

    Public Sub ActualizarProgresoGeneral(ByVal Texto As String)
        EnVentana(Sub(f) f.ActualizarEtiquetaProgresoGeneral(Texto))
    End Sub

    ''' <summary>
    ''' frmProgreso.FinalizarProceso only marks the step as ended and waits one second for the
    ''' timer to fill the bar, so it runs on the calling (worker) thread and the window keeps
    ''' responding. Nothing happens when no window is open.
    ''' </summary>
    Public Sub FinalizarProceso()
        Dim formulario As frmProgreso = _formulario
        If formulario Is Nothing Then Return
        formulario.FinalizarProceso()
        EnVentana(Nothing)
    End Sub

    ''' <summary>
    ''' Like FinalizarProceso, for the whole progress. After Iniciar has returned it does nothing.
    ''' </summary>
    Public Sub FinalizarProgreso()
        Dim formulario As frmProgreso = _formulario
        If formulario Is Nothing Then Return
        formulario.FinalizarProgreso()
        EnVentana(Nothing)
    End Sub

    ''' <summary>
    ''' Runs Accion (if any) and redraws the window, on the window's thread. Nothing happens when
    ''' no window is open.
    ''' </summary>
    Private Sub EnVentana(ByVal Accion As Action(Of frmProgreso))
        Dim formulario As frmProgreso = _formulario
        If formulario Is Nothing Then Return
        Dim hacer As MethodInvoker = Sub()
                                         If Accion IsNot Nothing Then Accion(formulario)
                                         formulario.MostrarProgreso()
                                     End Sub
        If formulario.InvokeRequired Then
            formulario.Invoke(hacer)
        Else
            hacer()
        End If
    End Sub

End Class
