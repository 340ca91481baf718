Imports System.IO
Imports System.Threading
Imports System.Text

''' <summary>
''' Drives the flashing sequence. Replies are parsed in SerialPort_DataReceived on the port's own
''' thread, and UI work from there goes through UiSynchronizationContext.Send while the UI thread
''' waits in DoEvents loops.
''' </summary>
Public Class frmMain

    ' serial port variables
    Private InhibitEvent As Boolean
    Private CommandSent As Byte
    ''' <summary>
    ''' These flags are set from the serial thread and polled by the UI thread: 2 = no reply yet, 1
    ''' = positive reply, 0 = negative or invalid reply. Callers set 2 before sending, so an old
    ''' value is not taken as the answer.
    ''' </summary>
    Private BootloaderIsRunning As Integer
    Private SensorAckEnterBLcmd As Integer
    Private ValidBLverAnswer As Integer
    Private BaudCommandAcknowledged As Integer
    Private InitArrayToSend As Boolean
    Private GotResponse As Boolean
    Private StopIt As Boolean
    ''' <summary>
    ''' Drives the receive parser. 0 means the next byte is a reply header, 1 means a 6-byte
    ''' status-shaped reply, and any other value is the command whose reply is being collected.
    ''' </summary>
    Private ResponseExpected1stByte As Byte
    Private MessageFromSerialReceived As String
    Private RequestedBaudRate As Integer
    Private FirmwarePath As String
    Private WithEvents SerialPort As New System.IO.Ports.SerialPort
    Private LineNumber As Integer
    Private BytesReceivedBack As Integer
    ''' <summary>
    ''' Holds one reply at a time. The longest reply parsed uses indexes 0 to 5.
    ''' </summary>
    Private ResponseArray(50) As Byte
    Private BRGVALRequested As Byte
    Private Timeout As Boolean
    Private BaudResponseOK As Boolean
    Private SR As StreamReader
    Private HexFile(0) As String
    Private ArrayToSend(0) As Byte
    ' -----------------------------------------------------------
    ' for sending stuff back to the main user interface thread
    Private UiSynchronizationContext As System.Threading.SynchronizationContext
    ' -----------------------------------------------------------

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' start after windows system has finished laying stuff out.
        tmrStartUp.Enabled = True
        ' Captured on the UI thread. OnUiThread compares against it and the serial thread sends
        ' through it, so it must be set before the port is opened in tmrStartUp_Tick.
        UiSynchronizationContext = System.Threading.SynchronizationContext.Current
    End Sub

    ''' <summary>
    ''' The timer is stopped at once, so startup runs only once.
    ''' </summary>
    Private Sub tmrStartUp_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartUp.Tick
        tmrStartUp.Enabled = False
        Application.DoEvents()
        ' With this set, touching a control from the serial thread throws. All such access
        ' therefore goes through Message or UiSynchronizationContext.
        Control.CheckForIllegalCrossThreadCalls = True

        lbl19200.Text = "Application code always uses 19200 baud " & vbNewLine & "(These  2 buttons change it to 19200)"
        ' default to using ID = 0 as this is the broadcast ID address
        txtIDTag.Text = "0"
        ResponseExpected1stByte = 0 ' not expecting a response from any command yet
        ' put the Sensor Detected indicator clearly out of detction
        lblSensorDetectedYesNo.BackColor = Color.Red
        lblSensorDetectedYesNo.Width = 40
        lblSensorDetectedYesNo.Text = "NO"
        ' Summary: Find and populate combo box with COM ports
        InhibitEvent = True
        ' The flag stops cbbCOMPorts_SelectedIndexChanged from saving the setting and reopening
        ' the port while the list is being filled.
        PopulateCommPortList()
        InhibitEvent = False
        cbbBaudRates.Items.Clear()
        cbbBaudRates.Items.Add("9600")
        cbbBaudRates.Items.Add("14400")
        cbbBaudRates.Items.Add("19200")
        cbbBaudRates.Items.Add("28800")
        cbbBaudRates.Items.Add("38400")
        cbbBaudRates.Items.Add("57600")
        cbbBaudRates.Items.Add("115200")
        Try
            ' FindString returns -1 when nothing matches, which leaves no rate selected.
            cbbBaudRates.SelectedIndex = cbbBaudRates.FindString(My.Settings.Baud)
        Catch ex As Exception
            cbbBaudRates.SelectedIndex = cbbBaudRates.FindString("19200")
        End Try
        txtHexFilePath.Text = My.Settings.LastHexFilePath

        ' The bootloader starts up at 19200 baud.
        OpenPort(19200)

        tmrDetectSensor.Interval = 1000
        tmrDetectSensor.Enabled = True
        tmrDetectSensor.Enabled = False

    End Sub

    ' --------------------------------------------------------------------------------
    '   Populate Comm Port list
    ' --------------------------------------------------------------------------------
    Private Sub PopulateCommPortList()
        cbbCOMPorts.Items.Clear()
        For i As Integer = 0 To My.Computer.Ports.SerialPortNames.Count - 1
            cbbCOMPorts.Items.Add(My.Computer.Ports.SerialPortNames(i))
        Next
        Try
            cbbCOMPorts.SelectedIndex = cbbCOMPorts.FindString(My.Settings.CommPort)    ' having trouble solving why this sometimes blows up
        Catch ex As Exception
            cbbCOMPorts.SelectedIndex = 0
        End Try
    End Sub

    ' --------------------------------------------------------------------------------
    '   Exit this utility
    ' --------------------------------------------------------------------------------
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        EndProgram()
    End Sub
    ''' <summary>
    ''' The DoEvents calls let queued window messages run before the form closes.
    ''' </summary>
    Private Sub EndProgram()
        StopIt = True
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Me.Close()  ' close this Form
    End Sub

    ' --------------------------------------------------------------------------------
    '   When the .hex File Path is assigned or newly chosen
    ' --------------------------------------------------------------------------------
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ' Status polling pauses while the dialog is open and returns to its previous state
        ' afterwards.
        Dim TimerRunningNow As Boolean = tmrDetectSensor.Enabled
        Dim OFD As OpenFileDialog
        tmrDetectSensor.Enabled = False
        ' open a file browser dialog box
        OFD = New OpenFileDialog
        If My.Settings.InitialBrowseFolder = "" Then
            OFD.InitialDirectory = "c:\"
        Else
            OFD.InitialDirectory = My.Settings.InitialBrowseFolder
        End If
        OFD.Filter = "Firmware files (*.hex)|*.hex|All files (*.*)|*.*"
        OFD.FilterIndex = 1
        OFD.RestoreDirectory = True
        ' was a new .hex firmware file selected?
        If OFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            FirmwarePath = OFD.FileName
            My.Settings.InitialBrowseFolder = Path.GetDirectoryName(FirmwarePath)
            My.Settings.LastHexFilePath = FirmwarePath
            txtHexFilePath.Text = FirmwarePath
        End If
        tmrDetectSensor.Enabled = TimerRunningNow
    End Sub

    ' --------------------------------------------------------------------------------
    '   Open Comm Port
    ' --------------------------------------------------------------------------------
    Public Sub OpenPort(Optional ByVal BaudRate As Integer = 19200)
        Dim Serport As String
        Serport = SerialPortName()  ' allow the comm port display to initial set the serial port, -- not really needed
        ' A threshold of 1 raises DataReceived as soon as any byte arrives.
        SerialPort.ReceivedBytesThreshold = 1
        ' --------------------------------------------------------------------------------
        ' Make sure an available serial port was selected or detected.
        ' --------------------------------------------------------------------------------
        If Serport = "" Then
            MsgBox("Please select a Comm Port", MsgBoxStyle.OkOnly, "No Comm Port is Selected")
            Exit Sub
        End If
        ' --------------------------------------------------------------------------------
        '  Open the serial port
        ' --------------------------------------------------------------------------------
        Try
            ' --     close the port in case it was already open
            Try
                ' The port is closed first because PortName and ReadBufferSize cannot be changed
                ' on an open SerialPort.
                If (SerialPort.IsOpen = True) Then
                    SerialPort.Close()
                End If
            Catch ex As Exception
            End Try
            ' --     create this de/encoder object using the pre-selected Serial Port
            With SerialPort
                ' --       settings for serial port
                .PortName = Serport
                .BaudRate = BaudRate
                .Parity = Ports.Parity.None
                .DataBits = 8
                .StopBits = Ports.StopBits.One
                Try
                    .ReadBufferSize = 65536     ' maximum EEProm is 32KB
                Catch ex As Exception
                End Try
            End With
            ' --     open the comm port for this object
            SerialPort.Open()
            Message(SerialPort.BaudRate.ToString & " baud, Port " & SerialPort.PortName & " opened")
            ' --------------------------------------------------------------------------------
            '  Make sure the comm port is open
            ' --------------------------------------------------------------------------------
        Catch er As Exception
            MsgBox("Cannot Open Comm Port " & Serport & ". " & "It may be in use." & vbNewLine & vbNewLine & Err.Description, MsgBoxStyle.OkOnly, "Comm Port Problem")
        End Try
    End Sub
    Public Sub ClosePort()
        Try
            SerialPort.Close()
        Catch exor As Exception
        End Try
    End Sub

    ' --------------------------------------------------------------------------------
    ' -- At the Time this was written, System.Thread.Thread.CurrentThread was not suitable to compare since
    ' -- it created a new object reference each time, I don't know if this has now been fixed in CLR
    ' -- System.Threading.SynchronizationContext.Current works properly within the same thread.
    ' --------------------------------------------------------------------------------
    Private Function OnUiThread() As Boolean
        ' A thread with no SynchronizationContext, such as the serial port's event thread, counts
        ' as off the UI thread.
        Dim OnUiThdRetVal As Boolean = True
        ' -- Get the synchorization context for this thread
        If (System.Threading.SynchronizationContext.Current Is Nothing) Then
            OnUiThdRetVal = False
        Else
            OnUiThdRetVal = System.Threading.SynchronizationContext.Current.Equals(UiSynchronizationContext)
        End If
        Return OnUiThdRetVal
    End Function
    Dim _SerialPortName As String
    Private Sub GetSerialPortName()
        _SerialPortName = cbbCOMPorts.Text
    End Sub
    Private Function SerialPortName() As String
        Dim RetVal As String
        If OnUiThread() Then
            RetVal = cbbCOMPorts.Text
        Else
            ' Send blocks until the UI thread has copied the combo text into _SerialPortName.
            UiSynchronizationContext.Send(AddressOf GetSerialPortName, Nothing)
            RetVal = _SerialPortName
        End If
        Return RetVal
    End Function
    Sub _Message(ByVal NewMessage As String)
        lstMessages.Items.Add(NewMessage)
        lstMessages.SelectedIndex = lstMessages.Items.Count - 1
    End Sub
    Sub Message(ByVal NewMessage As String)
        If OnUiThread() Then
            _Message(NewMessage)
        Else
            ' Send is synchronous, so log lines keep their order across threads.
            UiSynchronizationContext.Send(Sub() _Message(NewMessage), Nothing)
        End If
    End Sub

    ' --------------------------------------------------------------------------------
    '   Update the Sensor Detected indicator
    ' --------------------------------------------------------------------------------
    ' -- this is called from the main window thread using .Send which will not 
    ' -- occur until this thread returns to the message pump, so no instance of
    ' -- color green will be seen while any source is being processed
    ' --------------------------------------------------------------------------------
    Private Sub _UpdateSensorPresentIndicator(ByVal present As Boolean)
        Dim BackColor As Color
        If present Then
            BackColor = Color.LightGreen
        Else
            BackColor = Color.Red
        End If
        lblSensorDetectedYesNo.BackColor = BackColor
        lblSensorDetectedYesNo.Width = 40
        lblSensorDetectedYesNo.Text = "YES"
    End Sub
    ''' <summary>
    ''' Must run before the command is written, so a fast reply is parsed against the new expected
    ''' byte.
    ''' </summary>
    Private Sub PrepareForResponse(ByVal CommandNumber As Byte)
        GotResponse = False
        ResponseExpected1stByte = CommandNumber
        ' Status (&H3) and Enter Bootloader (&H87) both get the same 6-byte status-shaped reply,
        ' which the "Case 1 To &H20" branch parses. &H84 gets no reply of its own, so 0 makes the
        ' parser wait for the sensor's next header byte (&H85, &H86 or &H88).
        If CommandNumber = &H3 Or CommandNumber = &H87 Then ResponseExpected1stByte = &H1
        If CommandNumber = &H84 Then ResponseExpected1stByte = &H0
        BytesReceivedBack = 0
        ReDim ResponseArray(50)
    End Sub
    ''' <summary>
    ''' CByte throws unless txtIDTag holds a whole number from 0 to 255; the caller then sends
    ''' nothing.
    ''' </summary>
    Private Function ReadIdTag(ByRef IdTag As Byte) As Boolean
        Try
            IdTag = CByte(txtIDTag.Text)
            Return True
        Catch ex As Exception
            Message("ID Tag must be a whole number from 0 to 255.")
            Return False
        End Try
    End Function
    Private Sub SendStatusRequest()
        Dim BytesForSensor(4) As Byte
        BytesForSensor(0) = &HAA                        ' Indicates that this message will include the junction address; 
        If Not ReadIdTag(BytesForSensor(1)) Then Exit Sub   ' Sensor Junction Number (0-255)
        BytesForSensor(2) = 3                           ' Command
        BytesForSensor(3) = 0                           ' Status flag byte
        BytesForSensor(4) = 0                           ' Checksum
        PrepareForResponse(&H3)
        CommandSent = &H3
        SendSerialBytes(BytesForSensor)
        Message("Status Request sent to the sensor.")
    End Sub
    Private Sub SendSerialBytes(ByVal X() As Byte, Optional ByVal CalcAndSendChecksum As Boolean = True)
        Try
            Dim TX_checksum As Long
            Dim ByteOfChecksum As Byte
            Dim n As Integer
            Dim LastElementIndex As Integer = X.GetUpperBound(0)
            ' Drops bytes still waiting from an earlier exchange, so they are not parsed as the
            ' reply to this command.
            SerialPort.DiscardInBuffer()
            If CalcAndSendChecksum = True Then      ' add checksum if required
                TX_checksum = 0
                For n = 0 To LastElementIndex
                    ' For example, AA 00 03 00 00 sums to &HAD, so AA 00 03 00 00 AD is sent.
                    TX_checksum = TX_checksum + X(n)
                Next
                TX_checksum = TX_checksum Mod 256
                ByteOfChecksum = CByte(TX_checksum)
                LastElementIndex = LastElementIndex + 1
                ' ReDim Preserve gives the local X a new, longer array. The caller's array keeps
                ' its old length and gets no checksum.
                ReDim Preserve X(LastElementIndex)              ' add an element to the array for the checksum
                X(LastElementIndex) = ByteOfChecksum            ' add the checksum to the array
            End If
            SerialPort.Write(X, 0, LastElementIndex + 1)        ' send the data, including the checksum (if added)
            Dim NewMessage As String
            NewMessage = "Bytes Sent: "
            For n = 0 To X.GetUpperBound(0)
                NewMessage = NewMessage & " " & Hex(X(n))
            Next
            Message(NewMessage)
        Catch ex As Exception
            Message("Bytes not sent: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a status request on each tick while enabled.
    ''' </summary>
    Private Sub tmrDetectSensor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDetectSensor.Tick
        SendStatusRequest()
    End Sub

    Private Sub ProcessRequestForHexLine()
        Dim CheckSum As Integer = 0
        Dim i As Integer
        ' The first line request also ends the Start Bootloading timeout.
        tmrSensorResponseTimeout.Enabled = False    ' if running
        ' the next Hex line has been requested, but must test the checksum
        ' the array on return is of this type...&H88,lownibble, highnibble, checksum
        For i = 0 To 2
            CheckSum = CheckSum + ResponseArray(i)
        Next
        CheckSum = CheckSum Mod 256
        If ResponseArray(0) = &H88 And ResponseArray(3) = CheckSum Then
            ' The line number is little-endian. For example, bytes 88 2C 01 give 44 + 256 * 1 =
            ' 300, and their checksum is (&H88 + &H2C + &H01) Mod 256 = &HB5.
            LineNumber = ResponseArray(1) + 256 * ResponseArray(2)
            If LineNumber > 0 Then  ' increment the status bar
                pbBL.Value = (LineNumber - 1) Mod (pbBL.Maximum + 1)
            End If
            SendHexFileLine()
        Else
            If ResponseArray(0) <> &H88 Then
                Message("ResponseArray(0) <> &H88")
            End If
            If ResponseArray(3) <> CheckSum Then
                Message("Invalid Checksum.")
            End If
        End If
    End Sub

    Private Sub SendHexFileLine()
        Dim ch As String
        Dim S As String
        Dim BytToSend As Byte
        Dim n As Integer
        ' Resets the frame. The flag makes the first byte fill element 0 instead of growing the
        ' array.
        ReDim ArrayToSend(0)
        InitArrayToSend = True
        ' LineNumber comes straight from the sensor's request. A line past the end of HexFile, as
        ' a file without the end-of-file record brings, is reported and not sent.
        If LineNumber > HexFile.GetUpperBound(0) Then
            Message("Line Number " & LineNumber.ToString & " is past the end of the file.")
            Exit Sub
        End If
        S = HexFile(LineNumber)
        For n = 1 To Len(S)
            ch = Mid(S, n, 1)
            If n = 1 Then
                If ch <> ":" Then
                    ' Answering No returns without sending, so the sensor's request gets no line.
                    If (MsgBox("1st character of the line from the selected file was not the expected "":""." & vbNewLine & "Continue?", MsgBoxStyle.YesNo, "Unexpected Character")) = MsgBoxResult.No Then Exit Sub
                End If
                BytToSend = CByte(Asc(ch))
                AddToArrayToSend(BytToSend)
                BytToSend = LowByte(LineNumber)
                AddToArrayToSend(BytToSend)
                BytToSend = HighByte(LineNumber)
                AddToArrayToSend(BytToSend)
            Else
                BytToSend = CByte(Asc(ch))
                AddToArrayToSend(BytToSend)
            End If
        Next
        Message("Line Number " & LineNumber.ToString & ":")
        SendSerialBytes(ArrayToSend, False)
    End Sub

    Private Sub AddToArrayToSend(ByVal B As Byte)
        Dim ub As Integer
        If InitArrayToSend Then
            InitArrayToSend = False
            ArrayToSend(0) = B
        Else
            ub = ArrayToSend.GetUpperBound(0)
            ReDim Preserve ArrayToSend(ub + 1)
            ArrayToSend(ub + 1) = B
        End If
    End Sub

    Private Sub btnProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProgram.Click
        Plan_C()
    End Sub
    Private Sub Plan_C()
        Dim TimeBetween As Integer = 300
        ' Sent at whatever speed the port is open at. If the sensor confirms, the reply handler
        ' reopens the port at 19200, and the next step forces 19200 anyway.
        SendBaudCommand(19200)
        WaitMSecs(TimeBetween)
        btn19200Baud_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
        ' Set to 2 right before the status request, so only its reply changes it. With no reply
        ' within 300 ms, the Enter Bootloader step is taken.
        BootloaderIsRunning = 2
        btnStatusRequest_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
        If BootloaderIsRunning <> 1 Then
            btnEnterBootloader_Click(Nothing, Nothing)
            Message("Waiting for Sensor to enter the bootloader")
            ' Gives the sensor 3 s to restart into its bootloader before the baud change.
            WaitMSecs(3000)
        End If
        btnChangeBaud_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
        btnOrigProg_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
    End Sub
    Private Sub Plan_B()
        Dim TimeBetween As Integer = 300
        btnEnterBootloader_Click(Nothing, Nothing)
        WaitMSecs(3000)
        btnChangeBaud_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
        btnOrigProg_Click(Nothing, Nothing)
        WaitMSecs(TimeBetween)
    End Sub
    Private Sub Plan_A()
        Message("------------ btnProgram.Click ---------")
        ' maybe this is easier than assuming that the user knows about this bootloader....& other bootload utility, which 
        ' will result in a heart attack when no valid 
        Dim MaxAttempts As Integer = 1      ' maxumum number of tries before asking the user what to do.
        Dim Tries As Integer = 0            ' a counter
        While True
            SendBaudCommand(19200)          ' send the baud rate change command
            btn19200Baud_Click(Nothing, Nothing)
            ' Set to 2 right before the status request, so only its reply changes it.
            BootloaderIsRunning = 2         ' to denote that a response hasn't come yet
            btnStatusRequest_Click(Nothing, Nothing)
            tmrWait.Interval = 100
            tmrWait.Enabled = True
            Do
                Application.DoEvents()
            Loop While BootloaderIsRunning = 2 AndAlso tmrWait.Enabled = True
            tmrWait.Enabled = False
            Select Case BootloaderIsRunning
                Case 2
                    Message("No response from the Status Command which was sent to the sensor.")
                    GoTo NextTry
                Case 0
                    SensorAckEnterBLcmd = 2
                    Message("SerialPort.BaudRate.ToString = " & SerialPort.BaudRate.ToString)
                    btnEnterBootloader_Click(Nothing, Nothing)
                    Message("1 CommandSent = " & CommandSent.ToString)
                    tmrWait.Interval = 10000
                    tmrWait.Enabled = True  ' insures that it's not just in the bootloader
                    Message("Start 10 secs")
                    While True
                        Application.DoEvents()
                        ' 2 means the sensor has not answered yet. The loop ends on any reply or
                        ' when the 10 s timer stops.
                        If SensorAckEnterBLcmd = 2 Then
                            If tmrWait.Enabled = False Then
                                Message("2 CommandSent = " & CommandSent.ToString)
                                Message("10 secs Timed out")
                                Message("SerialPort.BytesToRead.ToString = " & SerialPort.BytesToRead.ToString)
                                Application.DoEvents()
                                Exit While
                            End If
                        Else
                            Exit While
                        End If
                    End While
                    tmrWait.Enabled = False
                    Select Case SensorAckEnterBLcmd
                        Case 0
                            Message("Invalid response from the 'Enter Bootloader' Command which was sent to the sensor.")
                            GoTo NextTry
                        Case 2
                            Message("No response from the 'Enter Bootloader' Command which was sent to the sensor.")
                            GoTo NextTry
                        Case 1
                            Message("Waiting for Bootloader to Start up")
                            WaitMSecs(3000)
                            ValidBLverAnswer = 2
                            btnBLverRequest_Click(Nothing, Nothing)
                            tmrWait.Interval = 100
                            tmrWait.Enabled = True
                            Do
                                Application.DoEvents()
                            Loop While ValidBLverAnswer = 2 AndAlso tmrWait.Enabled = True
                            tmrWait.Enabled = False
                            Select Case ValidBLverAnswer
                                Case 0
                                    Message("Invalid response from the 'Enter Bootloader' Command which was sent to the sensor.")
                                    GoTo NextTry
                                Case 2
                                    Message("No response from the 'Enter Bootloader' Command which was sent to the sensor.")
                                    GoTo NextTry
                            End Select
                    End Select
                ' The bootloader is already running, so the sequence goes straight to the baud
                ' change.
                Case 1
                    ' supported version of the bootload is running in the sensor
            End Select
            BaudCommandAcknowledged = 2
            btnChangeBaud_Click(Nothing, Nothing)
            tmrWait.Interval = 100
            tmrWait.Enabled = True
            Do
                Application.DoEvents()
            Loop While BaudCommandAcknowledged = 2 AndAlso tmrWait.Enabled = True
            tmrWait.Enabled = False
            Select Case BaudCommandAcknowledged
                Case 2
                    Message("No response from the 'Set Baud Rate' Command which was sent to the sensor.")
                Case 1  ' successful response from the sensor
                    ' all is good so start the programming
                    btnOrigProg_Click(Nothing, Nothing)
                    Exit Sub
            End Select
            ' wasn't able to communicate with the sensor, so try again or ask the user what to do next
