<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AntDWH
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
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AntDWH))
		Me.lblServidor = New System.Windows.Forms.Label()
		Me.pnlTitle = New System.Windows.Forms.Panel()
		Me.btnOcultar = New System.Windows.Forms.Button()
		Me.lblTitle = New System.Windows.Forms.Label()
		Me.pbLogo = New System.Windows.Forms.PictureBox()
		Me.txtServidor = New System.Windows.Forms.TextBox()
		Me.rbHistSem = New System.Windows.Forms.RadioButton()
		Me.rbRangoFechas = New System.Windows.Forms.RadioButton()
		Me.pbUpdate = New System.Windows.Forms.PictureBox()
		Me.btnIniciar = New System.Windows.Forms.Button()
		Me.btnDetener = New System.Windows.Forms.Button()
		Me.dtFecIni = New System.Windows.Forms.DateTimePicker()
		Me.dtFecFin = New System.Windows.Forms.DateTimePicker()
		Me.tmrProceso = New System.Windows.Forms.Timer(Me.components)
		Me.bgwProceso = New System.ComponentModel.BackgroundWorker()
		Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
		Me.lblProcesando = New System.Windows.Forms.Label()
		Me.lblContador = New System.Windows.Forms.Label()
		Me.niAntDWH = New System.Windows.Forms.NotifyIcon(Me.components)
		Me.pnlTitle.SuspendLayout()
		CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.pbUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'lblServidor
		'
		Me.lblServidor.AutoSize = True
		Me.lblServidor.Location = New System.Drawing.Point(12, 78)
		Me.lblServidor.Name = "lblServidor"
		Me.lblServidor.Size = New System.Drawing.Size(61, 13)
		Me.lblServidor.TabIndex = 0
		Me.lblServidor.Text = "Servidor:"
		'
		'pnlTitle
		'
		Me.pnlTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(86, Byte), Integer))
		Me.pnlTitle.Controls.Add(Me.btnOcultar)
		Me.pnlTitle.Controls.Add(Me.lblTitle)
		Me.pnlTitle.Controls.Add(Me.pbLogo)
		Me.pnlTitle.Dock = System.Windows.Forms.DockStyle.Top
		Me.pnlTitle.Location = New System.Drawing.Point(0, 0)
		Me.pnlTitle.Name = "pnlTitle"
		Me.pnlTitle.Size = New System.Drawing.Size(512, 48)
		Me.pnlTitle.TabIndex = 1
		'
		'btnOcultar
		'
		Me.btnOcultar.Location = New System.Drawing.Point(428, 18)
		Me.btnOcultar.Name = "btnOcultar"
		Me.btnOcultar.Size = New System.Drawing.Size(75, 23)
		Me.btnOcultar.TabIndex = 171
		Me.btnOcultar.Text = "Ocultar"
		Me.btnOcultar.UseVisualStyleBackColor = True
		'
		'lblTitle
		'
		Me.lblTitle.AutoSize = True
		Me.lblTitle.Font = New System.Drawing.Font("Calibri", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTitle.ForeColor = System.Drawing.Color.White
		Me.lblTitle.Location = New System.Drawing.Point(50, 8)
		Me.lblTitle.Name = "lblTitle"
		Me.lblTitle.Size = New System.Drawing.Size(251, 33)
		Me.lblTitle.TabIndex = 1
		Me.lblTitle.Text = "ANT DataWareHouse"
		'
		'pbLogo
		'
		Me.pbLogo.Dock = System.Windows.Forms.DockStyle.Left
		Me.pbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
		Me.pbLogo.Location = New System.Drawing.Point(0, 0)
		Me.pbLogo.Name = "pbLogo"
		Me.pbLogo.Size = New System.Drawing.Size(48, 48)
		Me.pbLogo.TabIndex = 0
		Me.pbLogo.TabStop = False
		'
		'txtServidor
		'
		Me.txtServidor.Location = New System.Drawing.Point(79, 74)
		Me.txtServidor.Name = "txtServidor"
		Me.txtServidor.Size = New System.Drawing.Size(424, 21)
		Me.txtServidor.TabIndex = 2
		'
		'rbHistSem
		'
		Me.rbHistSem.AutoSize = True
		Me.rbHistSem.Checked = True
		Me.rbHistSem.Location = New System.Drawing.Point(79, 101)
		Me.rbHistSem.Name = "rbHistSem"
		Me.rbHistSem.Size = New System.Drawing.Size(148, 17)
		Me.rbHistSem.TabIndex = 3
		Me.rbHistSem.TabStop = True
		Me.rbHistSem.Text = "Histórico una semana"
		Me.rbHistSem.UseVisualStyleBackColor = True
		'
		'rbRangoFechas
		'
		Me.rbRangoFechas.AutoSize = True
		Me.rbRangoFechas.Location = New System.Drawing.Point(79, 124)
		Me.rbRangoFechas.Name = "rbRangoFechas"
		Me.rbRangoFechas.Size = New System.Drawing.Size(122, 17)
		Me.rbRangoFechas.TabIndex = 4
		Me.rbRangoFechas.Text = "Rango de Fechas"
		Me.rbRangoFechas.UseVisualStyleBackColor = True
		'
		'pbUpdate
		'
		Me.pbUpdate.Dock = System.Windows.Forms.DockStyle.Left
		Me.pbUpdate.Image = CType(resources.GetObject("pbUpdate.Image"), System.Drawing.Image)
		Me.pbUpdate.Location = New System.Drawing.Point(0, 48)
		Me.pbUpdate.Name = "pbUpdate"
		Me.pbUpdate.Size = New System.Drawing.Size(48, 236)
		Me.pbUpdate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
		Me.pbUpdate.TabIndex = 168
		Me.pbUpdate.TabStop = False
		Me.pbUpdate.Visible = False
		'
		'btnIniciar
		'
		Me.btnIniciar.Location = New System.Drawing.Point(347, 248)
		Me.btnIniciar.Name = "btnIniciar"
		Me.btnIniciar.Size = New System.Drawing.Size(75, 23)
		Me.btnIniciar.TabIndex = 169
		Me.btnIniciar.Text = "Iniciar"
		Me.btnIniciar.UseVisualStyleBackColor = True
		'
		'btnDetener
		'
		Me.btnDetener.Location = New System.Drawing.Point(428, 248)
		Me.btnDetener.Name = "btnDetener"
		Me.btnDetener.Size = New System.Drawing.Size(75, 23)
		Me.btnDetener.TabIndex = 170
		Me.btnDetener.Text = "Detener"
		Me.btnDetener.UseVisualStyleBackColor = True
		'
		'dtFecIni
		'
		Me.dtFecIni.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
		Me.dtFecIni.Location = New System.Drawing.Point(243, 122)
		Me.dtFecIni.Name = "dtFecIni"
		Me.dtFecIni.Size = New System.Drawing.Size(127, 21)
		Me.dtFecIni.TabIndex = 171
		'
		'dtFecFin
		'
		Me.dtFecFin.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
		Me.dtFecFin.Location = New System.Drawing.Point(376, 122)
		Me.dtFecFin.Name = "dtFecFin"
		Me.dtFecFin.Size = New System.Drawing.Size(127, 21)
		Me.dtFecFin.TabIndex = 172
		'
		'tmrProceso
		'
		Me.tmrProceso.Enabled = True
		Me.tmrProceso.Interval = 1000
		'
		'bgwProceso
		'
		Me.bgwProceso.WorkerReportsProgress = True
		'
		'tmrUpdate
		'
		Me.tmrUpdate.Interval = 600000
		'
		'lblProcesando
		'
		Me.lblProcesando.Location = New System.Drawing.Point(76, 146)
		Me.lblProcesando.Name = "lblProcesando"
		Me.lblProcesando.Size = New System.Drawing.Size(427, 94)
		Me.lblProcesando.TabIndex = 173
		'
		'lblContador
		'
		Me.lblContador.AutoSize = True
		Me.lblContador.Location = New System.Drawing.Point(76, 51)
		Me.lblContador.Name = "lblContador"
		Me.lblContador.Size = New System.Drawing.Size(164, 13)
		Me.lblContador.TabIndex = 174
		Me.lblContador.Text = "Proceso de información en:"
		'
		'niAntDWH
		'
		Me.niAntDWH.Icon = CType(resources.GetObject("niAntDWH.Icon"), System.Drawing.Icon)
		Me.niAntDWH.Text = "ANT DataWareHouse"
		Me.niAntDWH.Visible = True
		'
		'AntDWH
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.ClientSize = New System.Drawing.Size(512, 284)
		Me.Controls.Add(Me.lblContador)
		Me.Controls.Add(Me.lblProcesando)
		Me.Controls.Add(Me.dtFecFin)
		Me.Controls.Add(Me.dtFecIni)
		Me.Controls.Add(Me.btnDetener)
		Me.Controls.Add(Me.btnIniciar)
		Me.Controls.Add(Me.lblServidor)
		Me.Controls.Add(Me.pbUpdate)
		Me.Controls.Add(Me.rbRangoFechas)
		Me.Controls.Add(Me.rbHistSem)
		Me.Controls.Add(Me.txtServidor)
		Me.Controls.Add(Me.pnlTitle)
		Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.MinimizeBox = False
		Me.Name = "AntDWH"
		Me.ShowInTaskbar = False
		Me.Text = "ANT DataWareHouse"
		Me.pnlTitle.ResumeLayout(False)
		Me.pnlTitle.PerformLayout()
		CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.pbUpdate, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblServidor As System.Windows.Forms.Label
	Friend WithEvents pnlTitle As System.Windows.Forms.Panel
	Friend WithEvents lblTitle As System.Windows.Forms.Label
	Friend WithEvents pbLogo As System.Windows.Forms.PictureBox
	Friend WithEvents txtServidor As System.Windows.Forms.TextBox
	Friend WithEvents rbHistSem As System.Windows.Forms.RadioButton
    Friend WithEvents rbRangoFechas As System.Windows.Forms.RadioButton
    Friend WithEvents pbUpdate As System.Windows.Forms.PictureBox
    Friend WithEvents btnIniciar As System.Windows.Forms.Button
    Friend WithEvents btnDetener As System.Windows.Forms.Button
    Friend WithEvents dtFecIni As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtFecFin As System.Windows.Forms.DateTimePicker
    Friend WithEvents tmrProceso As System.Windows.Forms.Timer
    Friend WithEvents bgwProceso As System.ComponentModel.BackgroundWorker
    Friend WithEvents tmrUpdate As System.Windows.Forms.Timer
    Friend WithEvents lblProcesando As System.Windows.Forms.Label
    Friend WithEvents lblContador As System.Windows.Forms.Label
    Friend WithEvents niAntDWH As System.Windows.Forms.NotifyIcon
    Friend WithEvents btnOcultar As System.Windows.Forms.Button

End Class
