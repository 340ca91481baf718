' --------------------------------------------------------------------------------
'   One test for each job of frmMain, against the sensor stand-in
' --------------------------------------------------------------------------------
Public Class JobTests

    <Fact>
    Public Sub StartListsThePortsAndOpensTheSavedOne()
        ' The bench saves 57600, yet its constructor still waits for the port to open at 19200, so
        ' the saved rate shows only in the baud box.
        Bench.Run(Sub(B)
                      Assert.Contains(Bench.PortPath, B.Form.cbbCOMPorts.Items.Cast(Of String))
                      Assert.Equal(Bench.PortPath, B.Form.cbbCOMPorts.Text)
                      Assert.Equal({"9600", "14400", "19200", "28800", "38400", "57600", "115200"}, B.Form.cbbBaudRates.Items.Cast(Of String))
                      Assert.Equal("57600", B.Form.cbbBaudRates.Text)
                      Assert.Equal(Bench.HexPath, B.Form.txtHexFilePath.Text)
                      ' No status request has been made yet, so no sensor counts as detected.
                      Assert.Equal("NO", B.Form.lblSensorDetectedYesNo.Text)
                      Assert.Equal(Color.Red, B.Form.lblSensorDetectedYesNo.BackColor)
                  End Sub, Baud:="57600")
    End Sub

    <Fact>
    Public Sub RefreshShowsAPortLinkedAfterTheStart()
        Bench.Run(Sub(B)
                      ' The second name is a symbolic link to the bench's port, which was made
                      ' after the window listed its ports at start.
                      B.LinkSecondPort()
                      B.Form.btnRefreshPortList.PerformClick()
                      Assert.Contains(Bench.SecondPortPath, B.Form.cbbCOMPorts.Items.Cast(Of String))
                  End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingAPortSavesItAndReopensIt()
        Bench.Run(Sub(B)
                      B.LinkSecondPort()
                      B.Form.btnRefreshPortList.PerformClick()
                      ' The setting is checked at once, but the reopen message is waited for
                      ' because it comes after the change. Both names reach the same
                      ' pseudo-terminal.
                      B.Form.cbbCOMPorts.SelectedItem = Bench.SecondPortPath
                      Assert.Equal(Bench.SecondPortPath, My.Settings.CommPort)
                      Assert.True(B.WaitForMessage("19200 baud, Port " & Bench.SecondPortPath & " opened"))
                  End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingABaudRateSavesIt()
        Bench.Run(Sub(B)
                      B.Form.cbbBaudRates.SelectedItem = "115200"
                      Assert.Equal("115200", My.Settings.Baud)
                  End Sub)
    End Sub

    <Fact>
    Public Sub BrowseTakesTheChosenFileAndSavesIt()
        Bench.Run(Sub(B)
                      ' The box starts empty because LastHexFilePath is "". The answerer types the
                      ' path into the dialog's first editable combo box, then clicks Open.
                      B.AnswerNextDialog("Open", Bench.HexPath)
                      B.Form.btnBrowse.PerformClick()
                      Assert.Equal(Bench.HexPath, B.Form.txtHexFilePath.Text)
                      Assert.Equal(Bench.HexPath, My.Settings.LastHexFilePath)
                      Assert.Equal(Path.GetDirectoryName(Bench.HexPath), My.Settings.InitialBrowseFolder)
                  End Sub, LastHexFilePath:="")
    End Sub

    <Fact>
    Public Sub StatusRequestAtTheIdTagFindsTheApplicationCode()
        Bench.Run(Sub(B)
                      B.Form.txtIDTag.Text = "x"
                      B.Form.btnStatusRequest.PerformClick()
                      Assert.Contains("ID Tag must be a whole number from 0 to 255.", Messages(B.Form))
                      B.Form.txtIDTag.Text = "1"
                      B.Form.btnStatusRequest.PerformClick()
                      Assert.True(B.WaitForMessage("Sensor's Application code is running (Bootloader NOT running)"))
                      Assert.Equal("YES", B.Form.lblSensorDetectedYesNo.Text)
                      Assert.Equal(Color.LightGreen, B.Form.lblSensorDetectedYesNo.BackColor)
                  End Sub)
    End Sub

    <Fact>
    Public Sub EnterBootloaderIsVerifiedAndTheBootloaderRuns()
        Bench.Run(Sub(B)
                      B.Form.txtIDTag.Text = "300"
                      B.Form.btnEnterBootloader.PerformClick()
                      Assert.Contains("ID Tag must be a whole number from 0 to 255.", Messages(B.Form))
                      B.Form.txtIDTag.Text = "0"
                      B.EnterBootloader()
                      ' In the bootloader, the status answer is 01 84 FC FD FE 7C. The sum
                      ' 1+132+252+253+254 is 892, and 892 Mod 256 is 124, which is 7C.
                      B.Form.btnStatusRequest.PerformClick()
                      Assert.True(B.WaitForMessage("Sensor's Bootloader is running"))
                  End Sub)
    End Sub

    ' 200 and the &H89 header sum past 255.
    <Theory, InlineData(1), InlineData(200)>
    Public Sub BootloaderVersionIsShown(ByVal Version As Integer)
        ' For 200 the answer is 89 C8 51, since 137+200 is 337 and 337 Mod 256 is 81, which is 51.
        ' For 1 the answer is 89 01 8A.
        Bench.Run(Sub(B)
                      B.EnterBootloader()
                      B.Form.btnBLverRequest.PerformClick()
                      Assert.True(B.WaitForMessage("Bootloader Version = " & Version & "."))
                  End Sub, BootloaderVersion:=Version)
    End Sub

    <Fact>
    Public Sub BaudCommandIsConfirmedAndThePortFollows()
        Bench.Run(Sub(B)
                      B.EnterBootloader()
                      B.Form.btnChangeBaud.PerformClick()
                      Assert.True(B.WaitForMessage("Sensor confirmed requested baud rate."))
                      Assert.True(B.WaitForMessage("57600 baud, Port " & Bench.PortPath & " opened"))
                  End Sub, Baud:="57600")
    End Sub

    <Fact>
    Public Sub MakePcBaudRate19200ReopensThePort()
        Bench.Run(Sub(B)
                      B.Form.btn19200Baud.PerformClick()
                      Dim Shown As List(Of String) = Messages(B.Form)
                      ' The click's heading is next to last and the reopen message is last, so
                      ' nothing else is logged in between.
                      Assert.Equal("------------ btn19200Baud_Click ---------", Shown(Shown.Count - 2))
                      Assert.Equal("19200 baud, Port " & Bench.PortPath & " opened", Shown.Last())
                  End Sub)
    End Sub

    <Fact>
    Public Sub BareBonesProgrammingSendsEveryLine()
        Bench.Run(Sub(B)
                      B.EnterBootloader()
                      B.Form.btnOrigProg.PerformClick()
                      Assert.True(B.WaitForMessage("Last Line from Hex File Detected."))
                      Assert.Contains("Line Number 4:", Messages(B.Form))
                      Assert.True(B.Form.pbBL.Value > 0)
                      ' The 40 bytes at addresses 0 to 27 are contiguous, so the rows split every
                      ' 16 bytes: 16, 16 and 8.
                      Assert.Equal(Bench.HexData, B.ProgrammedData())
                  End Sub)
    End Sub

    <Fact>
    Public Sub ProgramSensorRunsTheWholeSequence()
        Bench.Run(Sub(B)
                      ' This starts in application mode, so the whole sequence must bring up the
                      ' bootloader itself.
                      B.Form.btnProgram.PerformClick()
                      Assert.True(B.WaitForMessage("Last Line from Hex File Detected."))
                      ' status, enter bootloader, baud command at the chosen rate, start bootloading
                      Dim Taken As IEnumerable(Of String) = B.SensorOutput().Where(Function(l) l.StartsWith("> ") AndAlso Not l.StartsWith("> Line") AndAlso Not l.EndsWith("ignored"))
                      ' The checksums are AA+03=AD, AA+87=131 which becomes 31, 81+0A=8B, and 84
                      ' alone. The commands go to the broadcast ID 00.
                      Assert.Equal({"> AA 00 03 00 00 AD", "> AA 00 87 00 00 31", "> 81 0A 8B", "> 84 84"}, Taken)
                      Assert.Equal(Bench.HexData, B.ProgrammedData())
                  End Sub, Baud:="115200")
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindowAndTheChoicesAreThereAtTheNextStart()
        UiThread.Run(Sub()
                         ' No form is started here, so the application framework makes its own.
                         Using B As New Bench(StartForm:=False)
                             ' What is on disk before this run, so only the save at exit can change it.
                             My.Settings.Save()
                             Dim Main As frmMain = Nothing
                             Dim ClosedByExit As Boolean
                             Dim User As New Windows.Forms.Timer With {.Interval = 100}
                             ' This timer plays the user. It waits until the framework's form has
                             ' opened the port, picks 115200, then clicks Exit.
                             AddHandler User.Tick, Sub()
                                                       Main = Application.OpenForms.OfType(Of frmMain).FirstOrDefault()
                                                       If Main Is Nothing OrElse Not Messages(Main).Contains("19200 baud, Port " & Bench.PortPath & " opened") Then Exit Sub
                                                       User.Dispose()
                                                       Main.cbbBaudRates.SelectedItem = "115200"
                                                       Main.btnExit.PerformClick()
                                                       ' ClosedByExit is true only when the form is
                                                       ' disposed after the Exit click.
                                                       ClosedByExit = Main.IsDisposed
                                                       ' Ends the run even when Exit did not.
                                                       If Not ClosedByExit Then Main.Close()
                                                   End Sub
                             User.Start()
                             ' The program's own start, through the application framework.
                             My.MyApplication.Main(New String() {})
                             Assert.True(ClosedByExit)
                             ' The program's process would end here, and its port with it.
                             Main.ClosePort()
                             ' Reload drops the values in memory. The save before the run left
                             ' 19200 on disk, so 115200 can come back only from the save at exit.
                             My.Settings.Reload()
                             ' Putting the new form on the bench lets Dispose close its port.
                             B.Form = New frmMain()
                             B.Form.Show()
                             Assert.True(WaitFor(Function() B.Form.cbbBaudRates.Text = "115200"))
                         End Using
                     End Sub)
    End Sub

    <Fact>
    Public Sub ClosePortClosesItAndOpenPortOpensItAgain()
        Bench.Run(Sub(B)
                      B.Form.ClosePort()
                      ' With the port closed, the click must not send the frame.
                      B.Form.btnBLverRequest.PerformClick()
                      Assert.DoesNotContain("Bytes Sent:  89 89", Messages(B.Form))
                      B.Form.OpenPort()
                      B.Form.btnBLverRequest.PerformClick()
                      Assert.Contains("Bytes Sent:  89 89", Messages(B.Form))
                      Assert.True(WaitFor(Function() B.SensorOutput().Contains("> 89 ignored")))
                  End Sub)
    End Sub
End Class
