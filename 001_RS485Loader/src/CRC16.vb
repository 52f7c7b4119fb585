' CRC16 校验 多项式x16+x15+x2+1
Public Class CRC16
    ''' <summary>
    ''' Processes len bytes from offset, lowest bit first, starting from &amp;HFFFF with no final
    ''' inversion; a len of 0 returns &amp;HFFFF.
    ''' </summary>
    Public Shared Function NetCRC16(ByRef buffer As Byte(), ByVal offset As UInt32, ByVal len As Integer, ByRef logstr As String) As UShort

        Dim CRC16Res As UShort = &HFFFF ' 计算结果
        ' &HA001 is the bit-reversed form of the header's polynomial, which is why each step
        ' shifts right.
        Dim CRC16low As UShort = &HA001
        Dim i As Integer
        Dim j As Integer
        Dim n As UShort

        For i = 0 To len - 1

            CRC16Res = CRC16Res Xor buffer(offset)
            offset = offset + 1

            For j = 0 To 7
                n = CRC16Res And &H1
                CRC16Res = CRC16Res \ 2 ' 每运算一次就让计算值右移一位

                If n > 0 Then
                    CRC16Res = CRC16Res Xor CRC16low '当CRC16Res最低位为1时，将CRC16Res和CRC16low进行亦或
                End If
            Next
        Next

        NetCRC16 = CRC16Res
    End Function
End Class
