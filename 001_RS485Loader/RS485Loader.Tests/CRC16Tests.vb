''' <summary>
''' Checks CRC16.NetCRC16 against the digits "123456789" read from offset 2, and that a zero-length
''' span returns FFFF.
''' </summary>
Public Class CRC16Tests
    <Fact>
    Public Sub NetCRC16_GivesTheCheckValueOfItsPolynomial()
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes("xx123456789")
        Assert.Equal(CUShort(&H4B37), CRC16.NetCRC16(data, 2, 9, ""))
        Assert.Equal(CUShort(&HFFFF), CRC16.NetCRC16(data, 0, 0, ""))
    End Sub
End Class
