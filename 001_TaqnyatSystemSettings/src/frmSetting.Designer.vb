<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSetting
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSetting))
        Me.BtnTestConn = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxtThreadCount = New System.Windows.Forms.TextBox()
        Me.TxtTrySentCount = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtNotDeliveredVal = New System.Windows.Forms.TextBox()
        Me.TxtDeliveredValue = New System.Windows.Forms.TextBox()
        Me.TxtSuccessSent = New System.Windows.Forms.TextBox()
        Me.TxtNotSentVal = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtPassword = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtUserName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtDataBase = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtHost = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxtSenderName = New System.Windows.Forms.TextBox()
        Me.BtnTestToken = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TxtToken = New System.Windows.Forms.TextBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnTestConn
        '
        Me.BtnTestConn.Location = New System.Drawing.Point(47, 513)
        Me.BtnTestConn.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnTestConn.Name = "BtnTestConn"
        Me.BtnTestConn.Size = New System.Drawing.Size(445, 47)
        Me.BtnTestConn.TabIndex = 10
        Me.BtnTestConn.Text = "Test Connection"
        Me.BtnTestConn.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.TxtThreadCount)
        Me.GroupBox1.Controls.Add(Me.TxtTrySentCount)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.TxtNotDeliveredVal)
        Me.GroupBox1.Controls.Add(Me.TxtDeliveredValue)
        Me.GroupBox1.Controls.Add(Me.TxtSuccessSent)
        Me.GroupBox1.Controls.Add(Me.TxtNotSentVal)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.TxtPassword)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.TxtUserName)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.TxtDataBase)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.TxtPort)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.TxtHost)
        Me.GroupBox1.Controls.Add(Me.BtnTestConn)
        Me.GroupBox1.Location = New System.Drawing.Point(25, 18)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(532, 577)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Oracle DB Setting"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(20, 385)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(98, 18)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "Thread Count"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(22, 341)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(108, 18)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Try send count"
        '
        'TxtThreadCount
        '
        Me.TxtThreadCount.Location = New System.Drawing.Point(213, 377)
        Me.TxtThreadCount.Name = "TxtThreadCount"
        Me.TxtThreadCount.Size = New System.Drawing.Size(308, 26)
        Me.TxtThreadCount.TabIndex = 9
        '
        'TxtTrySentCount
        '
        Me.TxtTrySentCount.Location = New System.Drawing.Point(215, 335)
        Me.TxtTrySentCount.Name = "TxtTrySentCount"
        Me.TxtTrySentCount.Size = New System.Drawing.Size(308, 26)
        Me.TxtTrySentCount.TabIndex = 8
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(20, 469)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(191, 18)
        Me.Label13.TabIndex = 2
        Me.Label13.Text = "Not Delivered value (status)"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(20, 426)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(163, 18)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Delivered value (status)"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(22, 291)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(190, 18)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "Success Sent value (status)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(22, 243)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(161, 18)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Not Sent value (status)"
        '
        'TxtNotDeliveredVal
        '
        Me.TxtNotDeliveredVal.Location = New System.Drawing.Point(213, 467)
        Me.TxtNotDeliveredVal.Name = "TxtNotDeliveredVal"
        Me.TxtNotDeliveredVal.Size = New System.Drawing.Size(308, 26)
        Me.TxtNotDeliveredVal.TabIndex = 11
        '
        'TxtDeliveredValue
        '
        Me.TxtDeliveredValue.Location = New System.Drawing.Point(213, 424)
        Me.TxtDeliveredValue.Name = "TxtDeliveredValue"
        Me.TxtDeliveredValue.Size = New System.Drawing.Size(308, 26)
        Me.TxtDeliveredValue.TabIndex = 10
        '
        'TxtSuccessSent
        '
        Me.TxtSuccessSent.Location = New System.Drawing.Point(215, 289)
        Me.TxtSuccessSent.Name = "TxtSuccessSent"
        Me.TxtSuccessSent.Size = New System.Drawing.Size(308, 26)
        Me.TxtSuccessSent.TabIndex = 7
        '
        'TxtNotSentVal
        '
        Me.TxtNotSentVal.Location = New System.Drawing.Point(215, 241)
        Me.TxtNotSentVal.Name = "TxtNotSentVal"
        Me.TxtNotSentVal.Size = New System.Drawing.Size(308, 26)
        Me.TxtNotSentVal.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(20, 198)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(69, 18)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Password"
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(213, 199)
        Me.TxtPassword.Name = "TxtPassword"
        Me.TxtPassword.Size = New System.Drawing.Size(308, 26)
        Me.TxtPassword.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 155)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 18)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "User Name"
        '
        'TxtUserName
        '
        Me.TxtUserName.Location = New System.Drawing.Point(213, 157)
        Me.TxtUserName.Name = "TxtUserName"
        Me.TxtUserName.Size = New System.Drawing.Size(308, 26)
        Me.TxtUserName.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 18)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "DataBase"
        '
        'TxtDataBase
        '
        Me.TxtDataBase.Location = New System.Drawing.Point(213, 115)
        Me.TxtDataBase.Name = "TxtDataBase"
        Me.TxtDataBase.Size = New System.Drawing.Size(308, 26)
        Me.TxtDataBase.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 69)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Port"
        '
        'TxtPort
        '
        Me.TxtPort.Location = New System.Drawing.Point(213, 73)
        Me.TxtPort.Name = "TxtPort"
        Me.TxtPort.Size = New System.Drawing.Size(308, 26)
        Me.TxtPort.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 18)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Host"
        '
        'TxtHost
        '
        Me.TxtHost.Location = New System.Drawing.Point(213, 31)
        Me.TxtHost.Name = "TxtHost"
        Me.TxtHost.Size = New System.Drawing.Size(308, 26)
        Me.TxtHost.TabIndex = 1
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.TxtSenderName)
        Me.GroupBox2.Controls.Add(Me.BtnTestToken)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.TxtToken)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 621)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(39, 36)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Taqnyat Information"
        Me.GroupBox2.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(30, 79)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(97, 18)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Sender Name"
        '
        'TxtSenderName
        '
        Me.TxtSenderName.Location = New System.Drawing.Point(189, 76)
        Me.TxtSenderName.Name = "TxtSenderName"
        Me.TxtSenderName.Size = New System.Drawing.Size(308, 26)
        Me.TxtSenderName.TabIndex = 12
        '
        'BtnTestToken
        '
        Me.BtnTestToken.Location = New System.Drawing.Point(31, 121)
        Me.BtnTestToken.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnTestToken.Name = "BtnTestToken"
        Me.BtnTestToken.Size = New System.Drawing.Size(447, 51)
        Me.BtnTestToken.TabIndex = 13
        Me.BtnTestToken.Text = "Test Token"
        Me.BtnTestToken.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(30, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(109, 18)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Taqnyat Toekn"
        '
        'TxtToken
        '
        Me.TxtToken.Location = New System.Drawing.Point(189, 29)
        Me.TxtToken.Name = "TxtToken"
        Me.TxtToken.Size = New System.Drawing.Size(308, 26)
        Me.TxtToken.TabIndex = 11
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(58, 621)
        Me.BtnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(211, 51)
        Me.BtnSave.TabIndex = 14
        Me.BtnSave.Text = "Save Setting"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'BtnExit
        '
        Me.BtnExit.Location = New System.Drawing.Point(303, 621)
        Me.BtnExit.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(211, 51)
        Me.BtnExit.TabIndex = 15
        Me.BtnExit.Text = "Exit"
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'FrmSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(570, 690)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FrmSetting"
        Me.Text = "Taqnyat"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnTestConn As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtHost As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents TxtPassword As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxtUserName As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TxtDataBase As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TxtPort As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents TxtToken As TextBox
    Friend WithEvents BtnTestToken As Button
    Friend WithEvents BtnSave As Button
    Friend WithEvents BtnExit As Button
    Friend WithEvents Label7 As Label
    Friend WithEvents TxtSenderName As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents TxtTrySentCount As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents TxtNotSentVal As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents TxtThreadCount As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents TxtSuccessSent As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents TxtNotDeliveredVal As TextBox
    Friend WithEvents TxtDeliveredValue As TextBox
End Class
