''' <summary>
''' One test a job, through Form1 against the controller stand-in on its own port.
''' </summary>
Public Class JobTests
    Private Const Port As String = "/dev/ttyUSB70"

    ''' <summary>
    ''' Writes size random bytes to a file of that name in the temp folder, overwriting any earlier
    ''' one. The seed is the size, so the same size always gives the same bytes.
    ''' </summary>
    Private Shared Function Firmware(name As String, size As Integer) As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), name)
        Dim bytes(size - 1) As Byte
        Call New Random(size).NextBytes(bytes)
        IO.File.WriteAllBytes(file, bytes)
        Return file
    End Function

    ''' <summary>
    ''' Shows Form1, picks the stand-in's port and the file, presses Start (twice, to cancel, once the
    ''' loader waits for the bootloader) and pumps the form until the load has ended.
    ''' </summary>
    Private Shared Function Load(mode As String, file As String, Optional receiver As Boolean = False, Optional cancel As Boolean = False) As (Log As String, Seen As String, Image As Byte())
        ' Installs a Windows Forms context on the test thread, so that work Form1 posts through
        ' the current context runs here, inside the DoEvents loop below.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' GetTempFileName creates the file empty. If no image arrives, ReadAllBytes returns no
        ' bytes, which is what LoaderReportsWhatWentWrong asserts.
        Dim image As String = IO.Path.GetTempFileName()
        Dim seen As New IO.StringWriter()
        Using controller As New ControllerStandIn.Controller(Port, mode, image, seen), form As New Form1()
            form.Show()
            form.ComboBox1.SelectedItem = Port
            form.FW_FileName_TexBox.Text = file
            ' Both boxes clear take the receiver's way without the message box.
            form.TXsel_CheckBox.Checked = Not receiver
            form.fwLoadButton.PerformClick()
            Dim timer As Stopwatch = Stopwatch.StartNew()
            ' Ends when the button is labelled for a new load again, or after 60 seconds; the
            ' assertion after the loop turns a timeout into a failure.
            While form.fwLoadButton.Text <> "Start Firmware Load" And timer.Elapsed.TotalSeconds < 60
                ' The second click happens only once, because cancel is cleared right after it.
                If cancel And form.SerialRXTextBox.Text.Contains("Waiting For Bootloader Start...") Then
                    form.fwLoadButton.PerformClick()
                    cancel = False
                End If
                ' DoEvents lets the form process its messages; the short sleep keeps the loop from
                ' spinning.
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal("Start Firmware Load", form.fwLoadButton.Text)
            Return (form.SerialRXTextBox.Text, seen.ToString(), IO.File.ReadAllBytes(image))
        End Using
    End Function

    <Fact>
    Public Sub WindowOpensWithThePortsListed()
        Using controller As New ControllerStandIn.Controller(Port, "normal", IO.Path.GetTempFileName(), IO.TextWriter.Null), form As New Form1()
            form.Show()
            Assert.Contains(Port, form.ComboBox1.Items.Cast(Of String)())
            ' The form is expected to preselect the last port the system lists.
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Last(), form.ComboBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DropDownRefreshesThePorts()
        Using form As New Form1()
            form.Show()
            Assert.DoesNotContain(Port, form.ComboBox1.Items.Cast(Of String)())
            Using controller As New ControllerStandIn.Controller(Port, "normal", IO.Path.GetTempFileName(), IO.TextWriter.Null)
                form.ComboBox1.DroppedDown = True
                Assert.Contains(Port, form.ComboBox1.Items.Cast(Of String)())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TransmitterLoadSendsTheImage()
        Dim file As String = Firmware("fw.bin", 1500)
        Dim result = Load("normal", file)
        Assert.EndsWith("File Send Completed Successfully." & vbCrLf & "Starting Application..." & vbCrLf, result.Log)
        Assert.Equal(IO.File.ReadAllBytes(file), result.Image)
    End Sub

    <Fact>
    Public Sub ReceiverLoadGoesThroughTheRadio()
        Dim file As String = Firmware("fw.binrx", 5000)
        Dim result = Load("normal", file, receiver:=True)
        Assert.StartsWith("Starting RX Firmware Load...", result.Log)
        Assert.EndsWith("Starting Application..." & vbCrLf, result.Log)
        ' StringWriter ends each line with Environment.NewLine, which is a bare line feed on the
        ' Unix systems the pseudo-terminal needs.
        Assert.Contains("+++" & vbLf & "ATDLFFFE" & vbLf & "ATCN" & vbLf & "BOOT", result.Seen)
        Assert.Equal(IO.File.ReadAllBytes(file), result.Image)
    End Sub

    <Fact>
    Public Sub SecondPressCancelsTheLoad()
        Dim result = Load("silent", Firmware("fw.bin", 1500), cancel:=True)
        Assert.EndsWith("Waiting For Bootloader Start..." & vbCrLf & "Process Canceled." & vbCrLf, result.Log)
    End Sub

    ''' <summary>
    ''' A size of 0 names no file at all.
    ''' </summary>
    <Theory>
    <InlineData("normal", 0, "Error Opening Binary File!")>
    <InlineData("wrong-mode", 1500, "FRX is not in the correct mode.")>
    <InlineData("silent", 1500, "Bootloader Didn't Respond!")>
    <InlineData("normal", 196609, "File Too Large for Memory!")>
    Public Sub LoaderReportsWhatWentWrong(mode As String, size As Integer, message As String)
        ' Size 0 maps to a path that cannot exist. 196609 is one byte more than 192 × 1024.
        Dim file As String = If(size = 0, "/nonexistent/fw.bin", Firmware("large.bin", size))
        Dim result = Load(mode, file)
        Assert.Contains(message, result.Log)
        ' No transfer completed in any of these cases, so the temp image file is still empty.
        Assert.Empty(result.Image)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowEndsIt()
        Dim form As New Form1()
        form.Show()
        form.Close()
        Assert.True(form.IsDisposed)
    End Sub
End Class
