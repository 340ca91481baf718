Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices

' --------------------------------------------------------------------------------
'   One UI thread for every test, as the program has one: frmMain, its timers,
'   My.Settings and My.Application all belong to it.
' --------------------------------------------------------------------------------
Public Module UiThread
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private Worker As Thread

    Public Sub Run(ByVal Body As Action)
        SyncLock Work
            If Worker Is Nothing Then
                Worker = New Thread(Sub()
                                        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                        For Each Item As Action In Work.GetConsumingEnumerable()
                                            Item()
                                        Next
                                    End Sub) With {.IsBackground = True}
                Worker.SetApartmentState(ApartmentState.STA)
                Worker.Start()
            End If
        End SyncLock
        Dim Failure As ExceptionDispatchInfo = Nothing
        Using Done As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             Body()
                         Catch ex As Exception
                             Failure = ExceptionDispatchInfo.Capture(ex)
                         Finally
                             Done.Set()
                         End Try
                     End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    ''' <summary>
    ''' Lets the window work, as a user waits, until the condition holds or the time is up.
    ''' </summary>
    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 10) As Boolean
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Condition() OrElse Clock.Elapsed.TotalSeconds > Seconds
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
        Return Condition()
    End Function

    Public Function Messages(ByVal Form As frmMain) As List(Of String)
        Return Form.lstMessages.Items.Cast(Of Object).Select(Function(Item) Item.ToString()).ToList()
    End Function
End Module

' --------------------------------------------------------------------------------
'   The sensor stand-in on a tty of its own, the settings pointing at it, and
'   frmMain started on them.
' --------------------------------------------------------------------------------
Public Class Bench
    Implements IDisposable
    Public Const PortPath As String = "/dev/ttyUSB7"
    Public Const SecondPortPath As String = "/dev/ttyUSB6"
    Public Shared ReadOnly HexPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware.hex")
    ' The programmed data the sensor prints for firmware.hex.
    Public Shared ReadOnly HexData() As String = {
        "000000: 10 11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F",
        "000010: EF 04 F0 00 0E 05 6E 81 D7 FF 12 00 00 00 FF FF",
        "000020: A5 5A 01 02 03 04 05 06"}
    Public Form As frmMain
    ' Captions of the dialogs answered, in order.
    Public ReadOnly Dialogs As New List(Of String)
    Private ReadOnly Sensor As Process
    Private Answerer As Windows.Forms.Timer
    Private ReadOnly SensorLines As New List(Of String)

    Public Sub New(Optional ByVal Baud As String = "19200", Optional ByVal LastHexFilePath As String = Nothing, Optional ByVal StartForm As Boolean = True, Optional ByVal BootloaderVersion As Integer = 1)
        Sensor = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sensor.exe") & """ " & PortPath & " --id 1 --version " & BootloaderVersion) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler Sensor.OutputDataReceived, Sub(s, e)
                                                   SyncLock SensorLines
                                                       If e.Data IsNot Nothing Then SensorLines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Sensor.BeginOutputReadLine()
        If Not WaitFor(Function() SensorOutput().Count > 0) Then Throw New TimeoutException("The sensor stand-in did not start.")
        My.Settings.CommPort = PortPath
        My.Settings.Baud = Baud
        My.Settings.LastHexFilePath = If(LastHexFilePath, HexPath)
        My.Settings.InitialBrowseFolder = ""
        If StartForm Then
            Form = New frmMain()
            Form.Show()
            If Not WaitFor(Function() Messages(Form).Contains("19200 baud, Port " & PortPath & " opened")) Then Throw New TimeoutException("The port did not open.")
        End If
    End Sub

    ''' <summary>
    ''' Runs a test body on the UI thread against a new bench, and takes the bench down after.
    ''' </summary>
    Public Shared Sub Run(ByVal Body As Action(Of Bench), Optional ByVal Baud As String = "19200", Optional ByVal LastHexFilePath As String = Nothing, Optional ByVal BootloaderVersion As Integer = 1)
        UiThread.Run(Sub()
                         Using B As New Bench(Baud, LastHexFilePath, BootloaderVersion:=BootloaderVersion)
                             Body(B)
                         End Using
                     End Sub)
    End Sub

    Public Function SensorOutput() As List(Of String)
        SyncLock SensorLines
            Return SensorLines.ToList()
        End SyncLock
    End Function

    ' The rows the sensor printed after the end-of-file record.
    Public Function ProgrammedData() As List(Of String)
        WaitFor(Function() SensorOutput().SkipWhile(Function(l) l <> "Programmed data:").Count() > HexData.Length)
        Return SensorOutput().SkipWhile(Function(l) l <> "Programmed data:").Skip(1).ToList()
    End Function

    Public Function WaitForMessage(ByVal Text As String) As Boolean
        Return WaitFor(Function() Messages(Form).Contains(Text))
    End Function

    Public Sub EnterBootloader()
        Form.btnEnterBootloader.PerformClick()
        Assert.True(WaitForMessage("Sensor Verified it is entering the Bootloader"))
    End Sub

    ''' <summary>
    ''' Answers the next modal dialog as its user would, from a timer started before the click:
    ''' Fill, when given, is typed into its first box, then the button named is clicked.
    ''' </summary>
    Public Sub AnswerNextDialog(ByVal ButtonText As String, Optional ByVal Fill As String = Nothing)
        Answerer = New Windows.Forms.Timer With {.Interval = 100}
        AddHandler Answerer.Tick, Sub()
                                      Dim Dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) TypeOf f IsNot frmMain AndAlso f.Visible)
                                      If Dialog Is Nothing Then Exit Sub
                                      Answerer.Dispose()
                                      Dialogs.Add(Dialog.Text)
                                      Dim Controls As List(Of Control) = AllControls(Dialog)
                                      If Fill IsNot Nothing Then Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Fill
                                      Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = ButtonText).PerformClick()
                                  End Sub
        Answerer.Start()
    End Sub

    Private Function AllControls(ByVal Parent As Control) As List(Of Control)
        Dim Found As New List(Of Control)
        For Each Child As Control In Parent.Controls
            Found.Add(Child)
            Found.AddRange(AllControls(Child))
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Another name for the sensor's tty, as a second adapter would show.
    ''' </summary>
    Public Sub LinkSecondPort()
        Process.Start("ln", "-sfn " & PortPath & " " & SecondPortPath).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A dialog that never came is not answered in the next test.
        Answerer?.Dispose()
        If Form IsNot Nothing Then
            Form.ClosePort()
            Form.Dispose()
        End If
        Sensor.Kill()
        Sensor.WaitForExit()
        File.Delete(PortPath)
        File.Delete(SecondPortPath)
    End Sub
End Class
