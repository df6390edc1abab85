<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgreso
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
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgreso))
		Me.ProgressBar = New System.Windows.Forms.ProgressBar
		Me.lblProgreso = New System.Windows.Forms.Label
		Me.btnCancelar = New System.Windows.Forms.Button
		Me.lblTpc = New System.Windows.Forms.Label
		Me.lblTiempoTranscurrido = New System.Windows.Forms.Label
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.lblTiempoRestante = New System.Windows.Forms.Label
		Me.lblTexTiempoTranscurrido = New System.Windows.Forms.Label
		Me.lblTexTiempoRestante = New System.Windows.Forms.Label
		Me.lblProgresoGeneral = New System.Windows.Forms.Label
		Me.lblDebug = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'ProgressBar
		'
		Me.ProgressBar.Location = New System.Drawing.Point(27, 58)
		Me.ProgressBar.Name = "ProgressBar"
		Me.ProgressBar.Size = New System.Drawing.Size(396, 23)
		Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
		Me.ProgressBar.TabIndex = 0
		Me.ProgressBar.Visible = False
		'
		'lblProgreso
		'
		Me.lblProgreso.AutoSize = True
		Me.lblProgreso.Location = New System.Drawing.Point(24, 41)
		Me.lblProgreso.Name = "lblProgreso"
		Me.lblProgreso.Size = New System.Drawing.Size(78, 13)
		Me.lblProgreso.TabIndex = 1
		Me.lblProgreso.Text = "Proceso actual"
		'
		'btnCancelar
		'
		Me.btnCancelar.Location = New System.Drawing.Point(169, 115)
		Me.btnCancelar.Name = "btnCancelar"
		Me.btnCancelar.Size = New System.Drawing.Size(76, 23)
		Me.btnCancelar.TabIndex = 2
		Me.btnCancelar.TabStop = False
		Me.btnCancelar.Text = "Cancelar"
		Me.btnCancelar.UseVisualStyleBackColor = True
		Me.btnCancelar.Visible = False
		'
		'lblTpc
		'
		Me.lblTpc.Location = New System.Drawing.Point(384, 41)
		Me.lblTpc.Name = "lblTpc"
		Me.lblTpc.Size = New System.Drawing.Size(39, 13)
		Me.lblTpc.TabIndex = 5
		Me.lblTpc.Text = "100%"
		Me.lblTpc.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.lblTpc.Visible = False
		'
		'lblTiempoTranscurrido
		'
		Me.lblTiempoTranscurrido.Location = New System.Drawing.Point(374, 103)
		Me.lblTiempoTranscurrido.Name = "lblTiempoTranscurrido"
		Me.lblTiempoTranscurrido.Size = New System.Drawing.Size(49, 13)
		Me.lblTiempoTranscurrido.TabIndex = 7
		Me.lblTiempoTranscurrido.Text = "00:00:00"
		Me.lblTiempoTranscurrido.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Timer1
		'
		'
		'lblTiempoRestante
		'
		Me.lblTiempoRestante.Location = New System.Drawing.Point(374, 125)
		Me.lblTiempoRestante.Name = "lblTiempoRestante"
		Me.lblTiempoRestante.Size = New System.Drawing.Size(49, 13)
		Me.lblTiempoRestante.TabIndex = 8
		Me.lblTiempoRestante.Text = "00:00:00"
		Me.lblTiempoRestante.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.lblTiempoRestante.Visible = False
		'
		'lblTexTiempoTranscurrido
		'
		Me.lblTexTiempoTranscurrido.Location = New System.Drawing.Point(308, 103)
		Me.lblTexTiempoTranscurrido.Name = "lblTexTiempoTranscurrido"
		Me.lblTexTiempoTranscurrido.Size = New System.Drawing.Size(69, 13)
		Me.lblTexTiempoTranscurrido.TabIndex = 9
		Me.lblTexTiempoTranscurrido.Text = "Transcurrido"
		'
		'lblTexTiempoRestante
		'
		Me.lblTexTiempoRestante.Location = New System.Drawing.Point(311, 125)
		Me.lblTexTiempoRestante.Name = "lblTexTiempoRestante"
		Me.lblTexTiempoRestante.Size = New System.Drawing.Size(66, 13)
		Me.lblTexTiempoRestante.TabIndex = 10
		Me.lblTexTiempoRestante.Text = "Restante"
		Me.lblTexTiempoRestante.Visible = False
		'
		'lblProgresoGeneral
		'
		Me.lblProgresoGeneral.AutoSize = True
		Me.lblProgresoGeneral.Location = New System.Drawing.Point(24, 18)
		Me.lblProgresoGeneral.Name = "lblProgresoGeneral"
		Me.lblProgresoGeneral.Size = New System.Drawing.Size(84, 13)
		Me.lblProgresoGeneral.TabIndex = 11
		Me.lblProgresoGeneral.Text = "Proceso general"
		'
		'lblDebug
		'
		Me.lblDebug.AutoSize = True
		Me.lblDebug.Location = New System.Drawing.Point(24, 94)
		Me.lblDebug.Name = "lblDebug"
		Me.lblDebug.Size = New System.Drawing.Size(39, 13)
		Me.lblDebug.TabIndex = 12
		Me.lblDebug.Text = "Debug"
		'
		'frmProgreso
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(443, 151)
		Me.Controls.Add(Me.lblDebug)
		Me.Controls.Add(Me.lblProgresoGeneral)
		Me.Controls.Add(Me.lblTexTiempoRestante)
		Me.Controls.Add(Me.lblTexTiempoTranscurrido)
		Me.Controls.Add(Me.lblTiempoRestante)
		Me.Controls.Add(Me.lblTiempoTranscurrido)
		Me.Controls.Add(Me.lblTpc)
		Me.Controls.Add(Me.btnCancelar)
		Me.Controls.Add(Me.lblProgreso)
		Me.Controls.Add(Me.ProgressBar)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmProgreso"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "frmProgreso"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
	Friend WithEvents lblProgreso As System.Windows.Forms.Label
	Friend WithEvents btnCancelar As System.Windows.Forms.Button
	Friend WithEvents lblTpc As System.Windows.Forms.Label
    Friend WithEvents lblTiempoTranscurrido As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblTiempoRestante As System.Windows.Forms.Label
    Friend WithEvents lblTexTiempoTranscurrido As System.Windows.Forms.Label
    Friend WithEvents lblTexTiempoRestante As System.Windows.Forms.Label
    Friend WithEvents lblProgresoGeneral As System.Windows.Forms.Label
	Friend WithEvents lblDebug As System.Windows.Forms.Label
End Class
