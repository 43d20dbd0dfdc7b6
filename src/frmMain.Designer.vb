<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblFileIndex = New System.Windows.Forms.Label
        Me.ProgressBarFileIndex = New System.Windows.Forms.ProgressBar
        Me.BreakButton = New System.Windows.Forms.Button
        Me.ProgressBarTerminal = New System.Windows.Forms.ProgressBar
        Me.lblFile = New System.Windows.Forms.Label
        Me.lblTerminal = New System.Windows.Forms.Label
        Me.lblDLLVersion = New System.Windows.Forms.Label
        Me.ProgressBarFile = New System.Windows.Forms.ProgressBar
        Me.CommunicationTimer = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.lblError = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblFileIndex
        '
        Me.lblFileIndex.AutoSize = True
        Me.lblFileIndex.Location = New System.Drawing.Point(12, 68)
        Me.lblFileIndex.Name = "lblFileIndex"
        Me.lblFileIndex.Size = New System.Drawing.Size(49, 13)
        Me.lblFileIndex.TabIndex = 14
        Me.lblFileIndex.Text = "FileIndex"
        '
        'ProgressBarFileIndex
        '
        Me.ProgressBarFileIndex.Location = New System.Drawing.Point(12, 85)
        Me.ProgressBarFileIndex.Name = "ProgressBarFileIndex"
        Me.ProgressBarFileIndex.Size = New System.Drawing.Size(424, 16)
        Me.ProgressBarFileIndex.TabIndex = 15
        '
        'BreakButton
        '
        Me.BreakButton.Location = New System.Drawing.Point(361, 157)
        Me.BreakButton.Name = "BreakButton"
        Me.BreakButton.Size = New System.Drawing.Size(75, 23)
        Me.BreakButton.TabIndex = 13
        Me.BreakButton.Text = "Break"
        '
        'ProgressBarTerminal
        '
        Me.ProgressBarTerminal.Location = New System.Drawing.Point(12, 44)
        Me.ProgressBarTerminal.Name = "ProgressBarTerminal"
        Me.ProgressBarTerminal.Size = New System.Drawing.Size(424, 16)
        Me.ProgressBarTerminal.TabIndex = 10
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(12, 109)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(66, 13)
        Me.lblFile.TabIndex = 11
        Me.lblFile.Text = "File progress"
        '
        'lblTerminal
        '
        Me.lblTerminal.AutoSize = True
        Me.lblTerminal.Location = New System.Drawing.Point(12, 27)
        Me.lblTerminal.Name = "lblTerminal"
        Me.lblTerminal.Size = New System.Drawing.Size(47, 13)
        Me.lblTerminal.TabIndex = 8
        Me.lblTerminal.Text = "Terminal"
        '
        'lblDLLVersion
        '
        Me.lblDLLVersion.Location = New System.Drawing.Point(188, 12)
        Me.lblDLLVersion.Name = "lblDLLVersion"
        Me.lblDLLVersion.Size = New System.Drawing.Size(104, 16)
        Me.lblDLLVersion.TabIndex = 9
        Me.lblDLLVersion.Text = "DLL Version"
        '
        'ProgressBarFile
        '
        Me.ProgressBarFile.Location = New System.Drawing.Point(12, 126)
        Me.ProgressBarFile.Name = "ProgressBarFile"
        Me.ProgressBarFile.Size = New System.Drawing.Size(424, 16)
        Me.ProgressBarFile.TabIndex = 12
        '
        'CommunicationTimer
        '
        Me.CommunicationTimer.Interval = 5000
        '
        'NotifyIcon
        '
        Me.NotifyIcon.Visible = True
        '
        'lblError
        '
        Me.lblError.AutoSize = True
        Me.lblError.Location = New System.Drawing.Point(12, 162)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(39, 13)
        Me.lblError.TabIndex = 16
        Me.lblError.Text = "Label1"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(446, 190)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.lblFileIndex)
        Me.Controls.Add(Me.ProgressBarFileIndex)
        Me.Controls.Add(Me.BreakButton)
        Me.Controls.Add(Me.ProgressBarTerminal)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.lblTerminal)
        Me.Controls.Add(Me.lblDLLVersion)
        Me.Controls.Add(Me.ProgressBarFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "12Comm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblFileIndex As System.Windows.Forms.Label
    Friend WithEvents ProgressBarFileIndex As System.Windows.Forms.ProgressBar
    Friend WithEvents BreakButton As System.Windows.Forms.Button
    Friend WithEvents ProgressBarTerminal As System.Windows.Forms.ProgressBar
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents lblTerminal As System.Windows.Forms.Label
    Friend WithEvents lblDLLVersion As System.Windows.Forms.Label
    Friend WithEvents ProgressBarFile As System.Windows.Forms.ProgressBar
    Friend WithEvents CommunicationTimer As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents lblError As System.Windows.Forms.Label

End Class
