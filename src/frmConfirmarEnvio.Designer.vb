<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfirmarEnvio
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSociedad = New System.Windows.Forms.Label
        Me.txtSociedad = New System.Windows.Forms.TextBox
        Me.lblNumeroDocumento = New System.Windows.Forms.Label
        Me.lblNumeroDocumentoValor = New System.Windows.Forms.Label
        Me.lblFechaDocumento = New System.Windows.Forms.Label
        Me.lblFechaDocumentoValor = New System.Windows.Forms.Label
        Me.lblRegistro = New System.Windows.Forms.Label
        Me.lblRegistroValor = New System.Windows.Forms.Label
        Me.lblDocumentos = New System.Windows.Forms.Label
        Me.lblDocumentosValor = New System.Windows.Forms.Label
        Me.lblPresentante = New System.Windows.Forms.Label
        Me.cboPresentante = New System.Windows.Forms.ComboBox
        Me.lblNombre = New System.Windows.Forms.Label
        Me.txtNombre = New System.Windows.Forms.TextBox
        Me.lblApellidos = New System.Windows.Forms.Label
        Me.txtApellidos = New System.Windows.Forms.TextBox
        Me.lblCorreoElectronico = New System.Windows.Forms.Label
        Me.txtCorreoElectronico = New System.Windows.Forms.TextBox
        Me.btnAceptar = New System.Windows.Forms.Button
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSociedad
        '
        Me.lblSociedad.AutoSize = True
        Me.lblSociedad.Location = New System.Drawing.Point(12, 15)
        Me.lblSociedad.Name = "lblSociedad"
        Me.lblSociedad.Size = New System.Drawing.Size(110, 13)
        Me.lblSociedad.TabIndex = 0
        Me.lblSociedad.Text = "Sociedad:"
        '
        'txtSociedad
        '
        Me.txtSociedad.Location = New System.Drawing.Point(130, 12)
        Me.txtSociedad.Multiline = True
        Me.txtSociedad.ReadOnly = True
        Me.txtSociedad.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSociedad.TabStop = False
        Me.txtSociedad.Name = "txtSociedad"
        Me.txtSociedad.Size = New System.Drawing.Size(375, 70)
        Me.txtSociedad.TabIndex = 1
        '
        'lblNumeroDocumento
        '
        Me.lblNumeroDocumento.AutoSize = True
        Me.lblNumeroDocumento.Location = New System.Drawing.Point(12, 92)
        Me.lblNumeroDocumento.Name = "lblNumeroDocumento"
        Me.lblNumeroDocumento.Size = New System.Drawing.Size(110, 13)
        Me.lblNumeroDocumento.TabIndex = 2
        Me.lblNumeroDocumento.Text = "Número de documento:"
        '
        'lblNumeroDocumentoValor
        '
        Me.lblNumeroDocumentoValor.Location = New System.Drawing.Point(130, 92)
        Me.lblNumeroDocumentoValor.Name = "lblNumeroDocumentoValor"
        Me.lblNumeroDocumentoValor.Size = New System.Drawing.Size(375, 13)
        Me.lblNumeroDocumentoValor.TabIndex = 3
        Me.lblNumeroDocumentoValor.Text = ""
        '
        'lblFechaDocumento
        '
        Me.lblFechaDocumento.AutoSize = True
        Me.lblFechaDocumento.Location = New System.Drawing.Point(12, 114)
        Me.lblFechaDocumento.Name = "lblFechaDocumento"
        Me.lblFechaDocumento.Size = New System.Drawing.Size(110, 13)
        Me.lblFechaDocumento.TabIndex = 4
        Me.lblFechaDocumento.Text = "Fecha del documento:"
        '
        'lblFechaDocumentoValor
        '
        Me.lblFechaDocumentoValor.Location = New System.Drawing.Point(130, 114)
        Me.lblFechaDocumentoValor.Name = "lblFechaDocumentoValor"
        Me.lblFechaDocumentoValor.Size = New System.Drawing.Size(375, 13)
        Me.lblFechaDocumentoValor.TabIndex = 5
        Me.lblFechaDocumentoValor.Text = ""
        '
        'lblRegistro
        '
        Me.lblRegistro.AutoSize = True
        Me.lblRegistro.Location = New System.Drawing.Point(12, 136)
        Me.lblRegistro.Name = "lblRegistro"
        Me.lblRegistro.Size = New System.Drawing.Size(110, 13)
        Me.lblRegistro.TabIndex = 6
        Me.lblRegistro.Text = "Registro destino:"
        '
        'lblRegistroValor
        '
        Me.lblRegistroValor.Location = New System.Drawing.Point(130, 136)
        Me.lblRegistroValor.Name = "lblRegistroValor"
        Me.lblRegistroValor.Size = New System.Drawing.Size(375, 13)
        Me.lblRegistroValor.TabIndex = 7
        Me.lblRegistroValor.Text = ""
        '
        'lblDocumentos
        '
        Me.lblDocumentos.AutoSize = True
        Me.lblDocumentos.Location = New System.Drawing.Point(12, 158)
        Me.lblDocumentos.Name = "lblDocumentos"
        Me.lblDocumentos.Size = New System.Drawing.Size(110, 13)
        Me.lblDocumentos.TabIndex = 8
        Me.lblDocumentos.Text = "Documentos:"
        '
        'lblDocumentosValor
        '
        Me.lblDocumentosValor.Location = New System.Drawing.Point(130, 158)
        Me.lblDocumentosValor.Name = "lblDocumentosValor"
        Me.lblDocumentosValor.Size = New System.Drawing.Size(375, 13)
        Me.lblDocumentosValor.TabIndex = 9
        Me.lblDocumentosValor.Text = ""
        '
        'lblPresentante
        '
        Me.lblPresentante.AutoSize = True
        Me.lblPresentante.Location = New System.Drawing.Point(12, 193)
        Me.lblPresentante.Name = "lblPresentante"
        Me.lblPresentante.Size = New System.Drawing.Size(110, 13)
        Me.lblPresentante.TabIndex = 10
        Me.lblPresentante.Text = "Presentante:"
        '
        'cboPresentante
        '
        Me.cboPresentante.Location = New System.Drawing.Point(130, 190)
        Me.cboPresentante.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPresentante.Name = "cboPresentante"
        Me.cboPresentante.Size = New System.Drawing.Size(375, 21)
        Me.cboPresentante.TabIndex = 11
        '
        'lblNombre
        '
        Me.lblNombre.AutoSize = True
        Me.lblNombre.Location = New System.Drawing.Point(12, 225)
        Me.lblNombre.Name = "lblNombre"
        Me.lblNombre.Size = New System.Drawing.Size(110, 13)
        Me.lblNombre.TabIndex = 12
        Me.lblNombre.Text = "Nombre:"
        '
        'txtNombre
        '
        Me.txtNombre.Location = New System.Drawing.Point(130, 222)
        Me.txtNombre.Name = "txtNombre"
        Me.txtNombre.Size = New System.Drawing.Size(375, 20)
        Me.txtNombre.TabIndex = 13
        '
        'lblApellidos
        '
        Me.lblApellidos.AutoSize = True
        Me.lblApellidos.Location = New System.Drawing.Point(12, 255)
        Me.lblApellidos.Name = "lblApellidos"
        Me.lblApellidos.Size = New System.Drawing.Size(110, 13)
        Me.lblApellidos.TabIndex = 14
        Me.lblApellidos.Text = "Apellidos:"
        '
        'txtApellidos
        '
        Me.txtApellidos.Location = New System.Drawing.Point(130, 252)
        Me.txtApellidos.Name = "txtApellidos"
        Me.txtApellidos.Size = New System.Drawing.Size(375, 20)
        Me.txtApellidos.TabIndex = 15
        '
        'lblCorreoElectronico
        '
        Me.lblCorreoElectronico.AutoSize = True
        Me.lblCorreoElectronico.Location = New System.Drawing.Point(12, 285)
        Me.lblCorreoElectronico.Name = "lblCorreoElectronico"
        Me.lblCorreoElectronico.Size = New System.Drawing.Size(110, 13)
        Me.lblCorreoElectronico.TabIndex = 16
        Me.lblCorreoElectronico.Text = "Correo electrónico:"
        '
        'txtCorreoElectronico
        '
        Me.txtCorreoElectronico.Location = New System.Drawing.Point(130, 282)
        Me.txtCorreoElectronico.Name = "txtCorreoElectronico"
        Me.txtCorreoElectronico.Size = New System.Drawing.Size(375, 20)
        Me.txtCorreoElectronico.TabIndex = 17
        '
        'btnAceptar
        '
        Me.btnAceptar.Location = New System.Drawing.Point(349, 320)
        Me.btnAceptar.UseVisualStyleBackColor = True
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.Size = New System.Drawing.Size(75, 23)
        Me.btnAceptar.TabIndex = 18
        Me.btnAceptar.Text = "Aceptar"
        '
        'btnCancelar
        '
        Me.btnCancelar.Location = New System.Drawing.Point(430, 320)
        Me.btnCancelar.UseVisualStyleBackColor = True
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 19
        Me.btnCancelar.Text = "Cancelar"
        '
        'frmConfirmarEnvio
        '
        Me.AcceptButton = Me.btnAceptar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New System.Drawing.Size(520, 355)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnAceptar)
        Me.Controls.Add(Me.txtCorreoElectronico)
        Me.Controls.Add(Me.lblCorreoElectronico)
        Me.Controls.Add(Me.txtApellidos)
        Me.Controls.Add(Me.lblApellidos)
        Me.Controls.Add(Me.txtNombre)
        Me.Controls.Add(Me.lblNombre)
        Me.Controls.Add(Me.cboPresentante)
        Me.Controls.Add(Me.lblPresentante)
        Me.Controls.Add(Me.lblDocumentosValor)
        Me.Controls.Add(Me.lblDocumentos)
        Me.Controls.Add(Me.lblRegistroValor)
        Me.Controls.Add(Me.lblRegistro)
        Me.Controls.Add(Me.lblFechaDocumentoValor)
        Me.Controls.Add(Me.lblFechaDocumento)
        Me.Controls.Add(Me.lblNumeroDocumentoValor)
        Me.Controls.Add(Me.lblNumeroDocumento)
        Me.Controls.Add(Me.txtSociedad)
        Me.Controls.Add(Me.lblSociedad)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfirmarEnvio"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Confirmación del envío"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSociedad As System.Windows.Forms.Label
    Friend WithEvents txtSociedad As System.Windows.Forms.TextBox
    Friend WithEvents lblNumeroDocumento As System.Windows.Forms.Label
    Friend WithEvents lblNumeroDocumentoValor As System.Windows.Forms.Label
    Friend WithEvents lblFechaDocumento As System.Windows.Forms.Label
    Friend WithEvents lblFechaDocumentoValor As System.Windows.Forms.Label
    Friend WithEvents lblRegistro As System.Windows.Forms.Label
    Friend WithEvents lblRegistroValor As System.Windows.Forms.Label
    Friend WithEvents lblDocumentos As System.Windows.Forms.Label
    Friend WithEvents lblDocumentosValor As System.Windows.Forms.Label
    Friend WithEvents lblPresentante As System.Windows.Forms.Label
    Friend WithEvents cboPresentante As System.Windows.Forms.ComboBox
    Friend WithEvents lblNombre As System.Windows.Forms.Label
    Friend WithEvents txtNombre As System.Windows.Forms.TextBox
    Friend WithEvents lblApellidos As System.Windows.Forms.Label
    Friend WithEvents txtApellidos As System.Windows.Forms.TextBox
    Friend WithEvents lblCorreoElectronico As System.Windows.Forms.Label
    Friend WithEvents txtCorreoElectronico As System.Windows.Forms.TextBox
    Friend WithEvents btnAceptar As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
End Class
