' --------------------------------------------------------------------------------
'   The checks frmMain makes, each shown when its case comes
' --------------------------------------------------------------------------------
Public Class ErrorPathTests

    <Fact>
    Public Sub AHexPathThatCannotBeOpenedAbortsProgramming()
        Bench.Run(Sub(B)
                      ' The folder is not created here, so opening the file under it fails.
                      Dim Missing As String = Path.Combine(Path.GetTempPath(), "no-such-folder", "firmware.hex")
                      B.Form.txtHexFilePath.Text = Missing
                      ' The timer starts before the click because the modal dialog keeps
                      ' PerformClick from returning until a button closes it, so the dialog has
                      ' already been answered when the asserts run.
                      B.AnswerNextDialog("OK")
                      B.Form.btnOrigProg.PerformClick()
                      Assert.Equal({"File Problem"}, B.Dialogs)
                      Assert.Contains("Problem opening file. " & Missing & " Aborting programming.", Messages(B.Form))
                  End Sub)
    End Sub

    <Fact>
    Public Sub AFileWithoutTheEndRecordIsQuestioned()
        Bench.Run(Sub(B)
                      Dim Truncated As String = Path.GetTempFileName()
                      File.WriteAllLines(Truncated, File.ReadAllLines(Bench.HexPath).Take(3))
                      B.Form.txtHexFilePath.Text = Truncated
                      ' Answering No refuses the file, so nothing may have been sent to start
                      ' bootloading.
                      B.AnswerNextDialog("No")
                      B.Form.btnOrigProg.PerformClick()
                      Assert.Equal({"Suspicious File"}, B.Dialogs)
                      Assert.DoesNotContain("'Start Bootloading' command sent to the sensor.", Messages(B.Form))
                      ' Taken anyway, the sensor asks on past the last line.
                      B.EnterBootloader()
                      B.AnswerNextDialog("Yes")
                      B.Form.btnOrigProg.PerformClick()
                      File.Delete(Truncated)
                      Assert.True(B.WaitForMessage("Line Number 3 is past the end of the file."))
                  End Sub)
    End Sub

    <Fact>
    Public Sub NoAnswerToStartBootloadingAbortsProgramming()
        Bench.Run(Sub(B)
                      ' The application code does not take the bootloader's commands.
                      B.Form.btnOrigProg.PerformClick()
                      Assert.Contains("No valid response from sensor for 'StartBootloading' command. Aborting Programming.", Messages(B.Form))
                  End Sub)
    End Sub

    <Fact>
    Public Sub AnIdTagTheSensorDoesNotHaveGetsNoAnswer()
        Bench.Run(Sub(B)
                      B.Form.txtIDTag.Text = "5"
                      B.Form.btnStatusRequest.PerformClick()
                      Assert.True(WaitFor(Function() B.SensorOutput().Contains("  not this sensor's ID, ignored")))
                      ' This condition never holds, so the window runs for half a second and any
                      ' late answer has time to show.
                      WaitFor(Function() False, 0.5)
                      Assert.Equal("NO", B.Form.lblSensorDetectedYesNo.Text)
                      Assert.DoesNotContain(Messages(B.Form), Function(m) m.StartsWith("Response:"))
                  End Sub)
    End Sub
End Class
