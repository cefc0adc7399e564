' Loads a firmware binary into a device over a serial port, using a YMODEM-style sender, and
' reports progress in a Windows form. The form's buttons start or cancel a BackgroundWorker. Its
' DoWork handler opens the port and reads the file. For the transmitter it pulses the control
' lines, and for the receiver it sends radio AT commands. It then repeats "BOOT" until the
' bootloader banner appears, sends "1", and calls Ymodem_Transmit. Ymodem_Transmit sends block 0
' with the file name and size, then the data blocks, then EOT and a null block 0. UI text is
' updated through SetTextBoxText_ThreadSafe, and RunWorkerCompleted closes the port and restores
' the controls.
Imports System.IO

Public Class Form1
    Private Const PACKET_SEQNO_INDEX As Integer = 1
    Private Const PACKET_SEQNO_COMP_INDEX As Integer = 2
    ''' <summary>
    ''' Each packet has a 3-byte header (start byte, block number and its complement) and a 2-byte
    ''' CRC trailer, so a 1K packet takes 1029 bytes on the wire.
    ''' </summary>
    Private Const PACKET_HEADER As UInt32 = 3
    Private Const PACKET_TRAILER As UInt32 = 2
    Private Const PACKET_OVERHEAD As UInt32 = (PACKET_HEADER + PACKET_TRAILER)
    ''' <summary>
    ''' Data blocks are 128 bytes (sent with SOH) or 1024 bytes (sent with STX), following the
    ''' YMODEM framing.
    ''' </summary>
    Private Const PACKET_SIZE As UInt32 = &H80
    Private Const PACKET_1K_SIZE As UInt32 = &H400
    Private Const FILE_NAME_LENGTH As UInt32 = &H100
    Private Const FILE_SIZE_LENGTH As UInt32 = &H10
    ''' <summary>
    ''' These are the standard XMODEM/YMODEM control bytes; ACK is the only reply the sender treats
    ''' as success.
    ''' </summary>
    Private Const SOH As Byte = &H1
    Private Const STX As Byte = &H2
    Private Const EOT As Byte = &H4
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15
    Private Const CA As Byte = &H18
    Private Const CRC16 As Byte = &H43
    Private Const ABORT1 As Byte = &H41
    Private Const ABORT2 As Byte = &H61

    Private Const NAK_TIMEOUT As UInt32 = &H100000
    Private Const MAX_ERRORS As UInt32 = &H5

    ''' <summary>
    ''' Caps the transfer at 0x30000 / 1024 = 192 data blocks; Ymodem_Transmit returns 255 when that
    ''' count is passed with data still left.
    ''' </summary>
    Private Const USER_FLASH_SIZE As UInt32 = &H30000

    ''' <summary>
    ''' Port opening retries up to 100 times at 200 ms, and the bootloader wait retries up to 50
    ''' times at 100 ms.
    ''' </summary>
    Private Const PORT_OPEN_TRIES As UInt32 = 100
    Private Const PORT_OPEN_WAIT As UInt32 = 200 '200mS is 100*200 = 20 seconds max wait
    Private Const BOOT_CMD_TRIES As UInt32 = 50
    Private Const BOOT_CMD_WAIT As UInt32 = 100 '100mS is 50*100 = 5 seconds max wait
    ''' <summary>
    ''' The transmitter path uses the first rate and the receiver path uses the second; DoWork
    ''' chooses between them from TXsel_CheckBox.
    ''' </summary>
    Private Const FTDI_SERIAL_BAUDRATE As UInt32 = 115200 'FTDI Serial Baudrate
    Private Const XBEE_SERIAL_BAUDRATE As UInt32 = 109000 'xBee Serial Baudrate


    ''' <summary>
    ''' Feeds size bytes starting at dataIdx through UpdateCRC16, then feeds two zero bytes. The
    ''' shift-in CRC only yields the final remainder after the message has been extended by 16 zero
    ''' bits. Callers always pass 128 or 1024 bytes of packet data, starting after the header.
    ''' </summary>
    Public Function Cal_CRC16(ByRef data() As Byte, ByVal dataIdx As UInt32, ByVal size As UInt32) As UInt16
        Dim crc As UInt32 = 0
        Dim i As UInt32 = 0

        For i = 0 To size - 1
            crc = UpdateCRC16(crc, data(dataIdx + i))
        Next

        ' Cycle in zeros in order to finish the CRC16 calculation
        crc = UpdateCRC16(crc, 0)
        crc = UpdateCRC16(crc, 0)

        ' UpdateCRC16 already masks to 16 bits; this mask only narrows the UInt32 accumulator for
        ' the UInt16 return.
        Return crc And &HFFFF
    End Function

    ''' <summary>
    ''' Returns the low 8 bits of the byte sum; for example, 0xFF + 0x02 = 0x101 gives 0x01. It is
    ''' used only when useCRC16 is 0.
    ''' </summary>
    Public Function CalChecksum(ByRef data() As Byte, ByVal dataIdx As UInt32, ByVal size As UInt32) As Byte
        Dim cksum As UInt32 = 0
        Dim i As UInt32

        For i = 0 To size - 1
            cksum += data(i + dataIdx)
        Next
        Return cksum And &HFF
    End Function

    ''' <summary>
    ''' Waits up to timeout milliseconds for one byte. It returns 0 with the byte stored in rxByte,
    ''' or -1 if ReadByte throws, including on a timeout, in which case rxByte is left unchanged.
    ''' Ymodem_Transmit passes 10000, which is 10 seconds.
    ''' </summary>
    Public Function Receive_Byte(ByRef rxByte As Byte, ByVal timeout As UInt32) As Integer
        SerialPort1.ReadTimeout = timeout
        Try
            rxByte = SerialPort1.ReadByte
            Return 0
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Shifts one byte into the CRC MSB first using the CCITT polynomial 0x1021. Each pass shifts
    ''' crc left, moves the next input bit into bit 0, and XORs in 0x1021 when a bit overflows into
    ''' bit 16.
    ''' </summary>
    Public Function UpdateCRC16(ByVal crcIn As UInt16, ByVal byte_in As Byte) As UInt16
        Dim crc As UInt32 = crcIn
        ' The 0x100 marker bit reaches bit 16 after exactly eight left shifts, so the loop runs
        ' once per data bit. For 0x80 (inc 0x180), the first shift sets bit 8 and adds 1 to crc,
        ' and the next seven add nothing.
        Dim inc As UInt32 = byte_in Or &H100
        Do
            crc = crc << 1
            inc = inc << 1
            If (inc And &H100) Then
                crc += 1
            End If
            If (crc And &H10000) Then
                crc = crc Xor &H1021
            End If
        Loop While (Not ((inc And &H10000) = &H10000))
        Return crc And &HFFFF
    End Function

    ''' <summary>
    ''' Builds block 0 in a 1027-byte area: the STX header, then the ASCII file name, a NUL, and the
    ''' decimal file size. Everything after these is zero. The caller computes the CRC over the 1024
    ''' data bytes.
    ''' </summary>
    Public Function Ymodem_PrepareIntialPacket(ByRef data() As Byte, ByVal fileName As String, ByVal length As UInt32)
        Dim i As UInt32 = 0
        For i = 0 To PACKET_1K_SIZE + PACKET_HEADER - 1
            data(i) = 0
        Next
        data(0) = STX
        data(PACKET_SEQNO_INDEX) = 0
        data(PACKET_SEQNO_COMP_INDEX) = 255
        ' For the name "a.bin" and a length of 1500, bytes 3 to 7 hold the name, byte 8 is NUL,
        ' and bytes 9 to 12 hold "1500".
        System.Array.Copy(System.Text.Encoding.ASCII.GetBytes(fileName), 0, data, PACKET_HEADER, fileName.Length)
        data(PACKET_HEADER + fileName.Length) = 0
        System.Array.Copy(System.Text.Encoding.ASCII.GetBytes(length.ToString), 0, data, PACKET_HEADER + fileName.Length + 1, (length.ToString).Length)
        Return 0
    End Function

    ''' <summary>
    ''' Frames one data block from SourceBuf at SourceBufIdx. With 1024 or more bytes remaining it
    ''' uses a 1K STX block; otherwise it uses a 128-byte SOH block. It copies at most one block and
    ''' leaves the CRC to the caller. Ymodem_Transmit repeats the same size choice so that it sends
    ''' and checksums the same length.
    ''' </summary>
    Public Function Ymodem_PreparePacket(ByRef SourceBuf() As Byte, ByRef SourceBufIdx As UInt32, ByRef data() As Byte, ByVal pktNo As Byte, ByVal sizeBlk As UInt32) As Object
        Dim i, size, packetSize As UInt16
        If (sizeBlk >= PACKET_1K_SIZE) Then
            packetSize = PACKET_1K_SIZE
        Else
            packetSize = PACKET_SIZE
        End If
        If (sizeBlk < packetSize) Then
            size = sizeBlk
        Else
            size = packetSize
        End If
        If (packetSize = PACKET_1K_SIZE) Then
            data(0) = STX
        Else
            data(0) = SOH
        End If

        data(PACKET_SEQNO_INDEX) = pktNo
        ' The complement byte lets the receiver check the block number; for example, block 1 is
        ' sent as 1, 254.
        data(PACKET_SEQNO_COMP_INDEX) = (Not pktNo)

        System.Array.Copy(SourceBuf, SourceBufIdx, data, PACKET_HEADER, size)

        ' Pad the rest of the packet out with SUB
        If (size <= packetSize) Then
            ' Fills the area after the copied data with 0x1A (SUB) up to the full block length. A
            ' 92-byte tail in a 128-byte block gets 36 pad bytes at indexes 95 to 130.
            i = size + PACKET_HEADER
            While (i < (packetSize + PACKET_HEADER))
                data(i) = &H1A
                i += 1
            End While
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes only the header and data; every caller writes the CRC or checksum bytes separately
    ''' right afterwards.
    ''' </summary>
    Public Function Ymodem_SendPacket(ByRef data() As Byte, ByVal length As UInt16)
        SerialPort1.Write(data, 0, length)
        Return 0
    End Function


    ''' <summary>
    ''' Returns 0 on success, 100 on cancellation, 255 when the file exceeds the block cap, or the
    ''' error count (3) when a phase fails. DoWork maps these codes to log messages. Only a reply of
    ''' ACK advances a phase. Each phase gives up after three counted errors, and each phase has its
    ''' own rule for which failures count.
    ''' </summary>
    Public Function Ymodem_Transmit(ByRef buf() As Byte, ByVal sendFileName As String, ByVal sizeFile As Integer) As Byte
        ' The upper bound 1029 gives 1030 bytes, which is room for a 1K block plus header and
        ' trailer.
        Dim pktBuf(PACKET_1K_SIZE + PACKET_OVERHEAD) As Byte
        Dim bufIdx As UInt32 = 0
        Dim useCRC16 As Byte = 0
        Dim j As Byte = 0
        Dim reply(2) As Byte
        Dim ackReceived As UInt32 = 0
        Dim remaining As UInt32 = 0
        Dim pktSize As UInt32 = 0
        Dim blkNumber As UInt16
        Dim errors As UInt32
        Dim errorMessage As String = Nothing

        ' Always set to 1 here, so the checksum branches below never run in this method.
        useCRC16 = 1
        Ymodem_PrepareIntialPacket(pktBuf, sendFileName, sizeFile)

        ' Sends block 0 until it is ACKed. Only a 10-second timeout counts as an error; any other
        ' reply byte causes a resend without counting.
        Do
            SerialPort1.DiscardInBuffer()
            Ymodem_SendPacket(pktBuf, (PACKET_1K_SIZE + PACKET_HEADER))

            If (useCRC16) Then
                ' The CRC covers only the 1024 data bytes after the header and is sent high byte
                ' first.
                Dim CRC16Val As UInt16 = Cal_CRC16(pktBuf, PACKET_HEADER, PACKET_1K_SIZE)
                ' Send CRC or Check Sum based on CRC16 
                Dim CRCValByteArray(2) As Byte
                CRCValByteArray(0) = Convert.ToByte(CRC16Val >> 8)
                CRCValByteArray(1) = Convert.ToByte(CRC16Val And &HFF)
                SerialPort1.Write(CRCValByteArray, 0, 2)
            Else
                Dim ChkSumValByteArray(1) As Byte
                ChkSumValByteArray(0) = CalChecksum(pktBuf, PACKET_HEADER, PACKET_1K_SIZE)
                SerialPort1.Write(ChkSumValByteArray, 0, 1)
            End If

            If (Receive_Byte(reply(0), 10000) = 0) Then
                If (reply(0) = ACK) Then
                    ackReceived = 1
                End If
            Else
                errors += 1
            End If

            ' errorMessage starts empty, and each call replaces the text box contents, so after a
            ' cancel the box shows only this line. DoWork writes no further message for result
            ' 100.
            If BackgroundWorkerFWLoad.CancellationPending Then
                errorMessage += "Process Canceled." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, errorMessage)
                Return 100
            End If

        Loop While ((ackReceived = 0) And (errors < 3))
        ' Clears any extra bytes the receiver sent after its ACK before the data blocks start.
        SerialPort1.DiscardInBuffer()
        If errors >= 3 Then
            Return errors
        End If
        bufIdx = 0
        remaining = sizeFile
        blkNumber = 1
        ' blkNumber starts at 1 because block 0 carried the file header. For a 1500-byte file,
        ' one 1K packet goes first. The 476 bytes left then go out as 128, 128 and 128, and a last
        ' 92 bytes padded with 36 SUB bytes: five packets in all.
        While (remaining)
            ' For example, with bufIdx 1024 and sizeFile 1500, this reports CInt(68.27) = 68. An
            ' empty file never enters this loop, so the division is never by zero.
            BackgroundWorkerFWLoad.ReportProgress(CInt((100 * bufIdx) / (sizeFile)))
            Ymodem_PreparePacket(buf, bufIdx, pktBuf, blkNumber, remaining)
            ackReceived = 0
            reply(0) = 0
            ' The error count restarts for every block, so three timeouts are allowed per block.
            errors = 0
            Do
                ' Matches the size choice in Ymodem_PreparePacket, so the number of bytes sent and
                ' checksummed equals the block just framed.
                If (remaining >= PACKET_1K_SIZE) Then
                    pktSize = PACKET_1K_SIZE
                Else
                    pktSize = PACKET_SIZE
                End If
                Ymodem_SendPacket(pktBuf, (pktSize + PACKET_HEADER))
                If (useCRC16) Then
                    Dim CRC16Val As UInt16 = Cal_CRC16(pktBuf, PACKET_HEADER, pktSize)
                    ' Send CRC or Check Sum based on CRC16 
                    Dim CRCValByteArray(2) As Byte
                    CRCValByteArray(0) = Convert.ToByte(CRC16Val >> 8)
                    CRCValByteArray(1) = Convert.ToByte(CRC16Val And &HFF)
                    SerialPort1.Write(CRCValByteArray, 0, 2)
                Else
                    Dim ChkSumValByteArray(1) As Byte
                    ChkSumValByteArray(0) = CalChecksum(pktBuf, PACKET_HEADER, pktSize)
                    SerialPort1.Write(ChkSumValByteArray, 0, 1)
                End If


                If (Receive_Byte(reply(0), 10000) = 0) Then
                    If (reply(0) = ACK) Then
                        ackReceived = 1
                        ' Moves forward only after an ACK. The final block sets remaining to 0
                        ' instead of subtracting, because its padded pktSize can exceed the bytes
                        ' actually left.
                        If (remaining > pktSize) Then
                            bufIdx += pktSize
                            remaining -= pktSize
                            ' After block 192 (0x30000 / 1024) is ACKed with data still left, the
                            ' transfer stops with 255. This also keeps the block number within the
                            ' Byte parameter of Ymodem_PreparePacket.
                            If (blkNumber = USER_FLASH_SIZE / PACKET_1K_SIZE) Then
                                Return 255
                            Else
                                blkNumber += 1
                            End If
                        Else
                            bufIdx += pktSize
                            remaining = 0
                        End If
                    End If
                Else
                    errors += 1
                End If
                If BackgroundWorkerFWLoad.CancellationPending Then
                    errorMessage += "Process Canceled." & ControlChars.NewLine
                    SetTextBoxText_ThreadSafe(SerialRXTextBox, errorMessage)
                    Return 100
                End If
            Loop While ((ackReceived = 0) And (errors < 3))

            If (errors >= 3) Then
                Return errors
            End If
        End While

        ' Sends EOT until it is ACKed. Here any non-ACK reply and any timeout both count as an
        ' error, because reply(0) is checked whether or not a byte arrived.
        ackReceived = 0
        reply(0) = 0
        reply(1) = 0
        errors = 0
        Do
            Dim EOT_Status(1) As Byte
            EOT_Status(0) = EOT
            SerialPort1.Write(EOT_Status, 0, 1)

            ' Ignore any potential timeout
            Receive_Byte(reply(0), 10000)

            If (reply(0) = ACK) Then
                ackReceived = 1
            Else
                errors += 1
            End If
            If BackgroundWorkerFWLoad.CancellationPending Then
                errorMessage += "Process Canceled." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, errorMessage)
                Return 100
            End If
            SerialPort1.DiscardInBuffer()
        Loop While ((ackReceived = 0) And (errors < 3))

        If (errors >= 3) Then
            Return errors
        End If

        ' Builds the empty block 0: SOH, block number 0 and its complement 255, and 128 zero data
        ' bytes. In YMODEM this signals that no more files follow.
        ackReceived = 0
        reply(0) = 0
        reply(1) = 0
        errors = 0
        pktBuf(0) = SOH
        pktBuf(PACKET_SEQNO_INDEX) = 0
        pktBuf(PACKET_SEQNO_COMP_INDEX) = 255

        For j = PACKET_HEADER To PACKET_SIZE + PACKET_HEADER - 1
            pktBuf(j) = 0
        Next
        Do
            Ymodem_SendPacket(pktBuf, (PACKET_SIZE + (PACKET_HEADER)))
            Dim CRC16Val As UInt16 = Cal_CRC16(pktBuf, PACKET_HEADER, PACKET_SIZE)
            ' Send CRC or Check Sum based on CRC16 
            Dim CRCValByteArray(2) As Byte
            CRCValByteArray(0) = Convert.ToByte(CRC16Val >> 8)
            CRCValByteArray(1) = Convert.ToByte(CRC16Val And &HFF)
            SerialPort1.Write(CRCValByteArray, 0, 2)
            ' In this loop a timeout does not increase errors; only a received non-ACK byte does.
            If (Receive_Byte(reply(1), 10000) = 0) Then
                If (reply(1) = ACK) Then
                    ackReceived = 1
                Else
                    errors += 1
                End If
            End If
            If BackgroundWorkerFWLoad.CancellationPending Then
                errorMessage += "Process Canceled." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, errorMessage)
                Return 100
            End If

        Loop While ((ackReceived = 0) And (errors < 3))

        If (errors >= 3) Then
            Return errors
        End If

        ' Neither ackReceived nor errors is reset here, so both carry their values from the
        ' null-block loop into this loop's exit test.
        reply(0) = 0
        Do
            Dim EOT_StatusBytes(1) As Byte
            EOT_StatusBytes(0) = EOT
            SerialPort1.Write(EOT_StatusBytes, 0, 1)
            If (Receive_Byte(reply(0), 10000) = 0) Then
                If (reply(0) = ACK) Then
                    ackReceived = 1
                Else
                    errors += 1
                End If
            Else
                errors += 1
            End If
            SerialPort1.DiscardInBuffer()
        Loop While ((ackReceived = 0) And (errors < 3))
        If (errors >= 3) Then
            Return errors
        End If

        Return 0 'Success
    End Function

    ''' <summary>
    ''' Reads the whole file into an array sized to the file length, in 4096-byte chunks, calling
    ''' DoEvents between chunks. For a 10000-byte file it reads 4096, then 4096, then the final
    ''' 1808. Exceptions such as a missing file propagate to the caller.
    ''' </summary>
    Function ReadBinaryFile(ByVal strFilename As String) As Byte()
        Dim n, BytesPerTime As Integer
        n = 0
        BytesPerTime = 4096
        Using inputFile As FileStream = New FileStream(strFilename, FileMode.Open)

            ' An empty file gives a zero-length array. The first pass then reads 0 bytes and
            ' exits.
            Dim tempByteArray(inputFile.Length - 1) As Byte

            Do
                If n + BytesPerTime > inputFile.Length Then
                    inputFile.Read(tempByteArray, n, inputFile.Length - n)
                    Exit Do
                Else
                    inputFile.Read(tempByteArray, n, BytesPerTime)
                End If
                Application.DoEvents()

                n += BytesPerTime
            Loop

            Return tempByteArray

        End Using

    End Function
    ''' <summary>
    ''' Set at form load and on each combo box selection. DoWork stops with "No Serial Port
    ''' Selected!" while it is Nothing.
    ''' </summary>
    Private COMPortName As String  'Selected Com Port
    ''' <summary>
    ''' Rebuilds the list each time the drop-down opens, so ports added after startup appear.
    ''' </summary>
    Private Sub ComboBox1_DropDown(sender As Object, e As EventArgs) Handles ComboBox1.DropDown
        ComboBox1.Items.Clear()
        For Each sp As String In My.Computer.Ports.SerialPortNames
            ComboBox1.Items.Add(sp)
        Next
    End Sub


    ''' <summary>
    ''' Close errors are ignored so that closing the form is never blocked by the port.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            SerialPort1.Close()
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' 0 means idle and 1 means a load is running. It decides whether the button starts the worker
    ''' or cancels it, and RunWorkerCompleted sets it back to 0.
    ''' </summary>
    Private FW_Update_InProg As Integer = 0
    ''' <summary>
    ''' The first click locks the port and file selection and starts DoWork. The next click only
    ''' requests cancellation, which the worker notices at its CancellationPending checks.
    ''' </summary>
    Private Sub fwLoadButton_Click(sender As Object, e As EventArgs) Handles fwLoadButton.Click

        If (FW_Update_InProg = 0) Then
            ComboBox1.Enabled = False
            FW_Browse_Button.Enabled = False
            RXsel_CheckBox.Enabled = False
            TXsel_CheckBox.Enabled = False
            FW_Update_InProg = 1
            fwLoadButton.Text = "Click to Cancel Process..."
            BackgroundWorkerFWLoad.RunWorkerAsync()     ' Begin the Asynchronous call (BackgroundWorkerFWLoad_DoWork is the Asynchronous method called)
        Else
            fwLoadButton.Text = "Canceling Process..."
            BackgroundWorkerFWLoad.CancelAsync()
        End If

    End Sub

    ''' <summary>
    ''' The filter "*.bin*" matches both .bin and .binrx files. The extension then selects the
    ''' receiver or transmitter checkbox.
    ''' </summary>
    Private Sub FW_Browse_Button_Click(sender As Object, e As EventArgs) Handles FW_Browse_Button.Click
        Dim filePath As String = ""

        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.Title = "Select Firmware Binary File (.bin or .binrx)"
        openFileDialog1.InitialDirectory = "C:\"
        openFileDialog1.Filter = "Binary Files |*.bin*"
        openFileDialog1.FilterIndex = 1
        openFileDialog1.RestoreDirectory = True

        If (openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then

            filePath = openFileDialog1.FileName
            If (filePath.EndsWith(".binrx")) Then
                TXsel_CheckBox.Checked = False 'Deselect Transmitter Loading
                RXsel_CheckBox.Checked = True 'Select Receiver Loading
                SetTextBoxText_ThreadSafe(SerialRXTextBox, "Selected file for FRX (Receiver)" & ControlChars.Cr)
            Else
                TXsel_CheckBox.Checked = True  'Select Transmitter Loading
                RXsel_CheckBox.Checked = False 'Deselect Receiver Loading
                SetTextBoxText_ThreadSafe(SerialRXTextBox, "Selected file for FTX (Transmitter)" & ControlChars.Cr)
            End If
        End If
        ' If the dialog is cancelled, filePath is still empty, so the previous file selection is
        ' cleared.
        FW_FileName_TexBox.Text = filePath
    End Sub


    ''' <summary>
    ''' Runs on the worker thread, and UI text goes through SetTextBoxText_ThreadSafe. Every exit
    ''' ends in BackgroundWorkerFWLoad_RunWorkerCompleted, which closes the port and re-enables the
    ''' controls. statusLog holds the whole log because each update replaces the text box contents.
    ''' </summary>
    Private Sub BackgroundWorkerFWLoad_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerFWLoad.DoWork
        Dim portTry As UInt32 = 0
        Dim statusLog As String = ""
        Dim rxStr As String

        If TXsel_CheckBox.Checked = True Then
            statusLog += "Starting TX Firmware Load..." & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
        Else
            statusLog += "Starting RX Firmware Load..." & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
        End If

        statusLog += "Opening Serial Port..." & ControlChars.NewLine
        SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
        ' This exit and the other early exits below all still reach RunWorkerCompleted.
        If COMPortName = Nothing Then
            statusLog += "No Serial Port Selected!" & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            Exit Sub
        End If

        ' Any state other than TX checked, including both boxes unchecked, takes the receiver baud
        ' rate and the receiver path below.
        If (TXsel_CheckBox.Checked = True) Then
            SerialPort1.BaudRate = CInt(FTDI_SERIAL_BAUDRATE)
        Else ' For the FRX
            SerialPort1.BaudRate = CInt(XBEE_SERIAL_BAUDRATE)
        End If

        portTry = 0
        SerialPort1.PortName = COMPortName
        ' Tries to open the port up to 100 times, 200 ms apart, which is about 20 seconds. An open
        ' failure is swallowed, and IsOpen decides whether to retry.
        While Not (portTry >= PORT_OPEN_TRIES)
            Try
                SerialPort1.Open()
            Catch ex As Exception
                'Nothing Needs to happen here
            End Try
            If SerialPort1.IsOpen = True Then
                statusLog += "Serial Port Opened." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                Exit While
            Else
                System.Threading.Thread.Sleep(PORT_OPEN_WAIT)
            End If

            If BackgroundWorkerFWLoad.CancellationPending Then
                statusLog += "Process Canceled." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                Exit Sub
            End If

            portTry += 1
        End While

        If SerialPort1.IsOpen = False Then
            Try
                SerialPort1.Close()
            Catch ex As Exception
                'Nothing Needs to happen here
            End Try
            statusLog += "Error Opening Serial Port!" & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            Exit Sub
        End If



        ' MsgBox blocks this worker thread, so the load pauses until the user dismisses the
        ' prompt.
        If RXsel_CheckBox.Checked = True Then
            MsgBox("Set MoVI Controller Radio Mode to ""Tether/RX FW""", MsgBoxStyle.Exclamation)
        End If

        Try
            Dim inputBin() As Byte
            Try
                inputBin = ReadBinaryFile(FW_FileName_TexBox.Text)
            Catch exInputBin As Exception
                statusLog += "Error Opening Binary File!" & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                Return
            End Try

            Dim BL_StartFound As Integer = 0

            If TXsel_CheckBox.Checked = True Then

                statusLog += "Reseting TX Processor..." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)

                'Some delays here to give time for FTDI to start up
                SerialPort1.RtsEnable = True
                System.Threading.Thread.Sleep(500)
                ' With RTS held high, DTR is raised and then dropped after 500 ms. Input received
                ' during that pulse is discarded so that it cannot be mistaken for bootloader
                ' output. The log reports this as a reset.
                SerialPort1.DtrEnable = True
                System.Threading.Thread.Sleep(500)
                SerialPort1.DiscardInBuffer()
                SerialPort1.DtrEnable = False

                statusLog += "Reset Complete." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)

                System.Threading.Thread.Sleep(100)
            Else
                ' Sends "+++" with 1250 ms of silence on each side, then sends the AT commands
                ' noted below.
                System.Threading.Thread.Sleep(1250)
                SerialPort1.Write("+++")
                System.Threading.Thread.Sleep(1250)

                SerialPort1.Write("ATDLFFFE" & ControlChars.NewLine)   'Switch Radio Mode to Tether Mode 65534 - Can Change back with ATDL8000 (32768)
                SerialPort1.Write("ATCN" & ControlChars.NewLine)   'Exit Command Mode (with CR)
            End If


            statusLog += "Waiting For Bootloader Start..." & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)

            portTry = 0
            ' Sends "BOOT" every 100 ms for up to 50 passes, about 5 seconds, until the "PRILETOR"
            ' banner appears. Each pass checks only text read since the previous pass, so a marker
            ' split across two reads is not matched.
            While Not (portTry >= BOOT_CMD_TRIES)
                ' ReadExisting returns only what has arrived since the last read and does not wait
                ' for more.
                Dim rxData As String = SerialPort1.ReadExisting()

                If rxData.Contains("???") = True Then 'In BL_Status == None (flash corrupt or preBootLoader or not FW version 1q)
                    statusLog += "FRX is not in the correct mode.  Press FW button AFTER power up (within 2 seconds)." & ControlChars.NewLine
                    SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                    Exit Sub
                End If

                If rxData.Contains("PRILETOR") = True Then
                    BL_StartFound = 1
                    statusLog += "Bootloader Started." & ControlChars.NewLine
                    SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                    Exit While
                Else
                    SerialPort1.Write("BOOT")
                    System.Threading.Thread.Sleep(BOOT_CMD_WAIT)
                End If

                If BackgroundWorkerFWLoad.CancellationPending Then
                    statusLog += "Process Canceled." & ControlChars.NewLine
                    SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                    Exit Sub
                End If

                portTry += 1
            End While

            If BL_StartFound = 0 Then
                statusLog += "Bootloader Didn't Respond!" & ControlChars.NewLine
                If RXsel_CheckBox.Checked = True Then
                    statusLog += "NOTE: Press FW button after power up and hold for 5 seconds." & ControlChars.NewLine
                End If
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                Exit Sub
            End If


            ' After the banner, "1" is sent, and the reply from the following 100 ms is collected
            ' into rxStr before the transfer starts.
            SerialPort1.Write("1")
            System.Threading.Thread.Sleep(100)
            rxStr = SerialPort1.ReadExisting()
            statusLog += "Sending Firmware File..." & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            Dim result As Byte = 0
            Try
                ' Passes only the file name without its folder, so block 0 carries the bare name.
                ' Any serial exception becomes result 1.
                result = Ymodem_Transmit(inputBin, Path.GetFileName(FW_FileName_TexBox.Text), inputBin.Length)
            Catch
                statusLog += "Serial Port Error!" & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
                result = 1
            End Try

            ' Codes 1 to 19 cover the error-count returns and the exception case. Result 100 gets
            ' no message here because Ymodem_Transmit has already logged the cancellation.
            If result = 0 Then
                statusLog += "File Send Completed Successfully." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            ElseIf (1 <= result) And (result < 20) Then
                statusLog += "File Send Error!" & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            ElseIf result = 255 Then
                statusLog += "File Too Large for Memory!" & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            End If

            System.Threading.Thread.Sleep(500)
            rxStr += SerialPort1.ReadExisting()

            ' "2" is sent only after a fully successful transfer, and the log labels this step as
            ' starting the application.
            If ((result) = 0) Then
                SerialPort1.Write("2")
                statusLog += "Starting Application..." & ControlChars.NewLine
                SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
            End If
        Catch ex As Exception
            statusLog += "Firmware Load Error!" & ControlChars.NewLine
            SetTextBoxText_ThreadSafe(SerialRXTextBox, statusLog)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. For example, 68 becomes 0.68 and is shown as a percentage with one
    ''' decimal place.
    ''' </summary>
    Private Sub BackgroundWorkerFWLoad_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorkerFWLoad.ProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
        Lbl_Status.Text = FormatPercent((e.ProgressPercentage / 100), 1)
    End Sub
    Public Delegate Sub SetTextBoxText_Delegate(TextBox As TextBox, text As String)
    ''' <summary>
    ''' If called from another thread, it re-invokes itself on the UI thread through Invoke and
    ''' waits for that call to finish. The text replaces the box's contents rather than appending to
    ''' them.
    ''' </summary>
    Private Sub SetTextBoxText_ThreadSafe(ByVal TextBox As TextBox, ByVal text As String)

        If (TextBox.InvokeRequired) Then
            Dim d = New SetTextBoxText_Delegate(AddressOf SetTextBoxText_ThreadSafe)
            Me.Invoke(d, New Object() {TextBox, text})
        Else
            TextBox.Text = text
        End If
    End Sub

    Public Delegate Sub SetLabelText_Delegate(Label As Label, text As String)
    ''' <summary>
    ''' Works the same way as SetTextBoxText_ThreadSafe, but for a Label.
    ''' </summary>
    Private Sub SetLabelText_ThreadSafe(ByVal Label As Label, ByVal text As String)
        If Label.InvokeRequired Then
            Dim d = New SetLabelText_Delegate(AddressOf SetLabelText_ThreadSafe)
            Me.Invoke(d, New Object() {Label, text})
        Else
            Label.Text = text
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ComboBox1.Items.Clear()
            For Each sp As String In My.Computer.Ports.SerialPortNames
                ComboBox1.Items.Add(sp)
            Next
            ' Selects the last listed port. With no ports, the index is -1 and the empty Catch
            ' leaves COMPortName as Nothing.
            ComboBox1.Text = My.Computer.Ports.SerialPortNames(My.Computer.Ports.SerialPortNames.Count - 1)
            COMPortName = ComboBox1.Text
        Catch
        End Try

    End Sub

    Private Sub ComboBox1_SelectedValueChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedValueChanged
        COMPortName = ComboBox1.Text 'Store Selected COM Port
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork returns by any route, including early exits and
    ''' cancellation. It closes the port and restores the idle state so that the next button click
    ''' starts a new load.
    ''' </summary>
    Private Sub BackgroundWorkerFWLoad_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerFWLoad.RunWorkerCompleted
        ProgressBar1.Value = 0
        SerialPort1.Close()
        fwLoadButton.Enabled = True
        ComboBox1.Enabled = True
        FW_Browse_Button.Enabled = True
        RXsel_CheckBox.Enabled = True
        TXsel_CheckBox.Enabled = True
        fwLoadButton.Text = "Start Firmware Load"
        FW_Update_InProg = 0
    End Sub

    ''' <summary>
    ''' The two handlers keep at most one box checked. Unchecking a box does not check the other, so
    ''' both can end up unchecked.
    ''' </summary>
    Private Sub TXsel_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles TXsel_CheckBox.CheckedChanged
        If TXsel_CheckBox.Checked = True Then
            RXsel_CheckBox.Checked = False
        End If
    End Sub

    Private Sub RXsel_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles RXsel_CheckBox.CheckedChanged
        If RXsel_CheckBox.Checked = True Then
            TXsel_CheckBox.Checked = False
        End If
    End Sub
End Class
