<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Testrunner
	Inherits System.Windows.Forms.Form

	Private components As System.ComponentModel.IContainer
	Private mainMenu1 As System.Windows.Forms.MainMenu
	Friend WithEvents ButtonRun As System.Windows.Forms.Button
	Friend WithEvents ButtonSkipTests As System.Windows.Forms.Button
	Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
	Friend WithEvents LabelCurrentTestName As System.Windows.Forms.Label

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	' Windows Form Designer
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.mainMenu1 = New System.Windows.Forms.MainMenu()
		Me.ButtonRun = New System.Windows.Forms.Button()
		Me.ButtonSkipTests = New System.Windows.Forms.Button()
		Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
		Me.LabelCurrentTestName = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'ButtonRun
		'
		Me.ButtonRun.Location = New System.Drawing.Point(13, 17)
		Me.ButtonRun.Name = "ButtonRun"
		Me.ButtonRun.Size = New System.Drawing.Size(213, 28)
		Me.ButtonRun.TabIndex = 0
		Me.ButtonRun.Text = "Run"
		'
		'ButtonSkipTests
		'
		Me.ButtonSkipTests.Location = New System.Drawing.Point(12, 55)
		Me.ButtonSkipTests.Name = "ButtonSkipTests"
		Me.ButtonSkipTests.Size = New System.Drawing.Size(213, 28)
		Me.ButtonSkipTests.TabIndex = 1
		Me.ButtonSkipTests.Text = "Skip"
		'
		'ProgressBar1
		'
		Me.ProgressBar1.Location = New System.Drawing.Point(16, 237)
		Me.ProgressBar1.Name = "ProgressBar1"
		Me.ProgressBar1.Size = New System.Drawing.Size(210, 15)
		'
		'LabelCurrentTestName
		'
		Me.LabelCurrentTestName.Location = New System.Drawing.Point(13, 96)
		Me.LabelCurrentTestName.Name = "LabelCurrentTestName"
		Me.LabelCurrentTestName.Size = New System.Drawing.Size(211, 20)
		'
		'Testrunner
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.AutoScroll = True
		Me.ClientSize = New System.Drawing.Size(240, 268)
		Me.Controls.Add(Me.LabelCurrentTestName)
		Me.Controls.Add(Me.ProgressBar1)
		Me.Controls.Add(Me.ButtonSkipTests)
		Me.Controls.Add(Me.ButtonRun)
		Me.Menu = Me.mainMenu1
		Me.Name = "Testrunner"
		Me.Text = "Testrunner"
		Me.ResumeLayout(False)

	End Sub
End Class
