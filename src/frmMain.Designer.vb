<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lstMessage = New System.Windows.Forms.ListBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.labRecords = New System.Windows.Forms.Label
        Me.lstConnect = New System.Windows.Forms.ListBox
        Me.btnGo = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtFile1 = New System.Windows.Forms.TextBox
        Me.txtFile2 = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.uxViewLog = New System.Windows.Forms.Button
        Me.uxDatabaseFile = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.uxDeviceIPList = New System.Windows.Forms.ListBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.uxStatusMessage = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lstMessage
        '
        Me.lstMessage.FormattingEnabled = True
        Me.lstMessage.ItemHeight = 15
        Me.lstMessage.Location = New System.Drawing.Point(14, 35)
        Me.lstMessage.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lstMessage.Name = "lstMessage"
        Me.lstMessage.Size = New System.Drawing.Size(448, 334)
        Me.lstMessage.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Time Log:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(349, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 15)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Totals:"
        '
        'labRecords
        '
        Me.labRecords.Location = New System.Drawing.Point(407, 16)
        Me.labRecords.Name = "labRecords"
        Me.labRecords.Size = New System.Drawing.Size(56, 15)
        Me.labRecords.TabIndex = 4
        Me.labRecords.Text = "0"
        Me.labRecords.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lstConnect
        '
        Me.lstConnect.FormattingEnabled = True
        Me.lstConnect.ItemHeight = 15
        Me.lstConnect.Location = New System.Drawing.Point(784, 414)
        Me.lstConnect.Name = "lstConnect"
        Me.lstConnect.Size = New System.Drawing.Size(476, 289)
        Me.lstConnect.TabIndex = 5
        Me.lstConnect.Visible = False
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(385, 376)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(75, 23)
        Me.btnGo.TabIndex = 6
        Me.btnGo.Text = "Start"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 387)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(119, 15)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "First File Path:"
        '
        'txtFile1
        '
        Me.txtFile1.Location = New System.Drawing.Point(17, 405)
        Me.txtFile1.Name = "txtFile1"
        Me.txtFile1.ReadOnly = True
        Me.txtFile1.Size = New System.Drawing.Size(444, 21)
        Me.txtFile1.TabIndex = 8
        '
        'txtFile2
        '
        Me.txtFile2.Location = New System.Drawing.Point(17, 447)
        Me.txtFile2.Name = "txtFile2"
        Me.txtFile2.ReadOnly = True
        Me.txtFile2.Size = New System.Drawing.Size(444, 21)
        Me.txtFile2.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 429)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(126, 15)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Second File Path:"
        '
        'uxViewLog
        '
        Me.uxViewLog.Location = New System.Drawing.Point(139, 378)
        Me.uxViewLog.Name = "uxViewLog"
        Me.uxViewLog.Size = New System.Drawing.Size(106, 21)
        Me.uxViewLog.TabIndex = 11
        Me.uxViewLog.Text = "View Log"
        Me.uxViewLog.UseVisualStyleBackColor = True
        '
        'uxDatabaseFile
        '
        Me.uxDatabaseFile.Location = New System.Drawing.Point(18, 493)
        Me.uxDatabaseFile.Name = "uxDatabaseFile"
        Me.uxDatabaseFile.ReadOnly = True
        Me.uxDatabaseFile.Size = New System.Drawing.Size(444, 21)
        Me.uxDatabaseFile.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 475)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(105, 15)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Database file:"
        '
        'uxDeviceIPList
        '
        Me.uxDeviceIPList.FormattingEnabled = True
        Me.uxDeviceIPList.ItemHeight = 15
        Me.uxDeviceIPList.Location = New System.Drawing.Point(468, 35)
        Me.uxDeviceIPList.Name = "uxDeviceIPList"
        Me.uxDeviceIPList.Size = New System.Drawing.Size(276, 469)
        Me.uxDeviceIPList.TabIndex = 14
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(465, 16)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(91, 15)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "Device List:"
        '
        'uxStatusMessage
        '
        Me.uxStatusMessage.BackColor = System.Drawing.Color.Red
        Me.uxStatusMessage.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.uxStatusMessage.Location = New System.Drawing.Point(127, 7)
        Me.uxStatusMessage.Name = "uxStatusMessage"
        Me.uxStatusMessage.Size = New System.Drawing.Size(190, 21)
        Me.uxStatusMessage.TabIndex = 17
        Me.uxStatusMessage.Text = "Stop"
        Me.uxStatusMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(752, 526)
        Me.Controls.Add(Me.uxStatusMessage)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.uxDeviceIPList)
        Me.Controls.Add(Me.uxDatabaseFile)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.uxViewLog)
        Me.Controls.Add(Me.txtFile2)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtFile1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.lstConnect)
        Me.Controls.Add(Me.labRecords)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lstMessage)
        Me.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TRU-Communication Server V1.0R2"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstMessage As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents labRecords As System.Windows.Forms.Label
    Friend WithEvents lstConnect As System.Windows.Forms.ListBox
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtFile1 As System.Windows.Forms.TextBox
    Friend WithEvents txtFile2 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents uxViewLog As System.Windows.Forms.Button
    Friend WithEvents uxDatabaseFile As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents uxDeviceIPList As System.Windows.Forms.ListBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents uxStatusMessage As System.Windows.Forms.TextBox

End Class
