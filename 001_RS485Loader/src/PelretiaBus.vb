''' <summary>
''' Runs host-side request and reply exchanges with devices on a serial bus, and logs every frame to
''' the given RichTextBox. SearchDeviceCmd and JumpBootCmd each record the bus type in g_DevType,
''' clear the shared send and receive buffers, build a 7-byte frame through FillSendBuf, and pass it
''' to WriteToDevice. WriteToDevice sends the frame and waits for the output to drain. It then reads
''' until the frame's length byte is met or the line stays silent past timeout, checks the reply,
''' and retries up to maxRetry times. The buffers, sequence number and log tick are instance state
''' shared by every call.
''' </summary>
Public Class PelretiaBus
    ''' <summary>
    ''' A valid reply's CMD byte equals the request's plus this, so &amp;HC0 is answered by &amp;HD0
    ''' and &amp;HC1 by &amp;HD1.
    ''' </summary>
    Const LOADER_CMD_OFFSET As Integer = 16
    Const LOADER_PKT_LEN As Integer = 512
    Private RichTextBox1 As RichTextBox
    Public Enum DEV_TYPE
        NANO_485
        PB_485
        PELRETIA_C1
    End Enum

    Public Enum CMD
        LOADER_CMD_SEARCH = &HC0
        LOADER_CMD_JUMP_TO_BOOT = &HC1
    End Enum

    ''' <summary>
    ''' Byte offsets within a frame; LEN holds the whole frame length, so a frame with no payload is
    ''' 7 bytes.
    ''' </summary>
    Public Enum FMT
        ADD_FM
        SEND_TYPE
        DEV_TYPE
        ADD_TO
        LEN
        CHECK
        CMD
        PARAM
    End Enum

    ''' <summary>
    ''' Written by each public command and read by WriteToDevice to choose the extra PB_485 wait
    ''' after sending.
    ''' </summary>
    Private g_DevType As DEV_TYPE = DEV_TYPE.NANO_485
    Dim COLOR_ERROR As Color = Color.Red
    Dim COLOR_NORMAL As Color = Color.Blue
    Dim COLOR_MESSAGE As Color = Color.Black

    Private g_SendBuffer(LOADER_PKT_LEN - 1) As Byte
    Private g_RecvBuffer(LOADER_PKT_LEN - 1) As Byte
    Private g_RecvLen As UShort = 0

    ''' <summary>
    ''' Only its low four bits are sent; it runs 1 to 15, then 0 to 15 repeatedly.
    ''' </summary>
    Private g_SendSn As Byte = 1
    Public Sub New(ByRef RichTextBox As RichTextBox)
        RichTextBox1 = RichTextBox
    End Sub

    Public Function SearchDeviceCmd(ByVal devType As Byte, ByVal port As System.IO.Ports.SerialPort, ByVal address As Byte,
                                    ByRef devId As String, ByRef bootFlag As String, ByRef devModel As String,
                                    ByVal groupFlag As Boolean, ByVal busType As DEV_TYPE,
                                    Optional ByVal maxRetry As Integer = 3, Optional ByVal timeout As Integer = 100) As Boolean

        g_DevType = busType
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)
        FillSendBuf(devType, g_SendBuffer, CMD.LOADER_CMD_SEARCH, 0, address, groupFlag)
        ' The frame's own LEN byte is the send length; g_RecvLen is only updated when a reply
        ' passes every check.
        If WriteToDevice(devType, port, g_SendBuffer, g_SendBuffer(FMT.LEN), g_RecvBuffer, g_RecvLen, groupFlag, maxRetry, timeout) Then
            devId = Hex(g_RecvBuffer(FMT.PARAM)).PadLeft(2, "0") + " " + Hex(g_RecvBuffer(FMT.PARAM + 1)).PadLeft(2, "0") + " " + Hex(g_RecvBuffer(FMT.PARAM + 2)).PadLeft(2, "0") + " " + Hex(g_RecvBuffer(FMT.PARAM + 3)).PadLeft(2, "0")
            bootFlag = "APP"
            ' Model text runs from after the four ID bytes to the frame end; Math.Max turns
            ' replies of 11 bytes or fewer into an empty string.
            devModel = System.Text.Encoding.ASCII.GetString(g_RecvBuffer, FMT.PARAM + 4, Math.Max(0, CInt(g_RecvLen) - FMT.PARAM - 4))
            Return True
        Else
            Return False
        End If

    End Function

    Public Function JumpBootCmd(ByVal devType As Byte, ByVal port As System.IO.Ports.SerialPort, ByVal address As Byte,
                                ByVal groupFlag As Boolean, ByVal busType As DEV_TYPE,
                                ByVal maxRetry As Integer, ByVal timeout As Integer) As Boolean

        g_DevType = busType
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)
        FillSendBuf(devType, g_SendBuffer, CMD.LOADER_CMD_JUMP_TO_BOOT, 0, address, groupFlag)
        ' No payload is read: success only means a well-formed reply with command &HD1 came back.
        Return WriteToDevice(devType, port, g_SendBuffer, g_SendBuffer(FMT.LEN), g_RecvBuffer, g_RecvLen, groupFlag, maxRetry, timeout)
    End Function

    ''' <summary>
    ''' Sends the frame and, unless broadcasting, waits for a reply, returning True on the first
    ''' attempt whose reply passes every check.
    ''' </summary>
    Private Function WriteToDevice(ByVal devType As Byte, ByVal port As System.IO.Ports.SerialPort, ByVal sendBuf() As Byte, ByVal sendLen As UShort,
                                   ByRef recvBuf() As Byte, ByRef recvLen As UShort, ByVal groupFlag As Boolean,
                                   Optional ByVal maxRetry As Integer = 3,
                                   Optional ByVal timeout As Integer = 100) As Boolean

        Dim retryCount As Byte = 0
        Dim res As Boolean = False
        Dim uartSend As Boolean = False
        Dim startTime As Integer
        Dim n As Integer = 0
        Dim recvTotalLen As UShort = 0

        Do
            RichTextBox_Show("TX", sendBuf, sendLen, COLOR_MESSAGE)

            ' UartSendBuf also discards pending input, so leftovers from earlier traffic are not
            ' read as this reply.
            uartSend = UartSendBuf(port, sendBuf, sendLen)
            WaitSendComp(port)
            ' Adds 0.8 ms per byte sent; a 7-byte frame gives 5.6, which becomes 6 ms when passed
            ' to Delay.
            If (g_DevType = DEV_TYPE.PB_485) Then Delay(0.8 * sendLen)

            If uartSend Then
                ' In group mode no reply is read: res stays False, so the frame goes out maxRetry
                ' times 20 ms apart and the call returns False.
                If (groupFlag = False) Then
                    uartSend = False
                    recvTotalLen = 0
                    startTime = My.Computer.Clock.TickCount
                    Do
                        Try
                            n = port.BytesToRead
                        Catch ex As Exception
                            n = 0
                        End Try

                        n = Math.Min(n, recvBuf.Length - CInt(recvTotalLen))

                        If n > 0 Then
                            ' Resetting on every arrival makes timeout a silence limit, not a
                            ' limit on the whole reply.
                            startTime = My.Computer.Clock.TickCount
                            n = port.Read(recvBuf, recvTotalLen, n)
                            recvTotalLen = recvTotalLen + n

                            ' The length byte sits at offset 4, so at least 5 bytes must arrive
                            ' before the declared length can be compared.
                            If recvTotalLen > FMT.LEN Then
                                If recvTotalLen >= recvBuf(FMT.LEN) Then
                                    uartSend = True
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop While (My.Computer.Clock.TickCount - startTime) <= timeout

                    If (uartSend) Then
                        RichTextBox_Show("RX", recvBuf, recvTotalLen, COLOR_MESSAGE)
                        ' The reply must come from the address the request went to and be
                        ' addressed to the request's source.
                        If (recvBuf(FMT.ADD_TO) = sendBuf(FMT.ADD_FM)) And (recvBuf(FMT.ADD_FM) = sendBuf(FMT.ADD_TO)) Then
                            ' LEN must equal the bytes actually read, so extra bytes arriving in
                            ' the same read also reject the reply.
                            If (recvBuf(FMT.DEV_TYPE) = devType) And (recvBuf(FMT.LEN) = recvTotalLen) Then
                                ' A correct frame's bytes, checksum included, sum to &HFF, whose
                                ' complement is 0.
                                If (CalcCheckSum(recvBuf, recvTotalLen) = 0) Then
                                    If (recvBuf(FMT.CMD) = (sendBuf(FMT.CMD) + LOADER_CMD_OFFSET)) Then
                                        recvLen = recvTotalLen
                                        res = True
                                    End If
                                End If
                            End If

                        End If
                    Else
                        If recvTotalLen > 0 Then
                            RichTextBox_Show("RX", recvBuf, recvTotalLen, COLOR_ERROR)
                        Else
                            RichTextBox_Show("没有接收到数据", COLOR_ERROR)
                        End If
                    End If
                Else
                    Delay(20)
                End If
            End If


            If res Then
                Exit Do
            End If

            retryCount = retryCount + 1
        Loop While retryCount < maxRetry
        Return res
    End Function

    Private Sub FillSendBuf(ByVal devType As Byte, ByRef sendBuf() As Byte, ByVal cmd As Byte, ByVal paramLen As UInt16, ByVal address As Byte, ByVal groupFlag As Boolean)

        sendBuf(FMT.ADD_FM) = &H0
        ' SEND_TYPE carries the sequence number in its low four bits; group mode also sets bit 7
        ' and targets address 0.
        sendBuf(FMT.SEND_TYPE) = g_SendSn And &HF
        sendBuf(FMT.DEV_TYPE) = devType

        If groupFlag Then
            sendBuf(FMT.SEND_TYPE) = sendBuf(FMT.SEND_TYPE) Or &H80
            sendBuf(FMT.ADD_TO) = &H0
        Else
            sendBuf(FMT.ADD_TO) = address
        End If

        sendBuf(FMT.LEN) = FMT.PARAM + paramLen
        ' CHECK lies inside the summed range, so it must be 0 while the checksum is computed.
        sendBuf(FMT.CHECK) = &H0

        sendBuf(FMT.CMD) = cmd
        sendBuf(FMT.CHECK) = CalcCheckSum(sendBuf, sendBuf(FMT.LEN))

        g_SendSn = g_SendSn + 1
        If g_SendSn > 15 Then
            g_SendSn = &H0
        End If

    End Sub

    ''' <summary>
    ''' Polls every millisecond until the driver's output buffer is empty, or at once when the port
    ''' is closed.
    ''' </summary>
    Private Sub WaitSendComp(ByVal port As System.IO.Ports.SerialPort)
        Do
            Delay(1)
        Loop Until Not port.IsOpen OrElse port.BytesToWrite = 0
    End Sub

    Private Function UartSendBuf(ByVal port As System.IO.Ports.SerialPort, ByVal buf() As Byte, ByVal len As UInt16) As Boolean

        Try
            port.DiscardOutBuffer()
            port.DiscardInBuffer()
        Catch ex As Exception
            Return False
        End Try

        Try
            port.Write(buf, 0, len)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ' 阻塞延时函数 单位为ms
    ' 最大延时时间为24.8天 调用这个函数时多加注意
    Private Sub Delay(ByVal time As Integer)
        Dim waitTick As Integer = My.Computer.Clock.TickCount + time
        Do
            ' DoEvents keeps the form processing messages during every wait, so other UI handlers
            ' can run in the middle of an exchange.
            System.Windows.Forms.Application.DoEvents()
        Loop Until (My.Computer.Clock.TickCount > waitTick)
    End Sub

    ''' <summary>
    ''' Returns the complement of the 8-bit sum of the first len bytes; for 00 01 01 05 07 00 C0 the
    ''' sum is &amp;HCE, giving &amp;H31.
    ''' </summary>
    Private Function CalcCheckSum(ByVal buf() As Byte, ByVal len As UInt16) As Byte
        Dim check As Short = 0
        Dim cnt As UInt16 = 0
        Dim res As Byte

        For cnt = 0 To len - 1
            check = check + buf(cnt)
            check = check And &HFF
        Next

        res = (Not check) And &HFF
        Return res
    End Function

    Dim g_RichTextBoxLastTick As Integer
    ''' <summary>
    ''' Writes a prefix of the current tick, padded to 10, and the milliseconds since the previous
    ''' log entry, padded to 5.
    ''' </summary>
    Private Sub RichTextBox_AddTick()
        Dim str As String = ""

        str = "["
        str = str + My.Computer.Clock.TickCount.ToString.PadLeft(10, " ")
        str = str + "] ["
        str = str + (My.Computer.Clock.TickCount - g_RichTextBoxLastTick).ToString.PadLeft(5, " ")
        str = str + "]"
        RichTextBox1.AppendText(str)
        g_RichTextBoxLastTick = My.Computer.Clock.TickCount
    End Sub

    Private Sub RichTextBox_Show(ByVal str As String, ByVal cor As Color)
        Dim startPoint As Integer
        Dim len As Integer

        RichTextBox_AddTick()
        ' Taken after the tick prefix, so only the message text is coloured.
        startPoint = RichTextBox1.TextLength
        RichTextBox1.AppendText(str)
        len = RichTextBox1.TextLength - startPoint
        RichTextBox1.Select(startPoint, len)
        RichTextBox1.SelectionColor = cor
        RichTextBox1.AppendText(ControlChars.NewLine)
        RichTextBox1.ScrollToCaret()
    End Sub

    Private Sub RichTextBox_Show(ByVal str1 As String, ByVal buf() As Byte, ByVal len As UShort, ByVal cor As Color)
        Dim startPoint As Integer
        Dim selLen As Integer
        Dim i As UInt16
        Dim str As String = ""

        RichTextBox_AddTick()
        startPoint = RichTextBox1.TextLength
        RichTextBox1.AppendText(str1)
        RichTextBox1.AppendText("--")
        For i = 0 To len - 1
            str = str + Hex(buf(i)).PadLeft(2, "0")
            str = str + " "
        Next
        RichTextBox1.AppendText(str)
        selLen = RichTextBox1.TextLength - startPoint
        RichTextBox1.Select(startPoint, selLen)
        RichTextBox1.SelectionColor = cor
        RichTextBox1.AppendText(ControlChars.NewLine)
        RichTextBox1.ScrollToCaret()
    End Sub
End Class
