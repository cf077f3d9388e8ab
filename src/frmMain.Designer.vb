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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cmdUpdateCheck = New System.Windows.Forms.Button()
        Me.lblDownloadSpeed = New System.Windows.Forms.Label()
        Me.lblFileSize = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 12)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(476, 23)
        Me.ProgressBar1.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 45)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(323, 22)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "Status"
        '
        'cmdUpdateCheck
        '
        Me.cmdUpdateCheck.ForeColor = System.Drawing.Color.Blue
        Me.cmdUpdateCheck.Location = New System.Drawing.Point(12, 81)
        Me.cmdUpdateCheck.Name = "cmdUpdateCheck"
        Me.cmdUpdateCheck.Size = New System.Drawing.Size(476, 25)
        Me.cmdUpdateCheck.TabIndex = 2
        Me.cmdUpdateCheck.Text = "Update Program"
        Me.cmdUpdateCheck.UseVisualStyleBackColor = True
        '
        'lblDownloadSpeed
        '
        Me.lblDownloadSpeed.Location = New System.Drawing.Point(375, 61)
        Me.lblDownloadSpeed.Name = "lblDownloadSpeed"
        Me.lblDownloadSpeed.Size = New System.Drawing.Size(112, 17)
        Me.lblDownloadSpeed.TabIndex = 3
        Me.lblDownloadSpeed.Text = "Status"
        Me.lblDownloadSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblFileSize
        '
        Me.lblFileSize.Location = New System.Drawing.Point(341, 41)
        Me.lblFileSize.Name = "lblFileSize"
        Me.lblFileSize.Size = New System.Drawing.Size(146, 20)
        Me.lblFileSize.TabIndex = 4
        Me.lblFileSize.Text = "size"
        Me.lblFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 115)
        Me.Controls.Add(Me.lblFileSize)
        Me.Controls.Add(Me.lblDownloadSpeed)
        Me.Controls.Add(Me.cmdUpdateCheck)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AutoUpdate"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblStatus As Label
    Friend WithEvents cmdUpdateCheck As Button
    Friend WithEvents lblDownloadSpeed As Label
    Friend WithEvents lblFileSize As Label
End Class