NextTry:
            Tries += 1
            ' With MaxAttempts at 1, the user is asked after every failed try, and Yes starts
            ' another round.
            If Tries >= MaxAttempts Then
                Select Case (MsgBox("Unable to program sensor. Try again?", MsgBoxStyle.YesNo, "Programming Failure"))
                    Case MsgBoxResult.Yes
                        Tries = 0
                    Case MsgBoxResult.No
                        Exit While
                End Select
            End If
        End While
        ' only gets this far if the user chose not to try again
        MsgBox("Rebooting the sensor may help.", MsgBoxStyle.OkOnly, "Possible Solution")
    End Sub

    Private Sub SendStartBootloadingCommand()
        Dim BytesForSensor(0) As Byte
        BytesForSensor(0) = &H84                        ' Command
        ' 0 waits for no particular reply. The sensor's next header byte, &H88 for a line request,
        ' picks the branch.
        PrepareForResponse(0)
        SendSerialBytes(BytesForSensor)
        Message("'Start Bootloading' command sent to the sensor.")
        LineNumber = 0
    End Sub
    Private Sub SendBaudCommand(Optional ByVal Baud As Integer = 0)
        Dim SensorBrgValue As Byte
        Dim BytesForSensor(1) As Byte
        SensorBrgValue = BaudToBrgVal(Baud)                 ' get the proper value for this baud rate to tell the user application what value to use to set the comm port
        ' 0 means the baud was not in the table, which includes the default 0 passed by
        ' btnChangeBaud. In that case the rate selected in the combo is used instead.
        If SensorBrgValue = 0 Then
            ' These seven values must stay the same as in BaudToBrgVal and BrgValToBaud, and must
            ' match the combo's list.
            If cbbBaudRates.SelectedItem.ToString = "9600" Then SensorBrgValue = &H81
            If cbbBaudRates.SelectedItem.ToString = "14400" Then SensorBrgValue = &H56
            If cbbBaudRates.SelectedItem.ToString = "19200" Then SensorBrgValue = &H40
            If cbbBaudRates.SelectedItem.ToString = "28800" Then SensorBrgValue = &H2A
            If cbbBaudRates.SelectedItem.ToString = "38400" Then SensorBrgValue = &H20
            If cbbBaudRates.SelectedItem.ToString = "57600" Then SensorBrgValue = &H15
            If cbbBaudRates.SelectedItem.ToString = "115200" Then SensorBrgValue = &HA
        End If
        ' A BRG value missing from the table makes BrgValToBaud close the program.
        RequestedBaudRate = BrgValToBaud(SensorBrgValue)
        BRGVALRequested = SensorBrgValue
        Message("BaudRate being sent to sensor = " & RequestedBaudRate.ToString)
        BytesForSensor(0) = &H81                                        ' Command
        BytesForSensor(1) = SensorBrgValue
        PrepareForResponse(&H81)
        BaudResponseOK = False
        SendSerialBytes(BytesForSensor)
        Message("Baud rate command sent to the sensor.")
    End Sub
    Private Function BrgValToBaud(ByVal BrgValue As Byte) As Integer
        Dim RetVal As Integer = 0
        If BrgValue = &H81 Then RetVal = 9600
        If BrgValue = &H56 Then RetVal = 14400
        If BrgValue = &H40 Then RetVal = 19200
        If BrgValue = &H2A Then RetVal = 28800
        If BrgValue = &H20 Then RetVal = 38400
        If BrgValue = &H15 Then RetVal = 57600
        If BrgValue = &HA Then RetVal = 115200
        If RetVal = 0 Then
            MsgBox("Illegal BrgValue value. Program will terminate.", MsgBoxStyle.OkOnly, "Incorrect Conversion to Baud Rate")
            EndProgram()
        End If
        Return RetVal
    End Function
    Private Function BaudToBrgVal(ByVal Baud As Integer) As Byte

        Dim RetVal As Byte = 0
        If Baud = 9600 Then RetVal = &H81
        If Baud = 14400 Then RetVal = &H56
        If Baud = 19200 Then RetVal = &H40
        If Baud = 28800 Then RetVal = &H2A
        If Baud = 38400 Then RetVal = &H20
        If Baud = 57600 Then RetVal = &H15
        If Baud = 115200 Then RetVal = &HA
        Return RetVal
    End Function
    ''' <summary>
    ''' Timeout is cleared before the timer starts, so a value from an earlier run does not abort
    ''' this one. The timer has no interval set in the designer, so it fires after the default 100
    ''' ms.
    ''' </summary>
    Private Sub InitTimeOut()
        Timeout = False
        tmrSensorResponseTimeout.Enabled = True
    End Sub

    Private Sub cbbBaudRates_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbbBaudRates.SelectedIndexChanged
        My.Settings.Baud = cbbBaudRates.SelectedItem.ToString
    End Sub

    Private Sub btnStatusRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatusRequest.Click
        Message("--------- btnStatusRequest.Click --------------")
        OpenPort(19200)     ' start from a known baud rate
        SendStatusRequest()
    End Sub

    Private Sub cbbCOMPorts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbbCOMPorts.SelectedIndexChanged
        If InhibitEvent = False Then
            My.Settings.CommPort = cbbCOMPorts.SelectedItem.ToString
            Message("----------------------------")
            OpenPort(19200)     ' start from a known baud rate
        End If
    End Sub

    Private Sub tmrSensorResponseTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSensorResponseTimeout.Tick
        tmrSensorResponseTimeout.Enabled = False
        Timeout = True
    End Sub

    Private Sub txtHexFilePath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHexFilePath.TextChanged
        FirmwarePath = txtHexFilePath.Text
    End Sub
    ''' <summary>
    ''' For example, 300 gives &amp;H2C (44).
    ''' </summary>
    Private Function LowByte(ByVal L As Integer) As Byte
        Dim RetVal As Byte
        Dim k As Integer = 255
        RetVal = CByte(L And k)
        Return RetVal
    End Function


    Private Function HighByte(ByVal L As Integer) As Byte
        Dim RetVal As Byte
        Dim k As Integer = 255

        ' For example, 300 \ 256 = 1. The mask keeps only 8 bits, so line numbers above 65535
        ' wrap.
        L = L \ 256
        L = L And k
        RetVal = CByte(L)

        Return RetVal
    End Function


    Private Sub btnChangeBaud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeBaud.Click
        Message("---------- btnChangeBaud_Click -------------")
        SendBaudCommand()
    End Sub

    Private Sub btnBLverRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBLverRequest.Click
        Message("------------ btnBLverRequest_Click ---------")
        ' Set before sending, so Plan_A can tell "no reply yet" apart from an old answer.
        ValidBLverAnswer = 2
        Dim BytesForSensor(0) As Byte
        BytesForSensor(0) = &H89                        ' Command
        PrepareForResponse(&H89)
        SendSerialBytes(BytesForSensor)
        Message("Bootloader Version query sent to the sensor.")

    End Sub
    Private Sub tmrMessage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMessage.Tick
        tmrMessage.Enabled = False
        Message(MessageFromSerialReceived)
    End Sub
    ' --------------------------------------------------------------------------------
    '   Wait for a specific number of milliseconds
    ' --------------------------------------------------------------------------------
    Private Sub WaitMSecs(ByVal mSecs As Integer)
        ' tmrWait is shared with the polling loops in Plan_A. Anything that stops it or changes
        ' its Interval during this wait ends the wait early. DoEvents keeps the window live, so
        ' clicks, timer ticks and serial replies passed through Send are all handled while
        ' waiting.
        tmrWait.Interval = mSecs
        tmrWait.Enabled = True
        Do While tmrWait.Enabled = True
            Application.DoEvents()
        Loop
    End Sub
    Private Sub tmrWait_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrWait.Tick
        tmrWait.Enabled = False     ' delay over, so stop the timer
    End Sub

    Private Sub btn19200Baud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn19200Baud.Click
        Message("------------ btn19200Baud_Click ---------")
        OpenPort(19200)
    End Sub

    Private Sub btnEnterBootloader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnterBootloader.Click
        Message("--------- btnEnterBootloader.Click --------------")
        OpenPort(19200)     ' start from a known baud rate
        Dim BytesForSensor(4) As Byte
        BytesForSensor(0) = &HAA                            ' Indicated that this message will include the junction address; organization of messages
        If Not ReadIdTag(BytesForSensor(1)) Then Exit Sub   ' Sensor Junction Number
        BytesForSensor(2) = &H87                            ' Command for EnterBootLoader
        BytesForSensor(3) = 0                               ' status msb
        BytesForSensor(4) = 0                               ' status lsb and then the checkbyte will follow in SendSerialBytes
        PrepareForResponse(&H87)
        CommandSent = &H87
        SendSerialBytes(BytesForSensor)
        Message("Enter Bootloader command sent to the sensor.")
    End Sub

    Private Sub btnOrigProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOrigProg.Click
        Message("---------- btnOrigProg_Click -------------")
        ' this is the original button's click event code with any references to the Hex_file string removed
        Message("Opening " & FirmwarePath)
        Try
            SR = New StreamReader(FirmwarePath)

        Catch exr As Exception
            Message("Problem opening file. " & FirmwarePath & " Aborting programming.")
            MsgBox("Problem opening " & FirmwarePath & " Aborting programming", MsgBoxStyle.OkOnly, "File Problem")
            Exit Sub
        End Try
        ReDim HexFile(0)
        Dim LineCount As Integer = 0
        Do Until SR.EndOfStream() = True    ' reads to end of file
            ' The array grows by one element per line, so HexFile(n) holds file line n counted
            ' from zero. This is the same number the sensor asks for.
            ReDim Preserve HexFile(LineCount)         ' prepare for the next line
            HexFile(LineCount) = SR.ReadLine()
            LineCount = LineCount + 1
        Loop
        SR.Close()
        If LineCount = 0 Then
            Message(FirmwarePath & " is empty. Aborting programming.")
            Exit Sub
        End If
        ' The progress range runs from 0 to the last line index.
        pbBL.Maximum = LineCount - 1
        ' ":00000001FF" is the Intel HEX end-of-file record.
        If HexFile(LineCount - 1) <> ":00000001FF" Then
            Dim msgbres As MsgBoxResult = MsgBox("Last line in the file was not ':00000001FF' as expected." & vbNewLine & "Are you sure you want to program using this file?", MsgBoxStyle.YesNo, "Suspicious File")
            If msgbres = MsgBoxResult.No Then Exit Sub
        End If
        ' ready for programming
        ' turn off status request
        tmrDetectSensor.Enabled = False

        ' send the start bootloading command
        SendStartBootloadingCommand()

        ' start the timeout in case the sensor doesn't respond
        InitTimeOut()

        ' wait for the tmrSensorResponseTimeout to time out unless the response comes first
        While tmrSensorResponseTimeout.Enabled = True
            ' wait for a timeout or the response
            Application.DoEvents()
            If GotResponse = True Then Exit While
        End While
        If Timeout = True Then
            Message("No valid response from sensor for 'StartBootloading' command. Aborting Programming.")
            Message("Timeout = " & Timeout.ToString & ";  BaudOK = " & BaudResponseOK.ToString)
            Exit Sub
        End If
    End Sub

    Private Sub btnRefreshPortList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshPortList.Click
        PopulateCommPortList()
    End Sub

    ' --------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------
    Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        ' WARNING:  This subroutine is called on a seperate thread
        Dim BytIn As Byte
        Dim n As Integer
        Dim CheckSum As Integer
        Dim NewLine As String
        Dim StartBL As Byte

        ' One event can carry several bytes, so the loop drains all that are waiting.
        Do
            BytIn = CByte(SerialPort.ReadByte)
            Select Case ResponseExpected1stByte
                Case 0
                    ' PrepareForResponse must run before byte 0 is stored, because it clears
                    ' ResponseArray and resets BytesReceivedBack. The header then lands at index 0
                    ' and the rest of the reply from index 1.
                    If BytIn = &H85 OrElse BytIn = &H86 OrElse BytIn = &H88 Then    ' if these three response bytes
                        PrepareForResponse(BytIn)
                    Else
                        ' An unrecognized byte is still stored at index 0, but the expected byte
                        ' stays 0. The next byte is then treated as a header again and overwrites
                        ' it.
                        Message("Unexpected byte (0x" & Hex(BytIn) & ") received.")
                    End If
                    ResponseArray(0) = BytIn
                    BytesReceivedBack = 1
                Case 1 To &H20  ' the status response is expected
                    Message("3 CommandSent = " & CommandSent.ToString)
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    Message("BytesReceviedBack just incremented to " & BytesReceivedBack.ToString)
                    ' Six bytes: five data bytes, then their sum Mod 256.
                    If BytesReceivedBack = 6 Then
                        BytesReceivedBack = 0
                        ResponseExpected1stByte = 0
                        ' CInt on the first term makes the sum an Integer. Byte plus Byte stays
                        ' Byte in Visual Basic and would overflow past 255.
                        CheckSum = (CInt(ResponseArray(0)) + ResponseArray(1) + ResponseArray(2) + ResponseArray(3) + ResponseArray(4)) Mod 256
                        If ResponseArray(5) <> CheckSum Then
                            Message("Bad Checksum")
                        End If
                        NewLine = "Response:"
                        For n = 0 To 5
                            NewLine = NewLine & " " & ResponseArray(n)
                        Next
                        Message(NewLine)
                        Message("CommandSent = " & CommandSent.ToString)
                        If CommandSent = &H3 Then
                            StartBL = ResponseArray(1)
                            If StartBL = &H84 Then  ' first position of the StartBootload byte
                                ' Bytes 1 to 4 reading 84 FC FD FE mark the bootloader. Any other
                                ' byte 1 means the application code answered.
                                If ResponseArray(2) = &HFC And ResponseArray(3) = &HFD And ResponseArray(4) = &HFE Then  ' this just says, more or less, that it responds to us, so it is online.
                                    BootloaderIsRunning = 1
                                    Message("Sensor's Bootloader is running")
                                End If
                            Else
                                Message("Sensor's Application code is running (Bootloader NOT running)")
                                BootloaderIsRunning = 0
                            End If
                        End If
                        If CommandSent = &H87 Then  ' Enter Bootloader command was last sent
                            If ResponseArray(1) = &H87 Then  ' Enter Bootloader ack byte
                                Message("Sensor Verified it is entering the Bootloader")
                                Message("About to set SensorAckEnterBLcmd = 1")
                                SensorAckEnterBLcmd = 1
                            Else
                                Message("Sensor did NOT Verify that it is entering the Bootloader")
                                Message("About to set SensorAckEnterBLcmd = 0")
                                SensorAckEnterBLcmd = 0
                            End If
                        End If
                        ' Send blocks this thread until the UI thread has updated the indicator.
                        UiSynchronizationContext.Send(Sub() _UpdateSensorPresentIndicator(True), Nothing)
                        tmrDetectSensor.Enabled = False             ' turn off status request
                        ' Cleared so that a later status-shaped reply is not matched against this
                        ' command again.
                        CommandSent = 0                             ' to flag that no Status response was sent.
                        Message("4 CommandSent = " & CommandSent.ToString)
                    End If
                Case &H81   'sensor's Baud request response next
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    If BytesReceivedBack = 3 Then
                        ResponseExpected1stByte = 0
                        tmrSensorResponseTimeout.Enabled = False
                        NewLine = "Response:"
                        For n = 0 To 2
                            NewLine = NewLine & " " & ResponseArray(n)
                        Next
                        Message(NewLine)
                        ' The expected reply is &H81, the BRG value, and their sum Mod 256. For
                        ' example, &H40 gives 81 40 C1.
                        CheckSum = (&H81 + BRGVALRequested) Mod 256
                        If ResponseArray(0) = &H81 And ResponseArray(1) = BRGVALRequested And ResponseArray(2) = CheckSum Then
                            ' The port is reopened on the serial thread, inside its own
                            ' DataReceived handler. This is why OpenPort reads the port name
                            ' through UiSynchronizationContext when it runs off the UI thread.
                            ' Bytes after this are read at the new speed.
                            OpenPort(RequestedBaudRate)  ' success!
                            BaudResponseOK = True
                            Message("Sensor confirmed requested baud rate.")
                            BaudCommandAcknowledged = 1
                        Else
                            Message("Sensor did NOT confirm baud rate.")
                            BaudCommandAcknowledged = 0
                        End If
                    End If
                Case &H85   ' Sensor's Last Line Completed response next
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    ' &H85 and &H86 replies are two bytes: the header and one more byte.
                    If BytesReceivedBack = 2 Then
                        ResponseExpected1stByte = 0
                        Message("Last Line from Hex File Detected.")
                    End If
                Case &H86   'Sensor's Failure Response next
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    If BytesReceivedBack = 2 Then
                        ResponseExpected1stByte = 0
                        Message(">>>>>> failure <<<<<<")
                    End If
                Case &H88   'SendHexFileLine next
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    If BytesReceivedBack = 4 Then
                        ResponseExpected1stByte = 0
                        ' Send runs the handler on the UI thread and blocks this thread until it
                        ' returns, so the next line is written before any further byte is read
                        ' here. The expected byte was reset just above, so the sensor's next
                        ' request parses as a header.
                        UiSynchronizationContext.Send(AddressOf ProcessRequestForHexLine, Nothing)
                    End If
                Case &H89   'Bootloader Version Response next
                    ResponseArray(BytesReceivedBack) = BytIn
                    BytesReceivedBack += 1
                    If BytesReceivedBack = 3 Then
                        ResponseExpected1stByte = 0
                        CheckSum = (CInt(ResponseArray(0)) + ResponseArray(1)) Mod 256
                        ' The reply is &H89, the version and a checksum. For example, version 2
                        ' gives 89 02 8B.
                        If ResponseArray(0) = &H89 And ResponseArray(2) = CheckSum Then
                            Message("Bootloader Version = " & ResponseArray(1).ToString & ".")
                            ValidBLverAnswer = 1
                        Else
                            Message("Bootloader Version message did not validate.")
                            ValidBLverAnswer = 0
                        End If
                    End If
            End Select
        Loop While SerialPort.BytesToRead > 0
    End Sub
End Class
