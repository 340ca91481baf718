' --------------------------------------------------------------------------------
' STAND-IN for System.IO.Ports.SerialPort, compiled into the program only when it is not
' built on Windows. Mono's class can't carry frmMain: it throws on ReceivedBytesThreshold,
' never raises DataReceived and can't open a pseudo-terminal. This one opens the tty as a
' file and raises DataReceived from a reader thread. Only the members frmMain calls.
' --------------------------------------------------------------------------------
Imports System.IO
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Public Property PortName As String = "/dev/ttyUSB0"
        Public Property BaudRate As Integer = 9600
        Public Property Parity As Parity = Parity.None
        Public Property DataBits As Integer = 8
        Public Property StopBits As StopBits = StopBits.One
        Public Property ReadBufferSize As Integer = 4096
        Public Property ReceivedBytesThreshold As Integer = 1
        Public Event DataReceived As SerialDataReceivedEventHandler

        ' The stream of the current opening; each opening has its own reader thread.
        Private Port As FileStream
        Private Reader As Thread
        Private ReadOnly Received As New Queue(Of Byte)

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return Port IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock Received
                    Return Received.Count
                End SyncLock
            End Get
        End Property

        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            ' Raw bytes, and a read that returns within 0.1 s, so a reader sees Close in time.
            Dim Stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & PortName & " raw -echo min 0 time 1") With {.UseShellExecute = False})
            Stty.WaitForExit()
            If Stty.ExitCode <> 0 Then Throw New IOException("Cannot set up " & PortName)
            Port = New FileStream(PortName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            DiscardInBuffer()
            Reader = New Thread(AddressOf ReadUntilClosed) With {.IsBackground = True}
            Reader.Start(Port)
        End Sub

        ''' <summary>
        ''' Waits for the reader to leave its read, so no read on the old descriptor takes bytes
        ''' meant for the next opening. From the reader's own thread (a DataReceived handler that
        ''' reopens the port) there is no read to wait for. The wait is bounded because the reader
        ''' may be blocked handing a reply to the thread that closes.
        ''' </summary>
        Public Sub Close()
            Dim OldReader As Thread = Reader
            Port = Nothing
            Reader = Nothing
            If OldReader IsNot Nothing AndAlso OldReader IsNot Thread.CurrentThread Then OldReader.Join(500)
        End Sub

        Public Sub DiscardInBuffer()
            SyncLock Received
                Received.Clear()
            End SyncLock
        End Sub

        Public Sub Write(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
            Dim Target As FileStream = Port
            If Target Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            Target.Write(Buffer, Offset, Count)
            Target.Flush()
        End Sub

        ''' <summary>
        ''' frmMain reads only the bytes that DataReceived announced, so an empty buffer is a fault.
        ''' </summary>
        Public Function ReadByte() As Integer
            SyncLock Received
                If Received.Count = 0 Then Throw New TimeoutException("No byte has been received.")
                Return Received.Dequeue()
            End SyncLock
        End Function

        Private Sub ReadUntilClosed(ByVal Own As Object)
            Dim Source As FileStream = CType(Own, FileStream)
            Dim Chunk(255) As Byte
            Try
                Do While Source Is Port
                    Dim Count As Integer = Source.Read(Chunk, 0, Chunk.Length)
                    ' Bytes that arrive after Close belong to no opening.
                    If Count > 0 AndAlso Source Is Port Then
                        SyncLock Received
                            For n As Integer = 0 To Count - 1
                                Received.Enqueue(Chunk(n))
                            Next
                        End SyncLock
                        RaiseEvent DataReceived(Me, Nothing)
                    End If
                Loop
            Catch ex As IOException
                ' The device went away: nothing more will arrive on this opening.
            Finally
                Source.Dispose()
            End Try
        End Sub
    End Class
End Namespace
