' Stand-in for the controller on a serial port: a plain replacement for the device, not the device.
' It serves a pseudo-terminal linked at --port (default /dev/ttyUSB0; making the link needs root)
' and answers as the controller's application, its XBee radio and its bootloader do. The image is
' received by YModem for real and written to --image. --mode wrong-mode answers BOOT with "???",
' --mode silent ignores BOOT. What it receives is printed. Enter, or the end of its input, ends it.
Public Class Controller
    Implements IDisposable

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function poll Lib "libc" (ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal linkPath As String) As Integer

    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const POLLIN As Short = 1
    Private Const POLLHUP As Short = &H10
    Private Const SOH As Byte = 1
    Private Const STX As Byte = 2
    Private Const EOT As Byte = 4
    Private Const ACK As Byte = 6
    Private Const NAK As Byte = &H15
    Private Const MENU As String = "PRILETOR Bootloader" & vbCrLf & "1: Load Image" & vbCrLf & "2: Run Application" & vbCrLf

    Private Enum State
        Application
        Bootloader
        YModem
    End Enum

    Private ReadOnly port, mode, image As String
    Private ReadOnly log As IO.TextWriter
    Private ReadOnly master As Integer
    Private ReadOnly worker As Threading.Thread
    Private running As Boolean = True
    Private now As State = State.Application
    Private ReadOnly typed As New Text.StringBuilder
    Private ReadOnly block As New List(Of Byte)
    Private ReadOnly data As New List(Of Byte)
    Private expected As Byte
    Private size As Integer

    Public Shared Sub Main(args() As String)
        Dim options As New Dictionary(Of String, String) From {{"--port", "/dev/ttyUSB0"}, {"--mode", "normal"}, {"--image", "image.bin"}}
        For i = 0 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
        Next
        Using controller As New Controller(options("--port"), options("--mode"), options("--image"), Console.Out)
            Console.WriteLine("Controller stand-in on " & options("--port") & "; Enter or the end of the input ends it.")
            Console.ReadLine()
        End Using
    End Sub

    Public Sub New(port As String, mode As String, image As String, log As IO.TextWriter)
        Me.port = port
        Me.mode = mode
        Me.image = image
        Me.log = log
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New IO.IOException("No pseudo-terminal")
        End If
        Dim slave As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' Once the slave has been opened and closed, poll reports POLLHUP while no program has it open.
        close(open(slave, O_RDWR Or O_NOCTTY))
        If symlink(slave, port) <> 0 Then Throw New IO.IOException("Cannot link " & port)
        worker = New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
        worker.Join()
        IO.File.Delete(port)
        close(master)
    End Sub

    Private Sub Serve()
        Dim buffer(4095) As Byte
        Dim sinceInput = Stopwatch.StartNew(), sinceTick = Stopwatch.StartNew()
        While running
            Dim fds As New PollFd With {.fd = master, .events = POLLIN}
            poll(fds, 1, 100)
            If (fds.revents And POLLHUP) <> 0 Then
                Threading.Thread.Sleep(100)
                Continue While
            End If
            If (fds.revents And POLLIN) <> 0 Then
                Dim count As Integer = read(master, buffer, New IntPtr(buffer.Length))
                For i = 0 To count - 1
                    Take(buffer(i))
                Next
                sinceInput.Restart()
            End If
            If sinceTick.ElapsedMilliseconds >= 100 Then
                sinceTick.Restart()
                If now = State.Application Then
                    Send("Application running" & vbCrLf)
                ElseIf now = State.Bootloader Then
                    Send("> ")
                ElseIf sinceInput.ElapsedMilliseconds >= 1000 Then
                    block.Clear()
                    Send(Chr(NAK))
                    sinceInput.Restart()
                End If
            End If
        End While
    End Sub

    Private Sub Take(b As Byte)
        If now = State.Application Then
            typed.Append(Chr(b))
            Dim received As String = typed.ToString()
            If received.EndsWith("+++") Then
                Note("+++")
                Send("OK" & vbCr)
            ElseIf received.EndsWith(vbCr) And received.Trim().StartsWith("AT") Then
                Note(received.Trim())
                Send("OK" & vbCr)
            ElseIf received.EndsWith("BOOT") Then
                Note("BOOT")
                If mode = "wrong-mode" Then
                    Send("???" & vbCrLf)
                ElseIf mode <> "silent" Then
                    Send(MENU)
                    now = State.Bootloader
                End If
            ElseIf received.Length < 64 Then
                Return
            End If
            typed.Clear()
        ElseIf now = State.Bootloader Then
            Note("Menu " & Chr(b))
            If b = Asc("1") Then
                Send("Waiting for the file..." & vbCrLf)
                now = State.YModem
                expected = 0
                block.Clear()
            ElseIf b = Asc("2") Then
                Send("Starting application" & vbCrLf)
                now = State.Application
            Else
                Send("Unknown command" & vbCrLf)
            End If
        ElseIf block.Count = 0 And b = EOT Then
            Note("EOT")
            expected = 0
            Send(Chr(ACK))
        ElseIf block.Count > 0 Or b = SOH Or b = STX Then
            block.Add(b)
            If block.Count = If(block(0) = SOH, 128, 1024) + 5 Then Receive()
        End If
    End Sub

    ''' <summary>
    ''' Checks a whole YModem block: sequence number, its complement and CRC-16 (polynomial 0x1021,
    ''' high byte first). Block 0 names the file and its size, or, empty, ends the batch.
    ''' </summary>
    Private Sub Receive()
        Dim payload As Byte() = block.GetRange(3, block.Count - 5).ToArray()
        Dim crc As Integer = 0
        For Each value As Byte In payload
            crc = crc Xor (CInt(value) << 8)
            For bit = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Dim seq As Byte = block(1)
        Dim good As Boolean = block(2) = (255 - seq) And crc = (CInt(block(block.Count - 2)) << 8 Or block(block.Count - 1))
        block.Clear()
        If Not good Then
            Send(Chr(NAK))
        ElseIf seq = expected Then
            If seq = 0 Then
                Dim header As String() = Text.Encoding.ASCII.GetString(payload).Split(Chr(0))
                If header(0) = "" Then
                    Note("End of batch, image of " & data.Count & " bytes written to " & image)
                    IO.File.WriteAllBytes(image, data.ToArray())
                    Send(Chr(ACK) & "Programming Completed Successfully" & vbCrLf & MENU)
                    now = State.Bootloader
                    Return
                End If
                Note("File " & header(0) & ", size " & header(1))
                size = CInt(header(1))
                data.Clear()
            Else
                data.AddRange(payload.Take(Math.Min(payload.Length, size - data.Count)))
            End If
            expected = CByte((seq + 1) And 255)
            Send(Chr(ACK))
        ElseIf CByte((seq + 1) And 255) = expected Then
            Send(Chr(ACK))
        Else
            Send(Chr(NAK))
        End If
    End Sub

    Private Sub Note(line As String)
        SyncLock log
            log.WriteLine(line)
            log.Flush()
        End SyncLock
    End Sub

    Private Sub Send(reply As String)
        Dim bytes As Byte() = Text.Encoding.GetEncoding(28591).GetBytes(reply)
        write(master, bytes, New IntPtr(bytes.Length))
    End Sub
End Class
