''' <summary>
''' Shows what will be sent and lets the user pick the presenter and confirm name, surnames and
''' e-mail (prefilled from the eDoc). A field that the chosen presenter's Pendiente flags need
''' cannot be left empty. Aceptar stores the choice in Tramite and sets
''' MGeneral.RetornoFormulario.Retorno True; anything else leaves it False.
''' </summary>
Friend Class frmConfirmarEnvio

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub frmConfirmarEnvio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MGeneral.RetornoFormulario.Retorno = False

        With MGeneral.Tramite.eDocEntrada
            txtSociedad.Text = .SociedadDescripcionDetallada
            lblNumeroDocumentoValor.Text = .Numero_Documento
            lblFechaDocumentoValor.Text = .Fecha_Documento
            lblRegistroValor.Text = MGeneral.Idioma.MaestroObtenerDescripcion("Registros", .Codigo_Registro)
            lblDocumentosValor.Text = String.Format("{0} ({1} ficheros)", .NumeroDocumentos, .NumeroFicheros)
            txtNombre.Text = .Identificacion_PresentanteNombre
            txtApellidos.Text = .Identificacion_PresentanteApellidos
            txtCorreoElectronico.Text = .Identificacion_PresentanteCorreo_Electronico
        End With

        For Each presentante As ceDocIdentificacionPresentante In MGeneral.Tramite.Lista_Identificacion_Presentante
            cboPresentante.Items.Add(presentante.NombreYApellidos & " (" & presentante.Nif & ")")
        Next
        If cboPresentante.Items.Count > 0 Then
            cboPresentante.SelectedIndex = Math.Min(Math.Max(MGeneral.Tramite.IndiceListaIdentificacion_Presentante_Seleccionado, 0), cboPresentante.Items.Count - 1)
        End If
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        Dim indice As Integer = cboPresentante.SelectedIndex
        If indice < 0 Then
            Obligatorio(cboPresentante, "Presentante")
            Return
        End If

        Dim presentante As ceDocIdentificacionPresentante = MGeneral.Tramite.Lista_Identificacion_Presentante(indice)
        If presentante.PendienteCompletarNombre Then
            If txtNombre.Text.Trim = String.Empty Then
                Obligatorio(txtNombre, "Nombre")
                Return
            End If
            ' Los apellidos sólo se piden a una persona física
            If presentante.Tipo_Personalidad = "1" AndAlso txtApellidos.Text.Trim = String.Empty Then
                Obligatorio(txtApellidos, "Apellidos")
                Return
            End If
        End If
        If presentante.PendienteCompletarCorreoElectronico AndAlso txtCorreoElectronico.Text.Trim = String.Empty Then
            Obligatorio(txtCorreoElectronico, "Correo electrónico")
            Return
        End If

        MGeneral.Tramite.IndiceListaIdentificacion_Presentante_Seleccionado = indice
        MGeneral.Tramite.PresentanteNombreConfirmado = txtNombre.Text.Trim
        MGeneral.Tramite.PresentanteApellidosConfirmados = txtApellidos.Text.Trim
        MGeneral.Tramite.PresentanteCorreoElectronicoConfirmado = txtCorreoElectronico.Text.Trim

        MGeneral.RetornoFormulario.Retorno = True
        Close()
    End Sub

    ''' <summary>
    ''' Shows CampoObligatorio for Campo and puts the focus on the control.
    ''' </summary>
    Private Sub Obligatorio(ByVal Control As Control, ByVal Campo As String)
        MGeneral.Idioma.MostrarMensaje(cIdioma.enumMensajes.CampoObligatorio, MessageBoxIcon.Warning, MessageBoxButtons.OK, Campo)
        Control.Focus()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        MGeneral.RetornoFormulario.Retorno = False
        Close()
    End Sub

End Class
