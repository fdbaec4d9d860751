<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DemoForm
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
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

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.cbOutputFormats = New System.Windows.Forms.ComboBox
		Me.btnRecognizeSelected = New System.Windows.Forms.Button
		Me.lblLoadedImages = New System.Windows.Forms.Label
		Me.lblProgress = New System.Windows.Forms.Label
		Me.lblPreview = New System.Windows.Forms.Label
		Me.panel1 = New System.Windows.Forms.Panel
		Me.pbPreview = New System.Windows.Forms.PictureBox
		Me.btnLoad = New System.Windows.Forms.Button
		Me.lblOutputFormat = New System.Windows.Forms.Label
		Me.btnSave = New System.Windows.Forms.Button
		Me.lstLoadedImages = New System.Windows.Forms.ListBox
		Me.btnCancel = New System.Windows.Forms.Button
		Me.prgRecognition = New System.Windows.Forms.ProgressBar
		Me.btnRecognize = New System.Windows.Forms.Button
		Me.panel1.SuspendLayout()
		CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		' 
		' cbOutputFormats
		' 
		Me.cbOutputFormats.FormattingEnabled = True
		Me.cbOutputFormats.Items.AddRange(New Object() {"RTF", "DOC", "PDF", "HTML", "TXT"})
		Me.cbOutputFormats.Location = New System.Drawing.Point(13, 156)
		Me.cbOutputFormats.Name = "cbOutputFormats"
		Me.cbOutputFormats.Size = New System.Drawing.Size(136, 21)
		Me.cbOutputFormats.TabIndex = 25
		' 
		' btnRecognizeSelected
		' 
		Me.btnRecognizeSelected.Location = New System.Drawing.Point(12, 46)
		Me.btnRecognizeSelected.Name = "btnRecognizeSelected"
		Me.btnRecognizeSelected.Size = New System.Drawing.Size(137, 23)
		Me.btnRecognizeSelected.TabIndex = 24
		Me.btnRecognizeSelected.Text = "Recognize Selected"
		Me.btnRecognizeSelected.UseVisualStyleBackColor = True
		' 
		' lblLoadedImages
		' 
		Me.lblLoadedImages.AutoSize = True
		Me.lblLoadedImages.Location = New System.Drawing.Point(12, 194)
		Me.lblLoadedImages.Name = "lblLoadedImages"
		Me.lblLoadedImages.Size = New System.Drawing.Size(80, 13)
		Me.lblLoadedImages.TabIndex = 23
		Me.lblLoadedImages.Text = "Loaded Images"
		' 
		' lblProgress
		' 
		Me.lblProgress.AutoSize = True
		Me.lblProgress.Location = New System.Drawing.Point(12, 360)
		Me.lblProgress.Name = "lblProgress"
		Me.lblProgress.Size = New System.Drawing.Size(48, 13)
		Me.lblProgress.TabIndex = 22
		Me.lblProgress.Text = "Progress"
		' 
		' lblPreview
		' 
		Me.lblPreview.AutoSize = True
		Me.lblPreview.Location = New System.Drawing.Point(190, 20)
		Me.lblPreview.Name = "lblPreview"
		Me.lblPreview.Size = New System.Drawing.Size(45, 13)
		Me.lblPreview.TabIndex = 21
		Me.lblPreview.Text = "Preview"
		' 
		' panel1
		' 
		Me.panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.panel1.AutoScroll = True
		Me.panel1.Controls.Add(Me.pbPreview)
		Me.panel1.Location = New System.Drawing.Point(187, 38)
		Me.panel1.Name = "panel1"
		Me.panel1.Size = New System.Drawing.Size(286, 390)
		Me.panel1.TabIndex = 20
		' 
		' pbPreview
		' 
		Me.pbPreview.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pbPreview.Location = New System.Drawing.Point(2, 1)
		Me.pbPreview.Name = "pbPreview"
		Me.pbPreview.Size = New System.Drawing.Size(281, 386)
		Me.pbPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
		Me.pbPreview.TabIndex = 6
		Me.pbPreview.TabStop = False
		' 
		' btnLoad
		' 
		Me.btnLoad.Location = New System.Drawing.Point(12, 20)
		Me.btnLoad.Name = "btnLoad"
		Me.btnLoad.Size = New System.Drawing.Size(137, 23)
		Me.btnLoad.TabIndex = 14
		Me.btnLoad.Text = "Load"
		Me.btnLoad.UseVisualStyleBackColor = True
		' 
		' lblOutputFormat
		' 
		Me.lblOutputFormat.AutoSize = True
		Me.lblOutputFormat.Location = New System.Drawing.Point(12, 140)
		Me.lblOutputFormat.Name = "lblOutputFormat"
		Me.lblOutputFormat.Size = New System.Drawing.Size(126, 13)
		Me.lblOutputFormat.TabIndex = 26
		Me.lblOutputFormat.Text = "Output Document Format"
		' 
		' btnSave
		' 
		Me.btnSave.Location = New System.Drawing.Point(12, 100)
		Me.btnSave.Name = "btnSave"
		Me.btnSave.Size = New System.Drawing.Size(137, 23)
		Me.btnSave.TabIndex = 16
		Me.btnSave.Text = "Save"
		Me.btnSave.UseVisualStyleBackColor = True
		' 
		' lstLoadedImages
		' 
		Me.lstLoadedImages.FormattingEnabled = True
		Me.lstLoadedImages.HorizontalScrollbar = True
		Me.lstLoadedImages.Location = New System.Drawing.Point(12, 210)
		Me.lstLoadedImages.Name = "lstLoadedImages"
		Me.lstLoadedImages.Size = New System.Drawing.Size(137, 134)
		Me.lstLoadedImages.TabIndex = 19
		' 
		' btnCancel
		' 
		Me.btnCancel.Location = New System.Drawing.Point(22, 405)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(117, 23)
		Me.btnCancel.TabIndex = 18
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		' 
		' prgRecognition
		' 
		Me.prgRecognition.Location = New System.Drawing.Point(12, 376)
		Me.prgRecognition.Name = "prgRecognition"
		Me.prgRecognition.Size = New System.Drawing.Size(137, 20)
		Me.prgRecognition.Style = System.Windows.Forms.ProgressBarStyle.Continuous
		Me.prgRecognition.TabIndex = 17
		' 
		' btnRecognize
		' 
		Me.btnRecognize.Location = New System.Drawing.Point(12, 73)
		Me.btnRecognize.Name = "btnRecognize"
		Me.btnRecognize.Size = New System.Drawing.Size(137, 23)
		Me.btnRecognize.TabIndex = 15
		Me.btnRecognize.Text = "Recognize All"
		Me.btnRecognize.UseVisualStyleBackColor = True
		' 
		' DemoForm
		' 
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6F, 13F)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(484, 448)
		Me.Controls.Add(Me.cbOutputFormats)
		Me.Controls.Add(Me.btnRecognizeSelected)
		Me.Controls.Add(Me.lblLoadedImages)
		Me.Controls.Add(Me.lblProgress)
		Me.Controls.Add(Me.lblPreview)
		Me.Controls.Add(Me.panel1)
		Me.Controls.Add(Me.btnLoad)
		Me.Controls.Add(Me.lblOutputFormat)
		Me.Controls.Add(Me.btnSave)
		Me.Controls.Add(Me.lstLoadedImages)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.prgRecognition)
		Me.Controls.Add(Me.btnRecognize)
		Me.Name = "DemoForm"
		Me.Text = "SmartOCR SDK Demo VB.NET"
		Me.panel1.ResumeLayout(False)
		Me.panel1.PerformLayout()
		CType(Me.pbPreview, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Private WithEvents cbOutputFormats As System.Windows.Forms.ComboBox
	Private WithEvents btnRecognizeSelected As System.Windows.Forms.Button
	Private WithEvents lblLoadedImages As System.Windows.Forms.Label
	Private WithEvents lblProgress As System.Windows.Forms.Label
	Private WithEvents lblPreview As System.Windows.Forms.Label
	Private WithEvents panel1 As System.Windows.Forms.Panel
	Private WithEvents pbPreview As System.Windows.Forms.PictureBox
	Private WithEvents btnLoad As System.Windows.Forms.Button
	Private WithEvents lblOutputFormat As System.Windows.Forms.Label
	Private WithEvents btnSave As System.Windows.Forms.Button
	Private WithEvents lstLoadedImages As System.Windows.Forms.ListBox
	Private WithEvents btnCancel As System.Windows.Forms.Button
	Private WithEvents prgRecognition As System.Windows.Forms.ProgressBar
	Private WithEvents btnRecognize As System.Windows.Forms.Button
End Class
