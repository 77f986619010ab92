<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExportData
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExportData))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnSync = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnMinimize = New System.Windows.Forms.Button()
        Me.NotifyIconAPI = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TimerAPI = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.lblGreen = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblRed = New System.Windows.Forms.Label()
        Me.btnFullUpload = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.Snow
        Me.ProgressBar1.ForeColor = System.Drawing.Color.Teal
        Me.ProgressBar1.Location = New System.Drawing.Point(-2, 189)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(563, 15)
        Me.ProgressBar1.Step = 15
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 26
        Me.ProgressBar1.Visible = False
        '
        'btnSync
        '
        Me.btnSync.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnSync.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnSync.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSync.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnSync.Location = New System.Drawing.Point(83, 60)
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Size = New System.Drawing.Size(258, 52)
        Me.btnSync.TabIndex = 25
        Me.btnSync.Text = "Upload"
        Me.btnSync.UseVisualStyleBackColor = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnClose.Location = New System.Drawing.Point(83, 110)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(258, 52)
        Me.btnClose.TabIndex = 23
        Me.btnClose.Text = "Exit"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'btnMinimize
        '
        Me.btnMinimize.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnMinimize.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnMinimize.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMinimize.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnMinimize.Location = New System.Drawing.Point(83, 10)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(258, 52)
        Me.btnMinimize.TabIndex = 24
        Me.btnMinimize.Text = "Click To Minimize"
        Me.btnMinimize.UseVisualStyleBackColor = False
        '
        'NotifyIconAPI
        '
        Me.NotifyIconAPI.Icon = CType(resources.GetObject("NotifyIconAPI.Icon"), System.Drawing.Icon)
        Me.NotifyIconAPI.Text = "Item Customer Upload CSquare"
        Me.NotifyIconAPI.Visible = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'lblGreen
        '
        Me.lblGreen.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.Location = New System.Drawing.Point(21, 167)
        Me.lblGreen.Name = "lblGreen"
        Me.lblGreen.Size = New System.Drawing.Size(24, 13)
        Me.lblGreen.TabIndex = 29
        Me.lblGreen.Text = "Label3"
        Me.lblGreen.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(47, 165)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 15)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Label2"
        '
        'lblRed
        '
        Me.lblRed.BackColor = System.Drawing.Color.Red
        Me.lblRed.ForeColor = System.Drawing.Color.Red
        Me.lblRed.Location = New System.Drawing.Point(19, 167)
        Me.lblRed.Name = "lblRed"
        Me.lblRed.Size = New System.Drawing.Size(24, 13)
        Me.lblRed.TabIndex = 27
        Me.lblRed.Text = "Label1"
        Me.lblRed.Visible = False
        '
        'btnFullUpload
        '
        Me.btnFullUpload.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnFullUpload.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnFullUpload.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFullUpload.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnFullUpload.Location = New System.Drawing.Point(359, 14)
        Me.btnFullUpload.Name = "btnFullUpload"
        Me.btnFullUpload.Size = New System.Drawing.Size(197, 52)
        Me.btnFullUpload.TabIndex = 30
        Me.btnFullUpload.Text = "Full Upload"
        Me.btnFullUpload.UseVisualStyleBackColor = False
        '
        'frmExportData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(218, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(560, 204)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnFullUpload)
        Me.Controls.Add(Me.lblGreen)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblRed)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btnSync)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnMinimize)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmExportData"
        Me.Text = "Item Customer Upload CSquare"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnSync As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents NotifyIconAPI As System.Windows.Forms.NotifyIcon
    Friend WithEvents TimerAPI As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblGreen As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblRed As System.Windows.Forms.Label
    Friend WithEvents btnFullUpload As System.Windows.Forms.Button
End Class
