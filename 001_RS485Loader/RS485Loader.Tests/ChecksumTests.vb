''' <summary>
''' The two checksums of Form1: the one-byte frame checksum, which also validates each HEX record,
''' and the four-byte image checksum shown after a load.
''' </summary>
Public Class ChecksumTests
    <Fact>
    Public Sub FrameChecksum_IsTheOnesComplementOfTheByteSum_OverLenBytes()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  Assert.Equal(&HFC, CallPrivate(f, "CalcCheckSum", New Byte() {1, 2, 9}, CUShort(2)))
                  Assert.Equal(&HFE, CallPrivate(f, "CalcCheckSum", New Byte() {&HFF, 2}, CUShort(2))) ' the sum wraps at 8 bits
                  ' Over a whole Intel HEX record, checksum included, it gives FF: the test the parser makes.
                  Assert.Equal(&HFF, CallPrivate(f, "CalcCheckSum", New Byte() {4, 0, 0, 0, 1, 2, 3, 4, &HF2}, CUShort(9)))
              End Sub)
    End Sub

    <Fact>
    Public Sub ImageChecksum_Adds32BitsOverWhole128ByteChunks_BigEndian()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  Dim result(3) As Byte
                  Dim buffer = Enumerable.Repeat(CByte(&H80), 256).ToArray()
                  CallPrivate(f, "CalcCheckSum", buffer, 128UI, result)
                  Assert.Equal(New Byte() {0, 0, &H40, 0}, result)
                  CallPrivate(f, "CalcCheckSum", buffer, 129UI, result) ' one byte more takes the next whole chunk
                  Assert.Equal(New Byte() {0, 0, &H80, 0}, result)
                  CallPrivate(f, "CalcCheckSum", Enumerable.Repeat(CByte(&HFF), &H20000).ToArray(), CUInt(&H20000), result)
                  Assert.Equal(New Byte() {1, &HFE, 0, 0}, result) ' 0x20000 * 0xFF = 0x01FE0000
              End Sub)
    End Sub
End Class
