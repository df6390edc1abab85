' Drives a progress window that a long-running caller keeps updated. InicializarProgreso starts
' the session and a one-second timer, and every part of the form shares the _Proceso state. The
' caller may then switch to a known maximum with IniciarProcesoConValorMaximo, add to the counter
' with IncrementarProceso and redraw labels and bar with MostrarProgreso. The timer independently
' updates elapsed and remaining time, animates the bar when there is no maximum, and shows or
' hides the cancel button. The caller polls ProcesoCancelado, ends with FinalizarProgreso or
' FinalizarProceso, and closes with Finalizar.
Imports VB = Microsoft.VisualBasic

Friend Class frmProgreso
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' State of the current sub-process, replaced by each Iniciar call; EsPrimeraIteracion makes
    ''' the next MostrarProgreso reset the bar once, and the timer recomputes SegundosEnEjecucion
    ''' from HoraComienzo on every tick.
    ''' </summary>
    Private Structure eProceso
        Dim EsPrimeraIteracion As Boolean
        Dim Finalizado As Boolean
        Dim Cancelado As Boolean
        Dim TieneValorMaximo As Boolean
        Dim ValorMaximo As Integer
        Dim ValorActual As Integer
        Dim EsCancelable As Boolean
        Dim SegundosParaCancelable As Integer
        Dim HoraComienzo As DateTime
        Dim SegundosEnEjecucion As Long
        Dim Texto As String
    End Structure

    ''' <summary>
    ''' With a known maximum the bar always runs 0–100, so ProgressBar.Value doubles as the
    ''' percentage shown by PonTpc and used in the remaining-time estimate.
    ''' </summary>
    Private Const kMaximoProgress As Integer = 100
    Private KColorConValorMaximo As Color = SystemColors.Highlight
    Private kColorSinValorMaximo As Color = Color.LightGray

    ''' <summary>
    ''' Start of the whole session, set only by InicializarProgreso and used for the elapsed-time
    ''' label, whereas _Proceso.HoraComienzo restarts with each sub-process.
    ''' </summary>
    Private _horacomienzoprogreso As DateTime
    Private _textoprogresogeneral As String
    ''' <summary>
    ''' Set only by FinalizarProgreso; the next timer tick then stops the timer, which
    ''' FinalizarProceso does not cause.
    ''' </summary>
    Private _progresofinalizado As Boolean = False
    Private _activardebug As Boolean
    Private _Proceso As eProceso

    Private Const CP_NOCLOSE_BUTTON As Integer = &H200

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Adding this class style removes the window's close option, so the user cannot dismiss the
    ''' form and it closes through Finalizar.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim myCp As CreateParams = MyBase.CreateParams
            myCp.ClassStyle = myCp.ClassStyle Or CP_NOCLOSE_BUTTON

            Return myCp
        End Get
    End Property


    ''' <summary>
    ''' Only raises the flag; the caller must read ProcesoCancelado and stop its own work.
    ''' </summary>
    Private Sub btnCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelar.Click
        _Proceso.Cancelado = True
    End Sub

    ''' <summary>
    ''' Repaints from stored state; texts and counter changes set elsewhere reach the screen only
    ''' through this call, and any exception is swallowed so a display error cannot halt the caller.
    ''' </summary>
    Public Sub MostrarProgreso()

        Try
            If _Proceso.EsPrimeraIteracion Then
                _Proceso.EsPrimeraIteracion = False
                If _Proceso.TieneValorMaximo Then
                    ProgressBar.Maximum = kMaximoProgress
                    ProgressBar.Value = 0
                    ProgressBar.ForeColor = KColorConValorMaximo
                End If
            End If

            MostrarDebug()

            lblProgresoGeneral.Text = _textoprogresogeneral
            lblProgreso.Text = _Proceso.Texto

            If _Proceso.TieneValorMaximo Then

                ' The VB / division is floating-point, so e.g. 30 of 120 gives 100 × 0.25 = 25;
                ' overshooting, e.g. 150 of 120 giving 125, is capped to 100 below.
                Dim ValorProgress As Integer = kMaximoProgress * (_Proceso.ValorActual / _Proceso.ValorMaximo)
                If ValorProgress > kMaximoProgress Then
                    ValorProgress = kMaximoProgress
                End If
                ProgressBar.Value = ValorProgress
                Call PonTpc()

            End If
        Catch ex As Exception
            'Prevenimos posibles errores en el progress bar que van a ralentizar el resto del proceso
        End Try

    End Sub

    ''' <summary>
    ''' Shows raw counter and bar values side by side only when debugging was requested in
    ''' InicializarProgreso; otherwise the label is cleared on each repaint.
    ''' </summary>
    Private Sub MostrarDebug()

        If Not _activardebug Then
            lblDebug.Text = ""
            Exit Sub
        End If

        Dim strdebug As String = "Actual " & _Proceso.ValorActual & " Máximo " & _Proceso.ValorMaximo

        strdebug = strdebug & " Bar Actual " & ProgressBar.Value & " Bar Máximo " & ProgressBar.Maximum

        lblDebug.Text = strdebug

    End Sub

    ''' <summary>
    ''' Called on every timer tick; with a delay of 5 seconds the button appears on the first tick
    ''' at least 5 seconds after the sub-process started, a delay of zero or less shows it at once,
    ''' and a non-cancelable process hides it.
    ''' </summary>
    Private Sub MostrarCancelable()

        If _Proceso.EsCancelable Then
            If _Proceso.SegundosParaCancelable > 0 Then
                ' Se ha definido un tiempo mínimo de ejecución para mostrar la 
                ' opción de cancelación
                If _Proceso.SegundosEnEjecucion >= _Proceso.SegundosParaCancelable Then ' Tiempo de espera ha pasado
                    If Not btnCancelar.Visible Then
                        btnCancelar.Visible = True
                    End If
                End If
            Else
                ' Mostrar directamente la opción de cancelación
                If Not btnCancelar.Visible Then
                    btnCancelar.Visible = True
                End If
            End If
        Else ' No es cancelable
            If btnCancelar.Visible Then
                ' Se oculta, por si se ha definido como no cancelable
                ' posteriormente a estar abierto el progreso
                btnCancelar.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only stored; the button changes on the next timer tick via MostrarCancelable.
    ''' </summary>
    Public Sub ActualizarCancelable(EsCancelable As Boolean)
        _Proceso.EsCancelable = EsCancelable
    End Sub

    ''' <summary>
    ''' Writes the bar's own value, already a percentage, e.g. "25 %"; without a maximum the label
    ''' stays empty.
    ''' </summary>
    Private Sub PonTpc()

        Try

            If _Proceso.TieneValorMaximo Then
                lblTpc.Text = ProgressBar.Value.ToString + " %"
            Else
                lblTpc.Text = ""
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starting a new sub-process does not reset this flag, so a cancellation stays set until the
    ''' caller writes False here.
    ''' </summary>
    Public Property ProcesoCancelado() As Boolean
        Get
            ProcesoCancelado = _Proceso.Cancelado
        End Get
        Set(ByVal Value As Boolean)
            _Proceso.Cancelado = Value
        End Set
    End Property

    ''' <summary>
    ''' Changes the counter only; the bar moves at the next MostrarProgreso, and an Integer overflow
    ''' is swallowed, leaving the counter unchanged.
    ''' </summary>
    Public Sub IncrementarProceso(ByVal ValorIncrementado As Integer)

        Try
            _Proceso.ValorActual += ValorIncrementado
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks the sub-process complete and also ends the session, then blocks the calling thread for
    ''' one second.
    ''' </summary>
    Public Sub FinalizarProgreso()

        _Proceso.ValorActual = _Proceso.ValorMaximo
        _Proceso.Finalizado = True
        _progresofinalizado = True
        System.Threading.Thread.Sleep(1000)

    End Sub

    ''' <summary>
    ''' Same as FinalizarProgreso but leaves the timer running, so another sub-process can follow in
    ''' the same window.
    ''' </summary>
    Public Sub FinalizarProceso()

        _Proceso.ValorActual = _Proceso.ValorMaximo
        _Proceso.Finalizado = True
        System.Threading.Thread.Sleep(1000)

    End Sub

    ''' <summary>
    ''' Must come first, since it resets session state and starts the timer that updates time,
    ''' cancel button and animation; the debug flag stays for the whole session.
    ''' </summary>
    Public Sub InicializarProgreso(ByVal TextoProgresoGeneral As String, _
                               ByVal TextoProceso As String, _
                               ByVal EsCancelable As Boolean, _
                               ByVal ActivarDebug As Boolean _
                               )

        Try
            _activardebug = ActivarDebug

            _horacomienzoprogreso = Now
            _textoprogresogeneral = TextoProgresoGeneral
            _progresofinalizado = False

            lblTiempoTranscurrido.Text = System.String.Empty
            ProgressBar.Step = 1
            ProgressBar.Maximum = kMaximoProgress

            ProgressBar.Visible = True
            lblTpc.Visible = True

            lblTiempoRestante.Text = System.String.Empty
            lblTexTiempoRestante.Text = System.String.Empty

            lblTiempoRestante.Visible = True
            lblTexTiempoRestante.Visible = True

            ' Every session begins as an indeterminate sub-process with no cancel delay.
            Call IniciarProcesoSinValorMaximo(EsCancelable, 0)
            _Proceso.Texto = TextoProceso
            ' One-second ticks match the whole-second time labels and the one-step-per-tick
            ' animation.
            Timer1.Interval = 1000
            Timer1.Start()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A maximum of zero or less becomes 100, which keeps the division in MostrarProgreso from
    ''' dividing by zero; the bar itself is only reset on the next MostrarProgreso, through
    ''' EsPrimeraIteracion.
    ''' </summary>
    Public Sub IniciarProcesoConValorMaximo(ByVal ValorMaximo As Integer _
                                            , ByVal EsCancelable As Boolean _
                                            , ByVal SegundosParaCancelable As Integer)
        Try
            _Proceso.EsPrimeraIteracion = True
            If ValorMaximo <= 0 Then
                ValorMaximo = kMaximoProgress
            End If
            _Proceso.ValorMaximo = ValorMaximo
            _Proceso.HoraComienzo = Now
            _Proceso.SegundosEnEjecucion = 0
            _Proceso.ValorActual = 0
            _Proceso.Finalizado = False
            _Proceso.TieneValorMaximo = True
            _Proceso.SegundosParaCancelable = SegundosParaCancelable

            Call PonTpc()

            _Proceso.EsCancelable = EsCancelable

        Catch ex As Exception

        End Try

    End Sub

    Public Sub IniciarProcesoSinValorMaximo(ByVal EsCancelable As Boolean _
                                            , ByVal SegundosParaCancelable As Integer)
        Try
            _Proceso.EsPrimeraIteracion = True
            ' The timer uses this as the bar maximum, so the grey bar cycles 0, 1, 2, 3, then back
            ' to 0, one step per second.
            _Proceso.ValorMaximo = 3
            _Proceso.HoraComienzo = Now
            _Proceso.SegundosEnEjecucion = 0
            _Proceso.ValorActual = 0
            _Proceso.TieneValorMaximo = False
            _Proceso.SegundosParaCancelable = SegundosParaCancelable
            _Proceso.Finalizado = False

            Call PonTpc()

            _Proceso.EsCancelable = EsCancelable

        Catch ex As Exception

        End Try

    End Sub

    Public Sub Finalizar()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Actualiza el mensaje de texto que indica el proceso en curso.
    ''' </summary>
    ''' <param name="TextoProgreso">Mensaje de texto del proceso a actualizar</param>
    ''' <remarks>
    ''' Se incluye ahora por si fuera necesario ir cambiando el mensaje conforme se va
    ''' ejecutando un mismo progreso</remarks>
    Public Sub ActualizarEtiquetaProgreso(ByVal TextoProgreso As String)
        ' Stored only; lblProgreso shows it at the next MostrarProgreso.
        _Proceso.Texto = TextoProgreso
    End Sub

    ''' <summary>
    ''' Actualiza el mensaje del proceso general contenedor del proceso en curso.
    ''' </summary>
    ''' <param name="TextoProgresoGeneral">Texto del proceso general a actualizar</param>
    Public Sub ActualizarEtiquetaProgresoGeneral(ByVal TextoProgresoGeneral As String)
        ' Stored only; lblProgresoGeneral shows it at the next MostrarProgreso.
        _textoprogresogeneral = TextoProgresoGeneral
    End Sub

    ''' <summary>
    ''' Same effect as ActualizarCancelable(False): the button is hidden on the next tick.
    ''' </summary>
    Public Sub QuitarOpcionCancelar()
        _Proceso.EsCancelable = False
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Try
            ' Whole seconds since the current sub-process began, which MostrarCancelable compares
            ' with the cancel delay.
            _Proceso.SegundosEnEjecucion = DateDiff(DateInterval.Second, _Proceso.HoraComienzo, Now)
            Call MostrarCancelable()

            'calcular tiempo transcurrido
            Dim elapsedSpan As TimeSpan = Now.Subtract(_horacomienzoprogreso)
            ' For example, 3725 seconds gives "01:02:05"; hours are also taken Mod 60, so 61 hours
            ' would show as 01.
            Dim horaeficaz As String = String.Format("{0:00}:{1:00}:{2:00}", CInt(Math.Floor(elapsedSpan.TotalHours)) Mod 60, _
                    CInt(Math.Floor(elapsedSpan.TotalMinutes)) Mod 60, _
                    CInt(Math.Floor(elapsedSpan.TotalSeconds)) Mod 60)

            lblTiempoTranscurrido.Text = horaeficaz

            lblTiempoRestante.Text = System.String.Empty
            lblTexTiempoRestante.Text = System.String.Empty
            ' Animation runs only for an unfinished process without a maximum, because that bar
            ' carries no real percentage.
            If Not _Proceso.TieneValorMaximo And Not _Proceso.Finalizado Then
                'la barra no tiene valor máximo

                'cuando el valor actual de la barra es igual que el máximo es porque le hemos dado la vuelta
                'así que ponemos a cero
                ProgressBar.Maximum = _Proceso.ValorMaximo
                ProgressBar.ForeColor = kColorSinValorMaximo
                If ProgressBar.Value = ProgressBar.Maximum Then
                    ProgressBar.Value = 0
                Else
                    'como no tenemos un valor maximo real
                    ProgressBar.PerformStep()
                End If

                Call PonTpc()
            End If

            'cálculo el tiempo restante
            If _Proceso.TieneValorMaximo Then
                lblTexTiempoRestante.Text = "Restante"

                'si el valor actual es cero no se calcula (el cálculo contiene una división)
                If ProgressBar.Value = 0 Then
                    lblTiempoRestante.Text = System.String.Empty
                Else
                    elapsedSpan = Now.Subtract(_Proceso.HoraComienzo)
                    Dim secs_per_progress As Double = elapsedSpan.TotalSeconds / ProgressBar.Value
                    Dim est_time_left As TimeSpan = TimeSpan.FromSeconds((kMaximoProgress - ProgressBar.Value) * secs_per_progress)

                    Dim horarestante As String = String.Format("{0:00}:{1:00}:{2:00}", CInt(Math.Floor(est_time_left.TotalHours)) _
                            , CInt(Math.Floor(est_time_left.TotalMinutes)) Mod 60 _
                            , CInt(Math.Floor(est_time_left.TotalSeconds)) Mod 60)

                    lblTiempoRestante.Text = horarestante
                End If
            End If

            ' Fills the bar to its current maximum, which is 3 for an indeterminate process, so it
            ' looks full either way.
            If _Proceso.Finalizado Then
                ProgressBar.ForeColor = KColorConValorMaximo
                ProgressBar.Value = ProgressBar.Maximum
                lblTiempoRestante.Text = System.String.Empty
                Call PonTpc()
            End If

            ' After FinalizarProgreso the timer stops, so the elapsed time stays frozen at its
            ' last value and the remaining-time labels are hidden.
            If _progresofinalizado Then
                Timer1.Enabled = False
                lblTiempoRestante.Visible = False
                lblTexTiempoRestante.Visible = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the designer texts so no placeholder shows before the first MostrarProgreso.
    ''' </summary>
    Private Sub frmProgreso_Load(ByVal sender As Object, _
                                 ByVal e As System.EventArgs) Handles MyBase.Load

        lblProgresoGeneral.Text = ""
        lblProgreso.Text = ""
        lblDebug.Text = ""

    End Sub

End Class
