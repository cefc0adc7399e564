<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rules the loads rest on, through Form1's own members.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets a fresh Form1 that is never
    ''' shown.
    ''' </summary>
    Private ReadOnly form As New Form1()

    <Fact>
    Public Sub CrcIsCcittFromZeroAndChecksumWraps()
        ' The leading x checks that the offset is honoured; 0x31C3 is the standard CRC-16/XMODEM
        ' check value for "123456789".
        Dim digits As Byte() = Text.Encoding.ASCII.GetBytes("x123456789")
        Assert.Equal(&H31C3US, form.Cal_CRC16(digits, 1, 9))
        ' 0xFF + 2 = 257 wraps to 1; offset 1 leaves out the 9.
        Assert.Equal(CByte(1), form.CalChecksum(New Byte() {9, &HFF, 2}, 1, 2))
    End Sub

    <Fact>
    Public Sub InitialPacketHoldsNameNulAndSize()
        Dim packet(1029) As Byte
        ' Preset so the last assertion shows the initial packet clears bytes past its text:
        ' "fw.bin", NUL, "12345", NUL take positions 3 to 15.
        packet(20) = 7
        form.Ymodem_PrepareIntialPacket(packet, "fw.bin", 12345)
        Assert.Equal(New Byte() {2, 0, 255}, packet.Take(3))
        Assert.Equal("fw.bin" & Chr(0) & "12345" & Chr(0), Text.Encoding.ASCII.GetString(packet, 3, 13))
        Assert.Equal(0, packet(20))
    End Sub

    <Fact>
    Public Sub PacketIsOneKWhileOneKRemainsElsePaddedSoh()
        ' Masking to 0–127 keeps CByte from overflowing.
        Dim source As Byte() = Enumerable.Range(0, 1100).Select(Function(i) CByte(i And &H7F)).ToArray()
        Dim packet(1029) As Byte
        ' 1100 bytes remain, at least 1024, so the block is STX with sequence 1 and complement
        ' 254.
        form.Ymodem_PreparePacket(source, 0, packet, 1, 1100)
        Assert.Equal(New Byte() {2, 1, 254}, packet.Take(3))
        Assert.Equal(source.Take(1024), packet.Skip(3).Take(1024))
        ' Only 76 bytes remain, so an SOH block of 128 is used: 76 data bytes, then 52 bytes of
        ' 0x1A.
        form.Ymodem_PreparePacket(source, 1024, packet, 2, 76)
        Assert.Equal(New Byte() {1, 2, 253}, packet.Take(3))
        Assert.Equal(source.Skip(1024), packet.Skip(3).Take(76))
        Assert.All(packet.Skip(79).Take(52), Sub(b) Assert.Equal(&H1A, b))
    End Sub

    <Fact>
    Public Sub ReadBinaryFileReadsEveryChunk()
        Dim file As String = IO.Path.GetTempFileName()
        Dim bytes(9999) As Byte
        ' Seeded, so the 10 000 bytes are the same on every run.
        Call New Random(1).NextBytes(bytes)
        IO.File.WriteAllBytes(file, bytes)
        Assert.Equal(bytes, form.ReadBinaryFile(file))
    End Sub
End Class
