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
        Me.components = New System.ComponentModel.Container()
        Me.txtHexFilePath = New System.Windows.Forms.TextBox()
        Me.btnProgram = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.lblSensorDetectedYesNo = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tmrStartUp = New System.Windows.Forms.Timer(Me.components)
        Me.tmrDetectSensor = New System.Windows.Forms.Timer(Me.components)
        Me.btnExit = New System.Windows.Forms.Button()
        Me.lblSerPort = New System.Windows.Forms.Label()
        Me.cbbCOMPorts = New System.Windows.Forms.ComboBox()
        Me.lstMessages = New System.Windows.Forms.ListBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbbBaudRates = New System.Windows.Forms.ComboBox()
        Me.btnStatusRequest = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tmrSensorResponseTimeout = New System.Windows.Forms.Timer(Me.components)
        Me.pbBL = New System.Windows.Forms.ProgressBar()
        Me.btnChangeBaud = New System.Windows.Forms.Button()
        Me.btnBLverRequest = New System.Windows.Forms.Button()
        Me.tmrMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrWait = New System.Windows.Forms.Timer(Me.components)
        Me.btn19200Baud = New System.Windows.Forms.Button()
        Me.txtIDTag = New System.Windows.Forms.TextBox()
        Me.btnEnterBootloader = New System.Windows.Forms.Button()
        Me.gbUtilities = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.btnOrigProg = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lbl19200 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnRefreshPortList = New System.Windows.Forms.Button()
        Me.gbUtilities.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtHexFilePath
        '
        Me.txtHexFilePath.Location = New System.Drawing.Point(129, 25)
        Me.txtHexFilePath.Name = "txtHexFilePath"
        Me.txtHexFilePath.Size = New System.Drawing.Size(480, 22)
        Me.txtHexFilePath.TabIndex = 0
        '
        'btnProgram
        '
        Me.btnProgram.Location = New System.Drawing.Point(176, 163)
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.Size = New System.Drawing.Size(268, 35)
        Me.btnProgram.TabIndex = 1
        Me.btnProgram.Text = "&Program Sensor"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(625, 12)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(102, 34)
        Me.btnBrowse.TabIndex = 2
        Me.btnBrowse.Text = "&Browse..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'lblSensorDetectedYesNo
        '
        Me.lblSensorDetectedYesNo.Location = New System.Drawing.Point(765, 45)
        Me.lblSensorDetectedYesNo.Name = "lblSensorDetectedYesNo"
        Me.lblSensorDetectedYesNo.Size = New System.Drawing.Size(192, 23)
        Me.lblSensorDetectedYesNo.TabIndex = 3
        Me.lblSensorDetectedYesNo.Text = "lblSensorDetectedYesNo"
        Me.lblSensorDetectedYesNo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(595, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(155, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Sensor Detected:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 23)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = ".hex File Path:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tmrStartUp
        '
        '
        'tmrDetectSensor
        '
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(352, 751)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(182, 31)
        Me.btnExit.TabIndex = 6
        Me.btnExit.Text = "E&xit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lblSerPort
        '
        Me.lblSerPort.Location = New System.Drawing.Point(21, 45)
        Me.lblSerPort.Name = "lblSerPort"
        Me.lblSerPort.Size = New System.Drawing.Size(217, 21)
        Me.lblSerPort.TabIndex = 47
        Me.lblSerPort.Text = "Serial Communications Port:"
        Me.lblSerPort.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cbbCOMPorts
        '
        Me.cbbCOMPorts.FormattingEnabled = True
        Me.cbbCOMPorts.Location = New System.Drawing.Point(244, 42)
        Me.cbbCOMPorts.Name = "cbbCOMPorts"
        Me.cbbCOMPorts.Size = New System.Drawing.Size(102, 24)
        Me.cbbCOMPorts.TabIndex = 46
        '
        'lstMessages
        '
        Me.lstMessages.FormattingEnabled = True
        Me.lstMessages.ItemHeight = 16
        Me.lstMessages.Location = New System.Drawing.Point(17, 250)
        Me.lstMessages.Name = "lstMessages"
        Me.lstMessages.Size = New System.Drawing.Size(940, 484)
        Me.lstMessages.TabIndex = 48
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(422, 172)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(154, 21)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "Use Baud Rate:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cbbBaudRates
        '
        Me.cbbBaudRates.FormattingEnabled = True
        Me.cbbBaudRates.Location = New System.Drawing.Point(582, 169)
        Me.cbbBaudRates.Name = "cbbBaudRates"
        Me.cbbBaudRates.Size = New System.Drawing.Size(102, 24)
        Me.cbbBaudRates.TabIndex = 49
        '
        'btnStatusRequest
        '
        Me.btnStatusRequest.Location = New System.Drawing.Point(63, 109)
        Me.btnStatusRequest.Name = "btnStatusRequest"
        Me.btnStatusRequest.Size = New System.Drawing.Size(383, 35)
        Me.btnStatusRequest.TabIndex = 51
        Me.btnStatusRequest.Text = "Send 'Status &Request'"
        Me.btnStatusRequest.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 13.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, -1)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(765, 43)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Note: Only one sensor can be on-line to use the bootloader."
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(115, 30)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(299, 17)
        Me.Label5.TabIndex = 52
        Me.Label5.Text = "Bootloader code uses 19200 baud on start-up"
        '
        'tmrSensorResponseTimeout
        '
        '
        'pbBL
        '
        Me.pbBL.Location = New System.Drawing.Point(17, 212)
        Me.pbBL.Name = "pbBL"
        Me.pbBL.Size = New System.Drawing.Size(940, 23)
        Me.pbBL.TabIndex = 53
        '
        'btnChangeBaud
        '
        Me.btnChangeBaud.Location = New System.Drawing.Point(83, 77)
        Me.btnChangeBaud.Name = "btnChangeBaud"
        Me.btnChangeBaud.Size = New System.Drawing.Size(315, 33)
        Me.btnChangeBaud.TabIndex = 54
        Me.btnChangeBaud.Text = "&Send Baud Command"
        Me.btnChangeBaud.UseVisualStyleBackColor = True
        '
        'btnBLverRequest
        '
        Me.btnBLverRequest.Location = New System.Drawing.Point(116, 27)
        Me.btnBLverRequest.Name = "btnBLverRequest"
        Me.btnBLverRequest.Size = New System.Drawing.Size(233, 35)
        Me.btnBLverRequest.TabIndex = 55
        Me.btnBLverRequest.Text = "Request Bootloader &Version"
        Me.btnBLverRequest.UseVisualStyleBackColor = True
        '
        'tmrMessage
        '
        '
        'tmrWait
        '
        '
        'btn19200Baud
        '
        Me.btn19200Baud.Location = New System.Drawing.Point(136, 55)
        Me.btn19200Baud.Name = "btn19200Baud"
        Me.btn19200Baud.Size = New System.Drawing.Size(237, 31)
        Me.btn19200Baud.TabIndex = 56
        Me.btn19200Baud.Text = "Make PC Baud Rate &19200"
        Me.btn19200Baud.UseVisualStyleBackColor = True
        '
        'txtIDTag
        '
        Me.txtIDTag.Location = New System.Drawing.Point(178, 71)
        Me.txtIDTag.Name = "txtIDTag"
        Me.txtIDTag.Size = New System.Drawing.Size(53, 22)
        Me.txtIDTag.TabIndex = 57
        '
        'btnEnterBootloader
        '
        Me.btnEnterBootloader.Location = New System.Drawing.Point(128, 161)
        Me.btnEnterBootloader.Name = "btnEnterBootloader"
        Me.btnEnterBootloader.Size = New System.Drawing.Size(264, 37)
        Me.btnEnterBootloader.TabIndex = 58
        Me.btnEnterBootloader.Text = "Send 'Enter &Bootloader' command"
        Me.btnEnterBootloader.UseVisualStyleBackColor = True
        '
        'gbUtilities
        '
        Me.gbUtilities.Controls.Add(Me.GroupBox4)
        Me.gbUtilities.Controls.Add(Me.GroupBox2)
        Me.gbUtilities.Controls.Add(Me.btn19200Baud)
        Me.gbUtilities.Controls.Add(Me.Label5)
        Me.gbUtilities.Location = New System.Drawing.Point(1000, 12)
        Me.gbUtilities.Name = "gbUtilities"
        Me.gbUtilities.Size = New System.Drawing.Size(568, 561)
        Me.gbUtilities.TabIndex = 59
        Me.gbUtilities.TabStop = False
        Me.gbUtilities.Text = "Utilities"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.btnOrigProg)
        Me.GroupBox4.Controls.Add(Me.btnChangeBaud)
        Me.GroupBox4.Controls.Add(Me.btnBLverRequest)
        Me.GroupBox4.Location = New System.Drawing.Point(35, 102)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(475, 187)
        Me.GroupBox4.TabIndex = 62
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Bootloader Commands"
        '
        'btnOrigProg
        '
        Me.btnOrigProg.Location = New System.Drawing.Point(54, 127)
        Me.btnOrigProg.Name = "btnOrigProg"
        Me.btnOrigProg.Size = New System.Drawing.Size(378, 35)
        Me.btnOrigProg.TabIndex = 61
        Me.btnOrigProg.Text = "&Original Program Sensor Button (bare bones)"
        Me.btnOrigProg.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lbl19200)
        Me.GroupBox2.Controls.Add(Me.btnStatusRequest)
        Me.GroupBox2.Controls.Add(Me.btnEnterBootloader)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtIDTag)
        Me.GroupBox2.Location = New System.Drawing.Point(21, 309)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(529, 230)
        Me.GroupBox2.TabIndex = 61
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "M300-Like Commands"
        '
        'lbl19200
        '
        Me.lbl19200.AutoSize = True
        Me.lbl19200.Location = New System.Drawing.Point(94, 18)
        Me.lbl19200.Name = "lbl19200"
        Me.lbl19200.Size = New System.Drawing.Size(219, 17)
        Me.lbl19200.TabIndex = 61
        Me.lbl19200.Text = "19200 baud note...written in code"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(269, 71)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(168, 17)
        Me.Label8.TabIndex = 60
        Me.Label8.Text = "(0 addresses all sensors)"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(81, 71)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(81, 21)
        Me.Label6.TabIndex = 59
        Me.Label6.Text = "ID Tag:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.txtHexFilePath)
        Me.GroupBox3.Controls.Add(Me.btnBrowse)
        Me.GroupBox3.Location = New System.Drawing.Point(47, 79)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(797, 66)
        Me.GroupBox3.TabIndex = 60
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Select File for Programming"
        '
        'btnRefreshPortList
        '
        Me.btnRefreshPortList.Location = New System.Drawing.Point(352, 38)
        Me.btnRefreshPortList.Name = "btnRefreshPortList"
        Me.btnRefreshPortList.Size = New System.Drawing.Size(224, 31)
        Me.btnRefreshPortList.TabIndex = 61
        Me.btnRefreshPortList.Text = "Re&fresh Comm Port List"
        Me.btnRefreshPortList.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1582, 822)
        Me.Controls.Add(Me.btnRefreshPortList)
        Me.Controls.Add(Me.pbBL)
        Me.Controls.Add(Me.btnProgram)
        Me.Controls.Add(Me.lblSensorDetectedYesNo)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbbBaudRates)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.gbUtilities)
        Me.Controls.Add(Me.lstMessages)
        Me.Controls.Add(Me.lblSerPort)
        Me.Controls.Add(Me.cbbCOMPorts)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.Label4)
        Me.Name = "frmMain"
        Me.Text = "Bootload 18F25K20"
        Me.gbUtilities.ResumeLayout(False)
        Me.gbUtilities.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtHexFilePath As System.Windows.Forms.TextBox
    Friend WithEvents btnProgram As System.Windows.Forms.Button
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblSensorDetectedYesNo As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tmrStartUp As System.Windows.Forms.Timer
    Friend WithEvents tmrDetectSensor As System.Windows.Forms.Timer
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents lblSerPort As System.Windows.Forms.Label
    Friend WithEvents cbbCOMPorts As System.Windows.Forms.ComboBox
    Friend WithEvents lstMessages As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbbBaudRates As System.Windows.Forms.ComboBox
    Friend WithEvents btnStatusRequest As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tmrSensorResponseTimeout As System.Windows.Forms.Timer
    Friend WithEvents pbBL As System.Windows.Forms.ProgressBar
    Friend WithEvents btnChangeBaud As System.Windows.Forms.Button
    Friend WithEvents btnBLverRequest As System.Windows.Forms.Button
    Friend WithEvents tmrMessage As System.Windows.Forms.Timer
    Friend WithEvents tmrWait As System.Windows.Forms.Timer
    Friend WithEvents btn19200Baud As System.Windows.Forms.Button
    Friend WithEvents txtIDTag As System.Windows.Forms.TextBox
    Friend WithEvents btnEnterBootloader As System.Windows.Forms.Button
    Friend WithEvents gbUtilities As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents btnOrigProg As System.Windows.Forms.Button
    Friend WithEvents btnRefreshPortList As System.Windows.Forms.Button
    Friend WithEvents lbl19200 As System.Windows.Forms.Label

End Class
