<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSeleccionCertificados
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
        Me.lblCertificadoMensaje = New System.Windows.Forms.Label
        Me.lvCertificadoMensaje = New System.Windows.Forms.ListView
        Me.colMensajeTitular = New System.Windows.Forms.ColumnHeader
        Me.colMensajeEmisor = New System.Windows.Forms.ColumnHeader
        Me.colMensajeCaducidad = New System.Windows.Forms.ColumnHeader
        Me.lblCertificadoDocumentos = New System.Windows.Forms.Label
        Me.lvCertificadoDocumentos = New System.Windows.Forms.ListView
        Me.colDocumentosTitular = New System.Windows.Forms.ColumnHeader
        Me.colDocumentosEmisor = New System.Windows.Forms.ColumnHeader
        Me.colDocumentosCaducidad = New System.Windows.Forms.ColumnHeader
        Me.btnAceptar = New System.Windows.Forms.Button
        Me.btnCancelar = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblCertificadoMensaje
        '
        Me.lblCertificadoMensaje.AutoSize = True
        Me.lblCertificadoMensaje.Location = New System.Drawing.Point(12, 12)
        Me.lblCertificadoMensaje.Name = "lblCertificadoMensaje"
        Me.lblCertificadoMensaje.Size = New System.Drawing.Size(160, 13)
        Me.lblCertificadoMensaje.TabIndex = 0
        Me.lblCertificadoMensaje.Text = "Certificado de firma del envío:"
        '
        'lvCertificadoMensaje
        '
        Me.lvCertificadoMensaje.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colMensajeTitular, Me.colMensajeEmisor, Me.colMensajeCaducidad})
        Me.lvCertificadoMensaje.FullRowSelect = True
        Me.lvCertificadoMensaje.HideSelection = False
        Me.lvCertificadoMensaje.Location = New System.Drawing.Point(15, 30)
        Me.lvCertificadoMensaje.MultiSelect = False
        Me.lvCertificadoMensaje.Name = "lvCertificadoMensaje"
        Me.lvCertificadoMensaje.Size = New System.Drawing.Size(530, 110)
        Me.lvCertificadoMensaje.TabIndex = 1
        Me.lvCertificadoMensaje.UseCompatibleStateImageBehavior = False
        Me.lvCertificadoMensaje.View = System.Windows.Forms.View.Details
        '
        'colMensajeTitular
        '
        Me.colMensajeTitular.Text = "Titular"
        Me.colMensajeTitular.Width = 220
        '
        'colMensajeEmisor
        '
        Me.colMensajeEmisor.Text = "Emisor"
        Me.colMensajeEmisor.Width = 200
        '
        'colMensajeCaducidad
        '
        Me.colMensajeCaducidad.Text = "Caduca"
        Me.colMensajeCaducidad.Width = 90
        '
        'lblCertificadoDocumentos
        '
        Me.lblCertificadoDocumentos.AutoSize = True
        Me.lblCertificadoDocumentos.Location = New System.Drawing.Point(12, 152)
        Me.lblCertificadoDocumentos.Name = "lblCertificadoDocumentos"
        Me.lblCertificadoDocumentos.Size = New System.Drawing.Size(200, 13)
        Me.lblCertificadoDocumentos.TabIndex = 2
        Me.lblCertificadoDocumentos.Text = "Certificado de firma de los documentos:"
        '
        'lvCertificadoDocumentos
        '
        Me.lvCertificadoDocumentos.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colDocumentosTitular, Me.colDocumentosEmisor, Me.colDocumentosCaducidad})
        Me.lvCertificadoDocumentos.FullRowSelect = True
        Me.lvCertificadoDocumentos.HideSelection = False
        Me.lvCertificadoDocumentos.Location = New System.Drawing.Point(15, 170)
        Me.lvCertificadoDocumentos.MultiSelect = False
        Me.lvCertificadoDocumentos.Name = "lvCertificadoDocumentos"
        Me.lvCertificadoDocumentos.Size = New System.Drawing.Size(530, 110)
        Me.lvCertificadoDocumentos.TabIndex = 3
        Me.lvCertificadoDocumentos.UseCompatibleStateImageBehavior = False
        Me.lvCertificadoDocumentos.View = System.Windows.Forms.View.Details
        '
        'colDocumentosTitular
        '
        Me.colDocumentosTitular.Text = "Titular"
        Me.colDocumentosTitular.Width = 220
        '
        'colDocumentosEmisor
        '
        Me.colDocumentosEmisor.Text = "Emisor"
        Me.colDocumentosEmisor.Width = 200
        '
        'colDocumentosCaducidad
        '
        Me.colDocumentosCaducidad.Text = "Caduca"
        Me.colDocumentosCaducidad.Width = 90
        '
        'btnAceptar
        '
        Me.btnAceptar.Location = New System.Drawing.Point(389, 295)
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.Size = New System.Drawing.Size(75, 23)
        Me.btnAceptar.TabIndex = 4
        Me.btnAceptar.Text = "Aceptar"
        Me.btnAceptar.UseVisualStyleBackColor = True
        '
        'btnCancelar
        '
        Me.btnCancelar.Location = New System.Drawing.Point(470, 295)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelar.TabIndex = 5
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'frmSeleccionCertificados
        '
        Me.AcceptButton = Me.btnAceptar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New System.Drawing.Size(560, 330)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnAceptar)
        Me.Controls.Add(Me.lvCertificadoDocumentos)
        Me.Controls.Add(Me.lblCertificadoDocumentos)
        Me.Controls.Add(Me.lvCertificadoMensaje)
        Me.Controls.Add(Me.lblCertificadoMensaje)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSeleccionCertificados"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Selección de certificados"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCertificadoMensaje As System.Windows.Forms.Label
    Friend WithEvents lvCertificadoMensaje As System.Windows.Forms.ListView
    Friend WithEvents colMensajeTitular As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMensajeEmisor As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMensajeCaducidad As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblCertificadoDocumentos As System.Windows.Forms.Label
    Friend WithEvents lvCertificadoDocumentos As System.Windows.Forms.ListView
    Friend WithEvents colDocumentosTitular As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDocumentosEmisor As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDocumentosCaducidad As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnAceptar As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
End Class
