' --------------------------------------------------------------------------------
' STAND-IN for the sensor: its PIC18F25K20 running either its application code or its
' bootloader, at the far end of a serial line. It makes a pseudo-terminal, links the name of
' its far end at the path given (default /dev/ttyUSB0) and answers the protocol as frmMain
' speaks it, every answer computed from what it received. It prints each command it takes
' and its answer, and after the end-of-file record the programmed data by address.
' Usage: mono Sensor.exe [path] [--id N] [--version N]
' --------------------------------------------------------------------------------
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Module Sensor
    Private BootloaderVersion As Byte = 1
    ' The values frmMain's BaudToBrgVal gives for 9600 to 115200 baud.
    Private ReadOnly BrgValues() As Byte = {&H81, &H56, &H40, &H2A, &H20, &H15, &HA}

    Private Declare Function openpty Lib "libc" (ByRef Master As Integer, ByRef Slave As Integer, ByVal Name As IntPtr, ByVal Termp As IntPtr, ByVal Winp As IntPtr) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal Fd As Integer) As IntPtr
    Private Declare Function tcgetattr Lib "libc" (ByVal Fd As Integer, ByVal Termios() As Byte) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal Termios() As Byte)
    Private Declare Function tcsetattr Lib "libc" (ByVal Fd As Integer, ByVal Actions As Integer, ByVal Termios() As Byte) As Integer
    Private Declare Function symlink Lib "libc" (ByVal Target As String, ByVal LinkPath As String) As Integer
    Private Declare Function unlink Lib "libc" (ByVal LinkPath As String) As Integer
    Private Declare Function read Lib "libc" (ByVal Fd As Integer, ByVal Buffer() As Byte, ByVal Count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal Fd As Integer, ByVal Buffer() As Byte, ByVal Count As IntPtr) As IntPtr

    ' The pseudo-terminal's master side: Mono's FileStream takes no descriptor it did not open.
    Private Line As Integer
    Private Id As Byte = 1
    Private InBootloader As Boolean
    Private Programming As Boolean
    Private LineWanted As Integer
    Private ExtendedAddress As Integer
    Private ReadOnly Memory As New SortedDictionary(Of Integer, Byte)

    Sub Main(ByVal Args() As String)
        Dim LinkPath As String = "/dev/ttyUSB0"
        For i As Integer = 0 To Args.Length - 1
            If Args(i) = "--id" Then
                i += 1
                Id = CByte(Args(i))
            ElseIf Args(i) = "--version" Then
                i += 1
                BootloaderVersion = CByte(Args(i))
            Else
                LinkPath = Args(i)
            End If
        Next
        Dim Master, Slave As Integer
        If openpty(Master, Slave, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) <> 0 Then Throw New IOException("openpty failed")
        ' Raw mode: no echo, no line editing, no translation of bytes.
        Dim Termios(127) As Byte
        tcgetattr(Slave, Termios)
        cfmakeraw(Termios)
        tcsetattr(Slave, 0, Termios)
        ' Slave stays open, so the program can close and reopen the port without a hangup.
        Dim SlaveName As String = Marshal.PtrToStringAnsi(ptsname(Master))
        unlink(LinkPath)
        If symlink(SlaveName, LinkPath) <> 0 Then Throw New IOException("Cannot link " & LinkPath)
        Line = Master
        Console.WriteLine("Sensor " & Id & " on " & LinkPath & " (" & SlaveName & "), application code running")
        Do
            Dim Header As Byte = NextBytes(1)(0)
            If Header = &HAA Then
                TakeAddressedCommand()
            ElseIf InBootloader AndAlso Header = &H81 Then
                TakeBaudCommand()
            ElseIf InBootloader AndAlso Header = &H89 Then
                TakeVersionQuery()
            ElseIf InBootloader AndAlso Header = &H84 Then
                TakeStartBootloading()
            ElseIf Programming AndAlso Header = AscW(":") Then
                TakeHexLine()
            Else
                Console.WriteLine("> " & Hex(Header) & " ignored")
            End If
        Loop
    End Sub

    ' --------------------------------------------------------------------------------
    '   Frames
    ' --------------------------------------------------------------------------------
    Private Function NextBytes(ByVal Count As Integer) As Byte()
        Dim Bytes(Count - 1) As Byte
        Dim Cell(0) As Byte
        For n As Integer = 0 To Count - 1
            If read(Line, Cell, New IntPtr(1)).ToInt32() <> 1 Then Throw New EndOfStreamException("The line closed.")
            Bytes(n) = Cell(0)
        Next
        Return Bytes
    End Function

    ''' <summary>
    ''' Reads the rest of a frame whose header was taken and tells whether its last byte is the
    ''' sum of the others Mod 256, as SendSerialBytes makes it.
    ''' </summary>
    Private Function TakeFrame(ByVal Header As Byte, ByVal RestLength As Integer, ByRef Frame() As Byte) As Boolean
        Frame = New Byte() {Header}.Concat(NextBytes(RestLength)).ToArray()
        Dim Valid As Boolean = Frame(Frame.Length - 1) = Checksum(Frame, Frame.Length - 1)
        Console.WriteLine("> " & HexBytes(Frame) & If(Valid, "", " bad checksum, ignored"))
        Return Valid
    End Function

    Private Function Checksum(ByVal Bytes() As Byte, ByVal Count As Integer) As Byte
        Dim Sum As Integer = 0
        For n As Integer = 0 To Count - 1
            Sum += Bytes(n)
        Next
        Return CByte(Sum Mod 256)
    End Function

    ' Appends the checksum and sends the answer.
    Private Sub Answer(ByVal ParamArray Bytes() As Byte)
        Send(Bytes.Concat({Checksum(Bytes, Bytes.Length)}).ToArray())
    End Sub

    Private Sub Send(ByVal Frame() As Byte)
        write(Line, Frame, New IntPtr(Frame.Length))
        Console.WriteLine("< " & HexBytes(Frame))
    End Sub

    Private Function HexBytes(ByVal Bytes() As Byte) As String
        Return String.Join(" ", Bytes.Select(Function(B) B.ToString("X2")))
    End Function

    ' --------------------------------------------------------------------------------
    '   Commands
    ' --------------------------------------------------------------------------------
    ' AA id cmd 00 00 cs: for this sensor's ID or for 0, the broadcast.
    Private Sub TakeAddressedCommand()
        Dim Frame() As Byte = Nothing
        If Not TakeFrame(&HAA, 5, Frame) Then Exit Sub
        If Frame(1) <> Id AndAlso Frame(1) <> 0 Then
            Console.WriteLine("  not this sensor's ID, ignored")
        ElseIf Frame(2) = &H3 Then
            ' The bootloader marks itself with 84 FC FD FE; the application code echoes the command.
            If InBootloader Then Answer(Id, &H84, &HFC, &HFD, &HFE) Else Answer(Id, &H3, 0, 0, 0)
        ElseIf Frame(2) = &H87 Then
            Answer(Id, &H87, 0, 0, 0)
            InBootloader = True
            Console.WriteLine("  bootloader running")
        End If
    End Sub

    Private Sub TakeBaudCommand()
        Dim Frame() As Byte = Nothing
        If TakeFrame(&H81, 2, Frame) AndAlso BrgValues.Contains(Frame(1)) Then Answer(&H81, Frame(1))
    End Sub

    Private Sub TakeVersionQuery()
        Dim Frame() As Byte = Nothing
        If TakeFrame(&H89, 1, Frame) Then Answer(&H89, BootloaderVersion)
    End Sub

    Private Sub TakeStartBootloading()
        Dim Frame() As Byte = Nothing
        If Not TakeFrame(&H84, 1, Frame) Then Exit Sub
        Programming = True
        ExtendedAddress = 0
        Memory.Clear()
        RequestLine(0)
    End Sub

    Private Sub RequestLine(ByVal Number As Integer)
        LineWanted = Number
        Answer(&H88, CByte(Number And 255), CByte((Number \ 256) And 255))
    End Sub

    ' --------------------------------------------------------------------------------
    '   ':' lo hi and the rest of one Intel HEX line, as SendHexFileLine sends it
    ' --------------------------------------------------------------------------------
    Private Sub TakeHexLine()
        Dim Number() As Byte = NextBytes(2)
        Dim Text As String = ":" & Encoding.ASCII.GetString(NextBytes(2))
        Dim Record() As Byte = Nothing
        Dim ByteCount As Integer
        If Integer.TryParse(Text.Substring(1), Globalization.NumberStyles.HexNumber, Nothing, ByteCount) Then
            ' address (4), type (2), data and checksum (2) follow the count
            Text &= Encoding.ASCII.GetString(NextBytes(8 + 2 * ByteCount))
            Record = ParseRecord(Text)
        End If
        Dim LineNumber As Integer = Number(0) + 256 * Number(1)
        Console.WriteLine("> Line " & LineNumber & " " & Text)
        If Record Is Nothing OrElse LineNumber <> LineWanted Then
            Console.WriteLine("  bad line")
            Programming = False
            Send({&H86, Number(0)})
            Exit Sub
        End If
        Dim Offset As Integer = Record(1) * 256 + Record(2)
        Select Case Record(3)
            Case 0
                For n As Integer = 0 To ByteCount - 1
                    Memory(ExtendedAddress + Offset + n) = Record(4 + n)
                Next
            Case 4
                ExtendedAddress = (Record(4) * 256 + Record(5)) * 65536
            Case 1
                Programming = False
                InBootloader = False
                Send({&H85, Number(0)})
                Console.WriteLine("  programmed, application code running")
                PrintMemory()
                Exit Sub
        End Select
        RequestLine(LineWanted + 1)
    End Sub

    ''' <summary>
    ''' The record's bytes, or Nothing when a character is not hex or the bytes with their
    ''' checksum do not sum to 0 Mod 256.
    ''' </summary>
    Private Function ParseRecord(ByVal Text As String) As Byte()
        Dim Record((Text.Length - 1) \ 2 - 1) As Byte
        For n As Integer = 0 To Record.Length - 1
            If Not Byte.TryParse(Text.Substring(1 + 2 * n, 2), Globalization.NumberStyles.HexNumber, Nothing, Record(n)) Then Return Nothing
        Next
        If Checksum(Record, Record.Length) <> 0 Then Return Nothing
        Return Record
    End Function

    ' One row per 16-byte block of contiguous addresses: "000000: 0E 05 ..."
    Private Sub PrintMemory()
        Console.WriteLine("Programmed data:")
        Dim Row As New StringBuilder
        Dim NextAddress As Integer = -1
        For Each Cell As KeyValuePair(Of Integer, Byte) In Memory
            If Cell.Key <> NextAddress OrElse Cell.Key Mod 16 = 0 Then
                If Row.Length > 0 Then Console.WriteLine(Row.ToString())
                Row.Clear().Append(Cell.Key.ToString("X6") & ":")
            End If
            Row.Append(" " & Cell.Value.ToString("X2"))
            NextAddress = Cell.Key + 1
        Next
        If Row.Length > 0 Then Console.WriteLine(Row.ToString())
    End Sub
End Module
