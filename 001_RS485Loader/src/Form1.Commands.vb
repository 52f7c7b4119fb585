' Builds the commands for a serial-port device loader, sends them, and reads the replies. Each
' protocol-specific method clears the shared g_SendBuffer and g_RecvBuffer, writes its parameters
' from g_ParamOffset onward, and frames the packet with FillSendBuf. It then reads the total frame
' length back from the header and passes it to WriteToDevice. The AllApp dispatchers choose, from
' the protocol combo box text, between the g_PelretiaBus object, the public protocol, and a custom
' protocol in hex or text mode. In custom hex mode, TextStringToByteArray must run first, because
' it fills g_SendBuffer and g_CustomProtocolPacketLen before WriteToDevice_ByCustomProtocol sends
' them. Every command reuses the same global buffers, so a reply has to be used before the next
' command clears it.
Imports System.IO.Ports

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "全局变量及定义"

#End Region '全局变量及定义


    ''' <summary>
    ''' The row index comes from the address: flashAddr 0 gives row 0 and flashAddr 128 gives row 8.
    ''' Rows(k) only exists if the grid already holds k rows, so calls must come in 128-byte steps
    ''' starting from address 0. Each call adds exactly 8 rows, one before the loop and seven inside
    ''' it, which keeps the row count equal to the next call's k.
    ''' </summary>
    Private Sub ShowFlashData(ByRef ReadDlg_DataGridView1 As DataGridView, ByVal flashAddr As UInt32, ByVal dataBuf() As Byte)
        Dim i As UInt16
        Dim k As UInt32
        Dim j As UInt16
        Dim asciiBuf(15) As Byte

        k = flashAddr \ 16
        ReadDlg_DataGridView1.Rows.Add()
        ' The header shows the block address in hex, padded to four digits, so 128 becomes "0080".
        ReadDlg_DataGridView1.Rows(k).HeaderCell.Value = Hex$(flashAddr).PadLeft(4, "0")
        ' One call draws 128 bytes as 8 rows of 16. The payload starts at dataBuf(g_ParamOffset),
        ' after the reply header (6 bytes on PELRETIA_C1, 5 on the others). Column 16 holds the
        ' ASCII view of a row and is filled once the row is complete.
        For i = 0 To 127
            ' At i = 16, 32 … 112 the previous row is complete. Its ASCII view is rebuilt by
            ' parsing back the two-digit hex text just written into cells 0 to 15.
            If (i >= 16) AndAlso (i Mod 16 = 0) Then
                For j = 0 To 15
                    asciiBuf(j) = CByte("&H" & ReadDlg_DataGridView1.Rows(k).Cells(j).Value)
                    If (asciiBuf(j) < &H20) OrElse (asciiBuf(j) > &H7E) Then ' 0x20 <= x <=0x7E
                        asciiBuf(j) = CByte(&H2E)    '而x为有效可见字符时才保存，否则统一保存为'.'
                    End If
                Next
                ReadDlg_DataGridView1.Rows(k).Cells(16).Value = System.Text.Encoding.ASCII.GetString(asciiBuf)
                ReadDlg_DataGridView1.Rows.Add()
                k += 1
                ' Later rows are labelled from the row index, not from flashAddr: row 9 gets
                ' "0090".
                ReadDlg_DataGridView1.Rows(k).HeaderCell.Value = Hex$(k * 16).PadLeft(4, "0")
                ' Scrolls so the newest row stays in view while the block is drawn.
                ReadDlg_DataGridView1.FirstDisplayedScrollingRowIndex = ReadDlg_DataGridView1.Rows.Count - 1
            End If
            ' Byte i goes to column i Mod 16 of the current row, so bytes 16 to 31 fill row k+1.
            ReadDlg_DataGridView1.Rows(k).Cells(i Mod 16).Value = Hex$(dataBuf(g_ParamOffset + i)).PadLeft(2, "0")
        Next
        ' The last row, bytes 112 to 127, never reaches a boundary inside the loop, so its ASCII
        ' column is filled here.
        For j = 0 To 15
            asciiBuf(j) = CByte("&H" & ReadDlg_DataGridView1.Rows(k).Cells(j).Value)
            If (asciiBuf(j) < &H20) OrElse (asciiBuf(j) > &H7E) Then
                asciiBuf(j) = CByte(&H2E)
            End If
        Next
        ReadDlg_DataGridView1.Rows(k).Cells(16).Value = System.Text.Encoding.ASCII.GetString(asciiBuf)
    End Sub

    ''' <summary>
    ''' PELRETIA_C1 sends a three-byte big-endian address plus a two-byte length, which is five
    ''' parameters. Other devices send a two-byte address plus a two-byte length, which is four. For
    ''' example, flashAddr &amp;H1280 with dataLen 128 gives 12 80 00 80. On non-C1 devices
    ''' flashAddr must stay below &amp;H10000, because its high byte goes through CByte.
    ''' </summary>
    Private Function ReadFlashCmd(ByVal address As Byte, ByVal flashAddr As UInt32, ByVal dataLen As UInt16) As Boolean

        ' Clearing leaves every unused parameter byte at zero and keeps stale bytes from an
        ' earlier reply out of the new one.
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            ' For flashAddr &H012345 this gives 01, then 23, then 45.
            g_SendBuffer(g_ParamOffset) = CByte(flashAddr \ &H10000)
            g_SendBuffer(g_ParamOffset + 1) = CByte((flashAddr Mod &H10000) \ &H100)
            g_SendBuffer(g_ParamOffset + 2) = CByte((flashAddr Mod &H10000) Mod &H100)
            g_SendBuffer(g_ParamOffset + 3) = CByte((dataLen \ &H100))
            g_SendBuffer(g_ParamOffset + 4) = CByte((dataLen Mod &H100))
        Else
            g_SendBuffer(g_ParamOffset) = CByte(flashAddr \ &H100)   'flashAddr高字节
            g_SendBuffer(g_ParamOffset + 1) = CByte(flashAddr Mod &H100) 'flashAddr低字节
            g_SendBuffer(g_ParamOffset + 2) = CByte(dataLen \ &H100)
            g_SendBuffer(g_ParamOffset + 3) = CByte(dataLen Mod &H100)
        End If


        ' The parameter count passed here must match the number of bytes written above, or the
        ' frame length in the header will be wrong.
        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_READ_FLASH, If(g_DevType = DEV_TYPE.PELRETIA_C1, 5, 4), address)

        Dim sendLen As UInt16 = 0

        ' After FillSendBuf the header holds the full frame length: 16-bit big-endian in LEN_H and
        ' LEN_L on PELRETIA_C1, and a single LEN byte otherwise. That value becomes the number of
        ' bytes sent.
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        ' Flash reads use the global retry count and upgrade timeout instead of values from the
        ' caller.
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, g_maxRetry, g_UpgradeTimerout)
    End Function

    ''' <summary>
    ''' Every device type uses the same four-byte layout here: a two-byte EEPROM address and a
    ''' two-byte length, both big-endian, with no wider C1 variant.
    ''' </summary>
    Private Function ReadEEPROMCmd(ByVal address As Byte, ByVal eepAddr As UInt16, ByVal eepLen As UInt16) As Boolean

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        g_SendBuffer(g_ParamOffset) = CByte(eepAddr \ &H100)
        g_SendBuffer(g_ParamOffset + 1) = CByte(eepAddr Mod &H100)
        g_SendBuffer(g_ParamOffset + 2) = CByte(eepLen \ &H100)
        g_SendBuffer(g_ParamOffset + 3) = CByte(eepLen Mod &H100)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_READ_EEPROM, 4, address)

        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, g_maxRetry, g_UpgradeTimerout)
    End Function

    Private Function SearchDeviceCmd(ByVal address As Byte, _
                                     ByRef devId As String, _
                                     ByRef bootFlag As String, _
                                     ByRef devModel As String, _
                                     ByVal maxRetry As Integer, _
                                     ByVal timeout As Integer) As Boolean
        Dim retModelNameLen As Short
        Dim sendLen As UInt16 = 0

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        ' Val reads the timeout box and the result is clamped to 10–65535 so it fits two
        ' big-endian bytes. "5" or non-numeric text becomes 10, and "70000" is sent as FF FF.
        Dim interval As UInt32 = Val(Tb_Timeout.Text)
        If (interval < 10) Then
            interval = 10
        ElseIf (interval > &HFFFF) Then
            interval = &HFFFF
        End If
        g_SendBuffer(g_ParamOffset) = CByte(interval \ &H100)
        g_SendBuffer(g_ParamOffset + 1) = CByte(interval Mod &H100)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_SEARCH, 2, address)
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If

        ' On success the device ID is the four reply bytes starting at the payload offset, index 6
        ' on C1 and 5 otherwise, formatted as "XX XX XX XX".
        If WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout) Then
            If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
                devId = g_RecvBuffer(6).ToString("X02") + " " + _
                g_RecvBuffer(7).ToString("X02") + " " + _
                g_RecvBuffer(8).ToString("X02") + " " + _
                g_RecvBuffer(9).ToString("X02")
            Else
                devId = g_RecvBuffer(5).ToString("X02") + " " + _
                g_RecvBuffer(6).ToString("X02") + " " + _
                g_RecvBuffer(7).ToString("X02") + " " + _
                g_RecvBuffer(8).ToString("X02")
            End If

            ' This search always reports "BOOT", while the public and custom app searches below
            ' report "APP", so callers can tell which search found the device.
            bootFlag = "BOOT"
            ' The model name runs from after the ID to the end of the reply: g_RecvLen = 20 gives 11
            ' characters. A reply that ends with the ID gives "---".
            retModelNameLen = g_RecvLen - 4 - g_ParamOffset

            If retModelNameLen > 0 Then
                devModel = System.Text.Encoding.ASCII.GetString(g_RecvBuffer, g_ParamOffset + 4, retModelNameLen)
            Else
                devModel = "---"
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the custom search template as text and reports devId "0" and bootFlag "APP" when the
    ''' echo check in WriteToDevice_ByCustomProtocol_TextMode passes.
    ''' </summary>
    Private Function AppSerachDeviceCmd_ByCustom_TextMode(ByVal address As Byte, _
                                                          ByRef devId As String, _
                                                          ByRef bootFlag As String, _
                                                          ByRef devModel As String, _
                                                          Optional ByVal maxRetry As Integer = 3, _
                                                          Optional ByVal timeout As Integer = 100) As Boolean

        Dim SentString As String
        SentString = CreateSentTextString(tb_CustomeProtocol_Serach.Text, address)
        If WriteToDevice_ByCustomProtocol_TextMode(SentString, g_RcvedString, maxRetry, timeout) Then
            devId = 0
            bootFlag = "APP"
            ' A transport success still returns False unless the reply is at least one character
            ' longer than the sent text, line break included.
            If g_RcvedString.Length >= SentString.Length + 1 Then
                ' The model is the last (reply length − sent length + 1) characters. With 8
                ' characters sent and 12 received, that is the final 5.
                devModel = Microsoft.VisualBasic.Right(g_RcvedString, g_RcvedString.Length - SentString.Length + 1)
            Else
                Return False
            End If
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Sends the text, then polls the port for the reply, retrying on any failure. maxRetry 3
    ''' allows up to four attempts, because the loop stops only once i exceeds maxRetry. The
    ''' received bytes stay in the port buffer during polling and are read in one go once the count
    ''' stops changing.
    ''' </summary>
    Private Function WriteToDevice_ByCustomProtocol_TextMode(ByVal SentString As String, _
                                                ByRef RcvString As String, _
                                                ByVal maxRetry As Integer, _
                                                ByVal timeout As Integer) As Boolean


        Dim i As Byte
        Dim ComFlag As Boolean = False
        Dim beginTime As Integer
        Dim RcvedBytes As Integer = 0
        Dim lastRcvedBytes As Integer = 0
        Dim stayCnt As Integer = 0


        i = 0
        ' The loop runs until a reply is accepted, which returns True, or the retry count is used
        ' up, which leaves through Exit While and returns False.
        While (1)
            RichTextBox_Show("TX retry = " & i & "," & SentString, COLOR_MESSAGE)
            ComFlag = UartSentBuf_TextMode(SentString)
            RcvedBytes = 0
            lastRcvedBytes = 0
            stayCnt = 0
            WaitSendComp(SentString.Length)

            ' PB_485 waits an extra 0.8 units per character after sending. A 20-character string
            ' adds Delay(16).
            If (g_DevType = DEV_TYPE.PB_485) Then
                Delay(CInt(0.8 * SentString.Length))
            End If

            If ComFlag = True Then
                ComFlag = False
                ' beginTime is reset each time the byte count grows, so the timeout counts from
                ' the last new byte. It is not a limit on the whole reply.
                beginTime = My.Computer.Clock.TickCount
                Do
                    Try
                        RcvedBytes = Port.BytesToRead
                    Catch ex As Exception
                        RcvedBytes = 0
                    End Try

                    ' stayCnt only rises while bytes are waiting and their count is unchanged. It
                    ' is 20 such polls in a row that end the wait early.
                    If (RcvedBytes > 0) Then
                        If RcvedBytes = lastRcvedBytes Then
                            stayCnt += 1
                        Else
                            lastRcvedBytes = RcvedBytes
                            beginTime = My.Computer.Clock.TickCount
                            stayCnt = 0
                        End If
                    End If
                    Delay(1)
                Loop While (((My.Computer.Clock.TickCount - beginTime) <= timeout) And stayCnt < 20)


                ' The reply must hold at least the sent text minus its trailing CR LF. For "RD 1"
                ' plus CR LF, six characters, that means at least 4 bytes.
                If (RcvedBytes >= SentString.Length - 2) Then '如果接受数据长度为>发送数据的长度
                    Dim buf(RcvedBytes - 1) As Byte
                    If RcvedBytes > 0 Then Port.Read(buf, 0, RcvedBytes)
                    ' The bytes are decoded as UTF-8 before comparing, so the header check works
                    ' on characters, not raw bytes.
                    RcvString = System.Text.Encoding.UTF8.GetString(buf)
                    ' The reply must begin with the sent text without its line break, and must
                    ' also contain a CR somewhere to count as complete.
                    If Strings.Left(RcvString, SentString.Length - 2) = Strings.Left(SentString, SentString.Length - 2) Then '如果接收到的数据头和发送的一致的话，则判定为接受到了
                        If RcvString.Contains(vbCr) Then
                            RichTextBox_Show("接受数据成功：" + RcvString, COLOR_NORMAL)
                            Return True
                        Else
                            RichTextBox_Show("数据未含newline", COLOR_ERROR)
                            i += 1
                        End If
                    Else
                        RichTextBox_Show("接收数据头部不匹配", COLOR_ERROR)
                        i = i + 1
                    End If
                Else
                    RichTextBox_Show("接收数据长度不正确", COLOR_ERROR)
                    i = i + 1
                End If
            Else
                i = i + 1
            End If
            ' Every failed attempt, including a failed write, increments i before this check.
            If i > maxRetry Then
                Exit While
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Discarding both port buffers first means the caller's poll counts only bytes that arrive
    ''' after this write. An exception during discard or write returns False, which the caller
    ''' counts as a retry.
    ''' </summary>
    Private Function UartSentBuf_TextMode(ByVal SentStringBuff As String) As Boolean
        Try
            Port.DiscardOutBuffer()
            Port.DiscardInBuffer()
        Catch ex As Exception
            Return False
        End Try

        Try
            Port.Write(SentStringBuff)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' "&lt;ADD&gt;" becomes the address in decimal, so address 12 gives "12". This match is
    ''' case-sensitive, unlike the hex-mode tokens. vbNewLine appends CR LF.
    ''' </summary>
    Private Function CreateSentTextString(ByVal txtString As String, _
                                          ByVal address As Byte) As String
        Dim retString As String
        retString = txtString.Replace("<ADD>", address)
        retString = retString + vbNewLine
        Return retString
    End Function

    ''' <summary>
    ''' The search template is turned into bytes in g_SendBuffer before sending. The reply counts
    ''' only if it echoes every sent byte, including any checksum and sequence byte. Whatever
    ''' follows the echo is decoded as the ASCII model name.
    ''' </summary>
    Private Function AppSerachDeviceCmd_ByCustom(ByVal address As Byte, _
                                         ByRef devId As String, _
                                         ByRef bootFlag As String, _
                                         ByRef devModel As String, _
                                         Optional ByVal maxRetry As Integer = 3, _
                                         Optional ByVal timeout As Integer = 100) As Boolean

        Dim sendLen As UInt16 = TextStringToByteArray(tb_CustomeProtocol_Serach.Text, address)
        Dim index As Integer = 0


        If WriteToDevice_ByCustomProtocol(g_SendBuffer, sendLen, _
                            g_RecvBuffer, g_RecvLen, _
                            g_GroupAddrFlag, maxRetry, timeout) Then

            devId = 0

            bootFlag = "APP"

            ' There must be at least one template byte, and the reply must be at least as long as
            ' the packet. With a 6-byte packet and a 14-byte reply, the model is the 8 bytes from
            ' index 6.
            If (g_RcvedPackageLen >= g_CustomProtocolPacketLen) And (g_CustomProtocolPacketLen >= 1) Then
                For index = 0 To g_CustomProtocolPacketLen - 1
                    If g_RecvBuffer(index) <> g_SendBuffer(index) Then

                        devModel = ""
                        Return False
                    End If
                Next
                devModel = System.Text.Encoding.ASCII.GetString(g_RecvBuffer, g_CustomProtocolPacketLen, g_RcvedPackageLen - g_CustomProtocolPacketLen)
            Else
                Return False
            End If
            Return True

        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' The public-protocol search carries no parameters. On every device type the ID is read from
    ''' the payload offset, and the model from the bytes after it, or "---" if there are none.
    ''' </summary>
    Private Function AppSearchDeviceCmd(ByVal address As Byte, _
                                        ByRef devId As String, _
                                        ByRef bootFlag As String, _
                                        ByRef devModel As String, _
                                        Optional ByVal maxRetry As Integer = 3, _
                                        Optional ByVal timeout As Integer = 100) As Boolean
        Dim retModelNameLen As Short
        Dim sendLen As UInt16 = 0

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_APP_SEARCH, 0, address)
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        If WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout) Then

            devId = g_RecvBuffer(g_ParamOffset).ToString("X02") + " " + _
            g_RecvBuffer(g_ParamOffset + 1).ToString("X02") + " " + _
            g_RecvBuffer(g_ParamOffset + 2).ToString("X02") + " " + _
            g_RecvBuffer(g_ParamOffset + 3).ToString("X02")

            bootFlag = "APP"

            retModelNameLen = g_RecvLen - 4 - g_ParamOffset

            If retModelNameLen > 0 Then
                devModel = System.Text.Encoding.ASCII.GetString(g_RecvBuffer, g_ParamOffset + 4, retModelNameLen)
            Else
                devModel = "---"
            End If
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Chooses the search by exact combo box text. Unmatched text, or a custom protocol mode that
    ''' is neither hex nor text, returns False. The DORDAREL branch passes Tb_DevType as a number
    ''' parsed by Val and casts g_DevType to the PelretiaBus enum.
    ''' </summary>
    Private Function AllAppSearchDeviceCmd(ByVal address As Byte, _
                                              ByRef devId As String, _
                                              ByRef bootFlag As String, _
                                              ByRef devModel As String, _
                                              ByVal maxRetry As Integer, _
                                              ByVal timeout As Integer) As Boolean
        If (Cbo_ProType.Text = "DORDAREL Protocol") Then
            Return g_PelretiaBus.SearchDeviceCmd(Val(Tb_DevType.Text), Port, address, devId, bootFlag, devModel, g_GroupAddrFlag, CType(g_DevType, PelretiaBus.DEV_TYPE), maxRetry, timeout)
        ElseIf (Cbo_ProType.Text = "Public Protocol") Then
            Return AppSearchDeviceCmd(address, devId, bootFlag, devModel, maxRetry, timeout)
        ElseIf (Cbo_ProType.Text = "Customize Protocol") Then
            If (Opt_ProtocolMode = OPT_PROTOCOL_MODE.HEX_MODE) Then
                Return AppSerachDeviceCmd_ByCustom(address, devId, bootFlag, devModel, maxRetry, timeout)
            ElseIf (Opt_ProtocolMode = OPT_PROTOCOL_MODE.TEXT_MODE) Then
                Return AppSerachDeviceCmd_ByCustom_TextMode(address, devId, bootFlag, devModel, maxRetry, timeout)
            Else
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same dispatch as the search, for the jump command. In custom mode the jump template comes
    ''' from tb_CustomeProtocol_JumpToBl, and any other mode falls through to False.
    ''' </summary>
    Private Function AllAppJumpCmd(ByVal address As Byte, _
                                    ByVal maxRetry As Integer, _
                                    ByVal timeout As Integer) As Boolean

        If (Cbo_ProType.Text = "DORDAREL Protocol") Then
            Return g_PelretiaBus.JumpBootCmd(Val(Tb_DevType.Text), Port, address, g_GroupAddrFlag, CType(g_DevType, PelretiaBus.DEV_TYPE), maxRetry, timeout)
        ElseIf (Cbo_ProType.Text = "Public Protocol") Then
            Return AppJumpCmd(address, maxRetry, timeout)
        ElseIf (Cbo_ProType.Text = "Customize Protocol") Then
            If (Opt_ProtocolMode = OPT_PROTOCOL_MODE.HEX_MODE) Then
                Return JumpToAppByCustomProtocol(address, maxRetry, timeout)
            ElseIf (Opt_ProtocolMode = OPT_PROTOCOL_MODE.TEXT_MODE) Then
                Return JumpToAppByCustomProtocol_TEXT_MODE(address, maxRetry, timeout)
            End If
        End If
        Return False
    End Function

    Private Function AppJumpCmdByCustomProtocol(ByVal address As Byte, _
                                                ByVal maxRetry As Integer, _
                                                ByVal timeout As Integer) As Boolean

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)

    End Function

    ''' <summary>
    ''' Sends the public-protocol jump with no parameters and returns the WriteToDevice result
    ''' directly.
    ''' </summary>
    Private Function AppJumpCmd(ByVal address As Byte, _
                                ByVal maxRetry As Integer, _
                                ByVal timeout As Integer) As Boolean

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_APP_JUMP, 0, address)

        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)

    End Function

    ''' <summary>
    ''' Broadcasts the search to address 0 with the same clamped timeout parameter and discards the
    ''' result. Any reply is left in g_RecvBuffer and g_RecvLen.
    ''' </summary>
    Private Sub SearchDeviceCmd(ByVal maxRetry As Integer, ByVal timeout As Integer)
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        Dim interval As UInt32 = Val(Tb_Timeout.Text)
        If (interval < 10) Then
            interval = 10
        ElseIf (interval > &HFFFF) Then
            interval = &HFFFF
        End If
        g_SendBuffer(g_ParamOffset) = CByte(interval \ &H100)
        g_SendBuffer(g_ParamOffset + 1) = CByte(interval Mod &H100)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_SEARCH, 2, 0)
        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)
    End Sub

    ''' <summary>
    ''' Sends the baud rate in units of 100 as two big-endian bytes, then a two-byte timeout, then
    ''' the device type byte. For example, 115200 gives 1152, which is 04 80. The baud rate must be
    ''' below 6553600 and the timeout below &amp;H10000 so each high byte fits CByte.
    ''' </summary>
    Private Function SetParamCmd(ByVal address As Byte, _
                                 ByVal baud As UInt32, _
                                 ByVal timerout As UInt32)
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        g_SendBuffer(g_ParamOffset) = CByte(baud \ 100 \ &H100)
        ' Integer division binds tighter than Mod here, so this is (baud \ 100) Mod 256: 1152 Mod
        ' 256 gives 80 hex.
        g_SendBuffer(g_ParamOffset + 1) = CByte(baud \ 100 Mod &H100)
        g_SendBuffer(g_ParamOffset + 2) = CByte(timerout \ &H100)
        g_SendBuffer(g_ParamOffset + 3) = CByte(timerout Mod &H100)
        g_SendBuffer(g_ParamOffset + 4) = g_DevType

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_SET_PARAM, 5, address)
        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, g_maxRetry, g_UpgradeTimerout)
    End Function


    ''' <summary>
    ''' Same parameter frame as the addressed version, sent to address 0 with the caller's retry
    ''' count and timeout; the result is discarded.
    ''' </summary>
    Private Sub SetParamCmd(ByVal baud As UInt32, _
                            ByVal timerout As UInt32, _
                            ByVal maxRetry As Integer, _
                            ByVal timeout As Integer)
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        g_SendBuffer(g_ParamOffset) = CByte(baud \ 100 \ &H100)
        g_SendBuffer(g_ParamOffset + 1) = CByte(baud \ 100 Mod &H100)
        g_SendBuffer(g_ParamOffset + 2) = CByte(timerout \ &H100)
        g_SendBuffer(g_ParamOffset + 3) = CByte(timerout Mod &H100)
        g_SendBuffer(g_ParamOffset + 4) = g_DevType

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_SET_PARAM, 5, 0)
        Dim sendLen As UInt16 = 0

        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)
    End Sub


    ''' <summary>
    ''' Parses space-separated hex tokens such as "01 03 &lt;ADD&gt; &lt;CKS&gt;" into g_SendBuffer
    ''' and returns the byte count. &lt;TYPE&gt; is read from Tb_DevType as a decimal number. A bad
    ''' token is logged and gives 0, so nothing is sent.
    ''' </summary>
    Private Function TextStringToByteArray(ByVal txtString As String, ByVal address As Byte) As UInt16
        Dim sections() As String
        Dim sectionIndex As Integer
        Dim currentStr As String
        Dim i As Integer
        Dim CKS_INDEX As Integer = 0
        Dim CKS_ENABLE As Boolean = False


        i = 0
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)
        Try
            ' Splitting on a single space turns runs of spaces into empty tokens, which the check
            ' below skips without taking a byte position.
            sections = Split(txtString, " ")
            For sectionIndex = 0 To UBound(sections)
                currentStr = sections(sectionIndex)
                If currentStr <> " " AndAlso currentStr <> "" Then
                    If UCase(currentStr) = "<ADD>" Then
                        g_SendBuffer(i) = address
                    ElseIf UCase(currentStr) = "<TYPE>" Then
                        g_SendBuffer(i) = CByte(Tb_DevType.Text)
                    ElseIf UCase(currentStr) = "<CKS>" Then
                        ' The checksum slot is zeroed first and filled after the loop.
                        ' CalcCheckSum covers all i bytes, including this zero placeholder.
                        CKS_ENABLE = True
                        CKS_INDEX = i
                        g_SendBuffer(i) = 0
                    ElseIf UCase(currentStr) = "<SN>" Then
                        ' The sequence byte is the value before WriteToDevice_ByCustomProtocol
                        ' increments it. The packet built now carries the old value, and the next
                        ' packet carries the incremented one.
                        g_SendBuffer(i) = g_SN_CustomProtocol
                    Else
                        ' Any other token is parsed as hex. A token such as "1G", or a value above
                        ' FF, throws and lands in the Catch below.
                        g_SendBuffer(i) = CByte("&H" + currentStr)
                    End If
                    i = i + 1
                End If
            Next
            If (CKS_ENABLE = True) Then
                g_SendBuffer(CKS_INDEX) = CalcCheckSum(g_SendBuffer, CType(i, UInt16))
            End If
            ' The packet length is kept so AppSerachDeviceCmd_ByCustom can check that the reply
            ' echoes exactly this many bytes.
            g_CustomProtocolPacketLen = i  '保留包的长度
            Return CType(i, UInt16)
        Catch ex As Exception
            RichTextBox_Show(ex.Message, COLOR_ERROR)
            g_CustomProtocolPacketLen = 0
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sends the jump template as text. Success means only that the reply passed the echo and CR
    ''' checks; the reply text stays in g_RcvedString.
    ''' </summary>
    Private Function JumpToAppByCustomProtocol_TEXT_MODE(ByVal address As Byte, _
                                                         ByVal maxRetry As Integer, _
                                                        ByVal timeout As Integer) As Boolean

        Dim SentString As String
        SentString = CreateSentTextString(tb_CustomeProtocol_JumpToBl.Text, address)
        If WriteToDevice_ByCustomProtocol_TextMode(SentString, g_RcvedString, maxRetry, timeout) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Builds the hex jump packet from the template and returns whether any reply arrived. Its
    ''' content is not checked here.
    ''' </summary>
    Private Function JumpToAppByCustomProtocol(ByVal address As Byte, _
                                               ByVal maxRetry As Integer, _
                                               ByVal timeout As Integer) As Boolean

        Dim JumpToAppDataLen As UInt16
        JumpToAppDataLen = TextStringToByteArray(tb_CustomeProtocol_JumpToBl.Text, address)

        If WriteToDevice_ByCustomProtocol(g_SendBuffer, JumpToAppDataLen, _
            g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends the jump-to-app command, which has no parameters, to the given address with the
    ''' caller's retry count and timeout.
    ''' </summary>
    Private Function JumpToApp(ByVal address As Byte, _
                               ByVal maxRetry As Integer, _
                               ByVal timeout As Integer) As Boolean
        Dim sendLen As UInt16 = 0
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_JUMP_TO_APP, 0, address)
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)
    End Function


    ''' <summary>
    ''' Broadcasts the jump-to-app command to address 0 using the global retry count and upgrade
    ''' timeout, and ignores the outcome.
    ''' </summary>
    Private Sub JumpToApp()
        Dim sendLen As UInt16 = 0
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_JUMP_TO_APP, 0, 0)
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * &H100 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If
        WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, g_maxRetry, g_UpgradeTimerout)
    End Sub
    ''' <summary>
    ''' Sends the packet and collects the reply bytes straight into recvBuf, retrying until data
    ''' arrives or the retry count is used up. In group mode comFlag is never set, so the packet
    ''' goes out maxRetry + 1 times and the call returns False.
    ''' </summary>
    Private Function WriteToDevice_ByCustomProtocol(ByVal sendBuf() As Byte, _
            ByVal sendLen As UInt16, ByRef recvBuf() As Byte, _
            ByRef recvLen As UInt16, ByVal groupFlag As Boolean, _
            ByVal maxRetry As Integer, ByVal timeout As Integer) As Boolean

        Dim i As Byte
        Dim comFlag As Boolean = False
        Dim uartFlag As Boolean = False
        Dim beginTime As Integer
        Dim rcvedBytes As Integer = 0
        Dim totalBytes As UInt16 = 0
        Dim stayCnt As Integer = 0


        ' The sequence number advances once per call, wrapping from 255 to 0, not once per retry,
        ' so retries resend identical bytes.
        If g_SN_CustomProtocol < &HFF Then
            g_SN_CustomProtocol += 1
        Else
            g_SN_CustomProtocol = 0
        End If

        i = 0
        While (1)
            RichTextBox_Show("TX retry = " & i & ",", sendBuf, sendLen, COLOR_MESSAGE)
            stayCnt = 0
            uartFlag = UartSendBuf(sendBuf, sendLen)
            totalBytes = 0
            WaitSendComp(sendLen)

            ' PB_485 waits an extra 0.8 units per byte sent. A 10-byte packet adds Delay(8).
            If (g_DevType = DEV_TYPE.PB_485) Then
                Delay(CInt(0.8 * sendLen))
            End If
            If uartFlag = True Then
                If groupFlag = False Then
                    uartFlag = False
                    beginTime = My.Computer.Clock.TickCount

                    ' Once bytes have come, the loop ends after 20 consecutive empty polls of about
                    ' 1 ms each; it also ends when timeout ms pass without a new byte. Any
                    ' non-empty reply counts as success; the caller checks the content.
                    Do
                        Try
                            rcvedBytes = Port.BytesToRead
                        Catch ex As Exception
                            rcvedBytes = 0
                        End Try
                        If (rcvedBytes > 0) Then
                            beginTime = My.Computer.Clock.TickCount
                            ' Each chunk is read at offset totalBytes, so the reply builds up in
                            ' recvBuf from index 0.
                            Port.Read(recvBuf, totalBytes, rcvedBytes)
                            totalBytes += rcvedBytes
                            stayCnt = 0
                            uartFlag = True
                        ElseIf totalBytes > 0 Then
                            stayCnt += 1
                            If stayCnt >= 20 Then
                                stayCnt = 0
                                Exit Do
                            End If
                        End If
                        Delay(1)
                    Loop While ((My.Computer.Clock.TickCount - beginTime) <= timeout)

                    If uartFlag = True Then
                        RichTextBox_Show("RX", recvBuf, totalBytes, COLOR_MESSAGE)
                        recvLen = totalBytes
                        ' The length is also copied into g_RcvedPackageLen, which the custom
                        ' search uses to find where the model name ends.
                        g_RcvedPackageLen = CByte(recvLen)
                        comFlag = True
                    Else
                        RichTextBox_Show("No Data Received!", COLOR_ERROR)
                    End If
                Else ' is group mode
                    Delay(20)   '广播模式下不希望收到任何数据，设置20ms的等待时间
                End If
            End If
            If comFlag = True Then
                Exit While
            End If

            ' A failed send or an empty reply falls through to here, and the loop stops once i
            ' exceeds maxRetry.
            i = i + 1
            If i > maxRetry Then
                Exit While
            End If
        End While
        Return comFlag
    End Function

End Class
