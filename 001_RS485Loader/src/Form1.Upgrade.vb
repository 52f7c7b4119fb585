' Drives firmware upgrades of RS-485 bus devices from a WinForms form, over one SerialPort named
' Port. Button handlers open or close the port and start either a per-row upgrade or a group
' upgrade. Both paths move through handshake, jump to bootloader, set parameters, handshake again,
' download, verify and jump to app, switching Port between a bootloader rate and the rate in
' Cbo_Baud around these stages. WriteToDevice carries out one request/response exchange, using
' UartSendBuf, WaitSendComp and Delay, and then validates the reply frame. Delay and WaitSendComp
' pump the message loop, so the Upgrade button can be clicked again while a run is in progress;
' the handlers coordinate through g_UpgradeFlag, g_SyncFlag and g_UpgradeBtnPressCnt.
Imports System.IO.Ports
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "CommPortOpera"
    '写数据到从机
    Private Function WriteToDevice(ByVal sendBuf() As Byte, ByVal sendLen As UInt16, ByRef recvBuf() As Byte, ByRef recvLen As UInt16, ByVal groupFlag As Boolean, ByVal maxRetry As Integer, ByVal timeout As Integer) As Boolean
        ' Sends sendBuf and, unless groupFlag is set, waits for one reply frame and validates it.
        ' The whole send and receive is repeated up to maxRetry+1 times, so maxRetry 0 means one
        ' attempt and maxRetry 2 means three. timeout is in milliseconds. recvBuf must be large
        ' enough for the longest reply, and recvLen is written only when a reply passes
        ' validation. For group sends no reply is read, so retFlag stays False and the call
        ' returns False once every attempt has been used.
        Dim tryCnt As Byte = 0
        Dim retFlag As Boolean = False
        Dim sendFlag As Boolean = False
        Dim lastTime As Integer
        Dim bytesCnt As Integer = 0
        Dim recvCnt As UInt16 = 0

        Do
            RichTextBox_Show("TX", sendBuf, sendLen, COLOR_MESSAGE)
            ' UartSendBuf clears both port buffers before writing, so bytes left from an earlier
            ' reply are not counted in this one. recvCnt is reset on each retry for the same
            ' reason.
            sendFlag = UartSendBuf(sendBuf, sendLen)
            recvCnt = 0
            ' Blocks for the time the frame needs on the wire before the receive loop starts
            ' polling.
            WaitSendComp(sendLen)
            If g_DevType = DEV_TYPE.PB_485 Then
                ' PB_485 devices get extra time on top of that, 0.8 ms per sent byte, so a 10-byte
                ' frame adds 8 ms.
                Delay(0.8 * sendLen)
            End If
            '发送成功
            If (sendFlag) Then
                '通用
                If (groupFlag = False) Then
                    ' From here on sendFlag means a complete frame arrived, so a read that times
                    ' out leaves it False.
                    sendFlag = False
                    ' The timeout runs from the last byte received, not from the send, because
                    ' each chunk restarts it. A reply that keeps trickling in is waited for until
                    ' the receive buffer is full.
                    lastTime = My.Computer.Clock.TickCount
                    Do
                        Try
                            ' If BytesToRead throws, the pass counts as no data, so the silence
                            ' timeout keeps running instead of the exception propagating.
                            bytesCnt = Port.BytesToRead()
                        Catch ex As Exception
                            bytesCnt = 0
                        End Try
                        If 0 < bytesCnt Then
                            lastTime = My.Computer.Clock.TickCount
                            ' Each read is appended at recvCnt, so a reply split across several
                            ' chunks ends up contiguous in recvBuf.
                            Port.Read(recvBuf, recvCnt, bytesCnt)
                            recvCnt = recvCnt + bytesCnt
                            If g_DevType = DEV_TYPE.PELRETIA_C1 Then
                                ' PELRETIA_C1 frames carry a 16-bit big-endian length in bytes 2-3;
                                ' other types carry a one-byte length in byte 2. Bytes 2,3 =
                                ' &H01,&H04 mean a 260-byte frame. The length counts the whole
                                ' frame, and reading stops as soon as that many bytes are in.
                                If 3 < recvCnt AndAlso recvCnt >= ((CInt(recvBuf(FMT_C1.LEN_H) * 256) + recvBuf(FMT_C1.LEN_L))) Then
                                    sendFlag = True
                                    Exit Do
                                End If
                            Else
                                ' With a one-byte length, at least three bytes must be in before
                                ' the length byte is trusted. A length byte of 8 then ends the
                                ' loop once 8 or more bytes are counted.
                                If 2 < recvCnt AndAlso recvCnt >= recvBuf(FMT.LEN) Then
                                    sendFlag = True
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop Until ((My.Computer.Clock.TickCount - lastTime) > timeout Or recvCnt >= recvBuf.Length)

                    ' A reply is accepted only if all four checks hold: the command byte equals
                    ' the request command plus LOADER_CMD_OFFSET, the length field equals the
                    ' bytes actually received, the PARAM byte echoes the request, and CalcCheckSum
                    ' over the whole frame returns zero. Both device types read the command from
                    ' FMT.CMD. A frame that fails any check is still logged, counts as a failed
                    ' attempt, and the request is sent again.
                    If (sendFlag) Then
                        RichTextBox_Show("RX", recvBuf, recvCnt, COLOR_MESSAGE)
                        '回复校验
                        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
                            If (recvBuf(FMT.CMD) = (sendBuf(FMT.CMD) + LOADER_CMD_OFFSET)) AndAlso
                                ((CInt(recvBuf(FMT_C1.LEN_H) * 256) + recvBuf(FMT_C1.LEN_L)) = recvCnt) AndAlso
                                (recvBuf(FMT_C1.PARAM) = sendBuf(FMT_C1.PARAM)) AndAlso
                                CalcCheckSum(recvBuf, recvCnt) = &H0 Then
                                recvLen = recvCnt
                                retFlag = True
                            End If
                        Else
                            If (recvBuf(FMT.CMD) = (sendBuf(FMT.CMD) + LOADER_CMD_OFFSET)) AndAlso
                                (recvBuf(FMT.LEN) = recvCnt) AndAlso
                                (recvBuf(FMT.PARAM) = sendBuf(FMT.PARAM)) AndAlso
                                CalcCheckSum(recvBuf, recvCnt) = &H0 Then
                                recvLen = recvCnt
                                retFlag = True
                            End If
                        End If
                    Else
                        ' When the read times out with partial data, the truncated bytes are
                        ' logged in the error colour. With nothing received, a plain notice is
                        ' logged instead.
                        If (recvCnt > 0) Then
                            RichTextBox_Show("RX", recvBuf, recvCnt, COLOR_ERROR)
                        Else
                            RichTextBox_Show("No Data Received!", COLOR_ERROR)
                        End If
                    End If
                Else
                    '群指令落地无答安排,默认延时20mS
                    Delay(20)
                End If
            End If
            If (True = retFlag) Then
                Exit Do
            End If
            ' A failed send, a missing reply and a rejected reply each use up one attempt.
            tryCnt = tryCnt + 1
        Loop While (tryCnt <= maxRetry)
        Return retFlag
    End Function

    '等待数据发送完成
    Private Sub WaitSendComp()
        ' Spins until the driver's output buffer is empty, without pumping messages, so the form
        ' is unresponsive while it waits. WriteToDevice uses the timed overload instead.
        Do
        Loop While Port.BytesToWrite <> 0
    End Sub

    ''' <summary>
    ''' Waits for the time count bytes take on the wire at the current Port.BaudRate, counting 10
    ''' bits per byte (start, 8 data, stop), and pumps messages while it waits.
    ''' </summary>
    Private Sub WaitSendComp(ByVal count As Integer)
        Dim baud As Integer = Port.BaudRate
        Dim waitPeriod As Integer
        Dim waitTick As Integer
        Dim writeTick As Integer

        ' The result is in milliseconds: 10 bits per byte times 1000 ms. For 64 bytes at 9600 baud
        ' this is 66.67, stored as 67 ms; at 2400 baud it is about 267 ms.
        waitPeriod = 10000 * count / baud
        writeTick = My.Computer.Clock.TickCount
        waitTick = writeTick + waitPeriod
        '如果发送时钟未到 或 未达到发送时间
        Do
            ' DoEvents keeps the form responsive and lets button clicks run during the wait. The
            ' Upgrade handler depends on this to advance or stop a run that is already in
            ' progress.
            Application.DoEvents()
        Loop While My.Computer.Clock.TickCount <= waitTick
    End Sub

    '串口发送数据
    Private Function UartSendBuf(ByVal buf() As Byte, ByVal len As UInt16) As Boolean
        Try
            ' Discarding both directions drops any unsent bytes and any unread input. Any
            ' exception, for example on a closed port, becomes a False return instead of
            ' propagating to the caller.
            Port.DiscardOutBuffer()
            Port.DiscardInBuffer()
        Catch ex As Exception
            Return False
        End Try

        Try
            ' Only the first len bytes of buf are written; a write exception is reported as False,
            ' the same as a discard failure.
            Port.Write(buf, 0, len)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Waits time milliseconds by the system tick count while pumping messages. The loop body runs
    ''' at least once and keeps going while the tick equals the target, so even Delay(0) makes one
    ''' DoEvents pass, and a wait never ends early.
    ''' </summary>
    Private Sub Delay(ByVal time As Integer)
        Dim waitTick As Integer
        waitTick = My.Computer.Clock.TickCount + time
        Do
            Application.DoEvents()
        Loop While My.Computer.Clock.TickCount <= waitTick
    End Sub

    '打开串口和关闭串口
    Private Sub Btn_OpenPort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Btn_OpenPort.Click
        Dim ex As Exception
        ' All three selections are checked before any port setting is touched, so a missing one
        ' leaves the port state unchanged.
        If Cbo_Port.Text = "" Then
            MsgBox("Please select a valid Com Port number!")
            Exit Sub
        End If
        If Cbo_Baud.Text = "" Then
            MsgBox("Please select a properly Baud Rate!")
            Exit Sub
        End If
        If Cbo_BusType.Text = "" Then
            MsgBox("Please select a Device Type!")
            Exit Sub
        End If
        UpdateDevType()

        ' One button toggles the port. When the port is closed it is configured and opened; when
        ' it is open it is closed. The port and baud combos are locked only while the port is
        ' open.
        If Port.IsOpen = False Then
            '打开前设置串口各项属性
            SetSerialInfo(Val(Cbo_Baud.Text))

            '打开串口
            Try
                ' If opening fails the handler returns here, so the button text, colour and DTR
                ' handling below are left as they were.
                Port.Open()
            Catch ex
                MsgBox("Open Com Port fail：" & vbNewLine & ex.Message)
                Exit Sub
            End Try

            Btn_OpenPort.Text = "Close Com Port"
            Cbo_Port.Enabled = False
            Cbo_Baud.Enabled = False
        Else
            '关闭串口
            Try
                Port.Close()
            Catch ex
                MsgBox("Close Com Port fail：" & vbNewLine & ex.Message)
            End Try

            Btn_OpenPort.Text = "Open Com Port"
            Cbo_Port.Enabled = True
            Cbo_Baud.Enabled = True
        End If
        ' For PB_485 the DTR line follows the rate, low at 9600 and high at 2400, the same as in
        ' SetPortBaud. Any other selected rate is replaced by 9600. Cbo_Baud.Text is compared
        ' numerically, and this block runs after both opening and closing.
        If g_DevType = DEV_TYPE.PB_485 Then
            Select Case Cbo_Baud.Text
                Case 9600            'Even
                    Port.DtrEnable = False
                Case 2400            'Mark(1)/odd
                    Port.DtrEnable = True
                Case Else
                    Cbo_Baud.Text = 9600
                    Port.BaudRate = 9600
                    Port.DtrEnable = False
            End Select
        End If
        If Port.IsOpen Then
            UpdateDevType()
            Btn_OpenPort.ForeColor = Color.Green
        Else
            Btn_OpenPort.ForeColor = Color.Red
        End If
        UpdateDevType()
    End Sub

    '设置串口属性
    Public Sub SetSerialInfo(ByVal baud As UInt32)     '串口参数设置函数
        ' Framing is fixed at 8 data bits, one stop bit and no parity; only the port name and rate
        ' vary. SerialPort does not allow PortName to change while the port is open, and this is
        ' called only from the branch where the port is closed.
        With Port
            .PortName = Cbo_Port.Text
            .BaudRate = baud
            .DataBits = 8        '数据位为8位
            .StopBits = StopBits.One        '一个停止位
            .Parity = Parity.None          '无奇偶校验位
        End With
    End Sub

    '设置com port波特率
    Private Sub SetPortBaud(ByVal baud As UInt32)
        '检查波特率是否需要设置
        If Port.BaudRate = baud Then
            Console.WriteLine(String.Format("波特率:{0}相同，不用设置", baud))
            Return
        End If

        ' Rates other than 9600 and 2400 are set directly, with no DTR change. For PB_485 the 9600
        ' and 2400 cases also drive DTR, then wait one second before any traffic is sent at the
        ' new rate.
        Select Case baud
            Case 9600
                Port.BaudRate = 9600
                '波特率9600,DTR为低
                If g_DevType = DEV_TYPE.PB_485 Then
                    Port.DtrEnable = False
                    Delay(1000)
                End If
            Case 2400
                Port.BaudRate = 2400
                '波特率2400,DTR为高
                If g_DevType = DEV_TYPE.PB_485 Then
                    Port.DtrEnable = True
                    Delay(1000)
                End If
            Case Else
                Port.BaudRate = baud
        End Select
        ' A short pause follows every real change. Because of the early return above, an unchanged
        ' rate gets neither the pause nor the log line.
        Delay(2)
        RichTextBox1.AppendText(vbNewLine & "    *** 波特率设置成功：" & Port.BaudRate & vbNewLine)
    End Sub
#End Region

    Private Sub Btn_Upgrade_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Btn_Upgrade.Click
        ' g_GroupAddrFlag, read right after JudgeGroupAddr, selects between the group path and the
        ' per-row path.
        JudgeGroupAddr()
        '群升级
        If g_GroupAddrFlag = True Then
            '第一次按下群升级按钮，开始同步
            If g_UpgradeBtnPressCnt = 0 Then
                ' This handler is re-entered during a run because Delay and WaitSendComp pump
                ' messages, and g_UpgradeBtnPressCnt records which press this is. The first press
                ' runs GroupUpgradeDevice to completion inside this call, then resets the counter
                ' and the button.
                g_UpgradeBtnPressCnt += 1
                g_UpgradeFlag = True
                Btn_Upgrade.Text = "正在同步中"
                '开始同步
                g_SyncFlag = True
                Btn_Upgrade.BackColor = Color.Lime
                Btn_Search.Enabled = False
                '开始升级
                GroupUpgradeDevice()
                ' Reached only when GroupUpgradeDevice returns, whether it completed, aborted, or
                ' returned early on a precondition.
                g_UpgradeFlag = False
                g_UpgradeBtnPressCnt = 0
                Btn_Upgrade.Text = "升级"
                Btn_Upgrade.BackColor = SystemColors.Control
                Return
                '同步完成按键上是“停止”，第二次按下群升级按钮，停止同步，开始升级
            ElseIf g_UpgradeBtnPressCnt = 1 Then
                ' The second press arrives while GroupUpgradeDevice is still in its handshake
                ' loop. Clearing g_SyncFlag ends that loop and lets the upgrade continue to the
                ' parameter stage.
                g_UpgradeBtnPressCnt += 1
                '停止同步
                g_SyncFlag = False
                Btn_Upgrade.Text = "停止"
                Btn_Upgrade.BackColor = Color.Green
            Else
                '停止升级，回到初始状态
                g_UpgradeBtnPressCnt = 0
                ' A third press resets the counter and flag. When GroupUpgradeDevice returns, the
                ' first call still performs its own reset.
                g_UpgradeFlag = False
            End If
        Else
            ' Per-row path: the first press runs UpgradeDevice synchronously. A press during the
            ' run lands in the Else branch and clears g_UpgradeFlag. UpgradeDevice checks that
            ' flag only at the start of each grid row, so the row in progress finishes before the
            ' run stops.
            If g_UpgradeFlag = False Then
                RichTextBox1.Clear()
                g_UpgradeFlag = True
                Btn_Upgrade.Text = "Stop"   'Upgrade to Stop
                Btn_Upgrade.BackColor = Color.Green
                Btn_Search.Enabled = False
                UpgradeDevice()
                g_UpgradeFlag = False
                Btn_Upgrade.Text = "Upgrade"    'Stop to Upgrade
                Btn_Upgrade.BackColor = SystemColors.Control
                Btn_Search.Enabled = True
            Else
                g_UpgradeFlag = False
            End If
        End If
    End Sub

    '群升级
    Private Sub GroupUpgradeDevice()
        Dim addr As Byte

        '1. 首先检查485 串口是否打开
        If Port.IsOpen = False Then
            MsgBox("Please Open Com Port!")
            Return
        End If

        '2. 获取表格中所有地址,只取勾选的地址
        DataGridView1.Rows.Clear()
        ' The grid is rebuilt from the group address bitmap. This also resets the counters and
        ' sets g_SelectCount to the number of addresses found.
        FillDataGridView()

        '3. 检查是否选中地址
        If g_SelectCount = 0 Then
            SetStatus("Please Select the device which you want to upgrade!", Color.Red)
            Return
        Else
            '4. 检查Hex文件是否打开
            If Tb_HexFilePath.Text = "" Then
                SetStatus("Please Open Hex file!", Color.Red)
                Return
            Else
                '5. 提取出数据buffer
                If LoadDataFromFile(Tb_HexFilePath.Text) = False Then
                    SetStatus("Hex file format error!", Color.Red)
                    Return
                End If
                '4. 开始发送同步指令
                SetStatus("Handshaking...", COLOR_MESSAGE)
                showItemStatus("Handshaking", COLOR_MESSAGE)
                addr = &H0     '采用地址为0的单播地址进行握手

                ' Repeats until the second button press clears g_SyncFlag. Each pass sends a
                ' search at the bootloader rate with no retries, then an application-level jump to
                ' bootloader at the chosen rate.
                Do While (g_SyncFlag)
                    ' Bootloader traffic uses a fixed rate, 512000 for PELRETIA_C1 and 2400 for every
                    ' other bus type. Application traffic and the data transfer use the rate
                    ' chosen in Cbo_Baud.
                    If (g_DevType <> DEV_TYPE.PELRETIA_C1) Then
                        SetPortBaud(2400)
                    Else
                        SetPortBaud(HANDSHAKE_BAUD)
                    End If
                    RichTextBox_Show("Handshak in bootloader", COLOR_ERROR)
                    SearchDeviceCmd(0, SEARCH_TIMEROUT)
                    SetPortBaud(Val(Cbo_Baud.Text))
                    RichTextBox_Show("Jump To Bootloader", COLOR_ERROR)
                    AllAppJumpCmd(addr, 0, SEARCH_TIMEROUT)
                Loop
                ' Parameters are sent once, at the bootloader rate. The Cbo_Baud value passed here
                ' is also the rate the port uses for the rest of the transfer.
                SetStatus("Set Parameter", COLOR_MESSAGE)
                showItemStatus("Set Parameter", COLOR_MESSAGE)
                If (g_DevType <> DEV_TYPE.PELRETIA_C1) Then
                    SetPortBaud(2400)
                Else
                    SetPortBaud(HANDSHAKE_BAUD)
                End If
                RichTextBox_Show("Set Parameter", COLOR_ERROR)
                SetParamCmd(Val(Cbo_Baud.Text), Val(Tb_Timeout.Text), g_maxRetry, g_UpgradeTimerout)

                ' From here on the port stays at the chosen rate for the second handshake, the
                ' download, the verify and the jump.
                SetPortBaud(Val(Cbo_Baud.Text))
                SetStatus("Handshak again", COLOR_MESSAGE)
                showItemStatus("Handshak again", COLOR_MESSAGE)
                RichTextBox_Show("Handshak again", COLOR_ERROR)
                SearchDeviceCmd(g_maxRetry, g_UpgradeTimerout)
                SetStatus("Upgrading", COLOR_MESSAGE)
                showItemStatus("Upgrading", COLOR_MESSAGE)
                RichTextBox_Show("Upgrading", COLOR_ERROR)
                ' Only DownloadData's result picks the branch. After it succeeds, the verify and
                ' jump steps run and every selected device is counted as succeeded; if it fails,
                ' every selected device is counted as failed.
                If DownloadData() Then
                    SetStatus("Verfiy", COLOR_MESSAGE)
                    showItemStatus("Verfiy", COLOR_MESSAGE)
                    RichTextBox_Show("Verfiy", COLOR_ERROR)
                    CheckCmd()
                    SetStatus("Jump To App", COLOR_MESSAGE)
                    showItemStatus("Jump To App", COLOR_MESSAGE)
                    RichTextBox_Show("Jump To App", COLOR_ERROR)
                    JumpToApp()
                    SetStatus("Upgrade Completed", COLOR_NORMAL)
                    showItemStatus("Upgrade Completed", COLOR_NORMAL)
                    g_SuccessCount = g_SelectCount
                    UpdateCountInfo()
                Else
                    showItemStatus("Abort Upgrading", COLOR_ERROR)
                    g_FailCount = g_SelectCount
                    UpdateCountInfo()
                End If
            End If
        End If
    End Sub

    '获取网格所有地址
    Private Sub FillDataGridView()
        ' GetGroupAddr fills four bytes, which the loops below read as a 32-bit bitmap of
        ' addresses 0 to 31.
        Dim addrBuf(3) As Byte

        GetGroupAddr(addrBuf)
        ' Counters are reset before rows are added, and g_SelectCount is then rebuilt as one per
        ' set bit.
        Chk_UpgradeAllSel.Checked = True
        g_SearchCount = 0
        g_SelectCount = 0
        g_SuccessCount = 0
        g_FailCount = 0
        UpdateCountInfo()

        Dim row As UInt16 = 1
        Dim retAddr As Byte
        Dim rowItemInfo As ROW_ITEM_INFO
        Dim i As Byte
        Dim j As Byte

        rowItemInfo = New ROW_ITEM_INFO()
        For i = &H0 To &H3
            ' chkBit walks through 1, 2, 4 up to 128 across one byte and restarts at 1 for the
            ' next byte.
            Dim chkBit As UInt16 = &H1US

            For j = &H0 To &H7
                If ((addrBuf(i) And chkBit) <> &H0) Then
                    ' Bit j of byte i maps to address i*8+j. For example, addrBuf(1) = &H05 sets
                    ' bits 0 and 2, giving addresses 8 and 10. Rows are numbered from 1 and start
                    ' ticked.
                    retAddr = (i * 8) + j
                    rowItemInfo.index = row
                    rowItemInfo.upgradeCheck = True
                    rowItemInfo.address = retAddr
                    rowItemInfo.devId = ""
                    rowItemInfo.runType = ""
                    rowItemInfo.btnAllChip = "Read"
                    rowItemInfo.btnEEP = "Read"
                    AddItem(rowItemInfo)
                    row = row + 1
                    g_SelectCount += 1
                    UpdateCountInfo()
                End If
                chkBit = (chkBit * 2US)
            Next
        Next
    End Sub

#Region "Upgrade Operation"
    ''' <summary>
    ''' Upgrades each ticked grid row in turn through nested retry loops, one per stage: handshake,
    ''' jump to bootloader when the device reports APP, set parameters, handshake in the bootloader,
    ''' download, verify, and jump to app. Each stage that gives up writes its own status text on
    ''' the row. Only a successful jump to app marks the row as succeeded.
    ''' </summary>
    Private Sub UpgradeDevice()
        Dim itemInfo As ROW_ITEM_INFO
        Dim rowIndex As Integer = 0
        Dim j As Int16 = 0
        Dim devId As String
        Dim runType As String

        '1. 首先检查485 串口是否打开
        If (Not Port.IsOpen) Then
            MsgBox("Please open com port!")
            Return
        End If
        itemInfo = New ROW_ITEM_INFO()

        '3. 检查是否选中地址
        SetStatus("", SystemColors.Control)
        If (g_SelectCount = 0) Then
            SetStatus("Please select the device which you want to upgrade!", Color.Red)
            Return
        End If
        '4. 检查Hex文件是否打开
        If (CStr(Tb_HexFilePath.Text) = "") Then
            SetStatus("Please open Hex file", Color.Red)
            Return
        Else
            '5. 提取出数据buffer
            Dim bRet As Boolean = LoadDataFromFile(Tb_HexFilePath.Text)
            If (Not bRet) Then
                SetStatus("Error to upgrade", Color.Red)
                Return
            Else
                Dim checkSumBuf(3) As Byte
                Dim row As DataGridViewRow

                CalcCheckSum(g_LoaderDataBuffer, g_LoaderEndAddr, checkSumBuf)
                g_SuccessCount = 0
                g_FailCount = 0
                UpdateCountInfo()
                ' Status cells are cleared first, so results from an earlier run do not remain on
                ' rows that are skipped this time.
                For Each row In DataGridView1.Rows
                    row.Cells(COLS.STATUS).Value = ""
                Next

                For Each row In DataGridView1.Rows
                    Dim state As Boolean
                    Dim addr As Integer
                    Dim devModel As String
                    Dim syncFlag As Boolean
                    Dim searchResult As Boolean

                    ' j and rowIndex both count every row, ticked or not. j is the 1-based row
                    ' number used in the log, and rowIndex is the 0-based row whose status cell is
                    ' updated.
                    j = j + 1

                    If Port.IsOpen = False Then
                        MsgBox("Please open com port!")
                        Return
                    End If
                    ' The stop request is checked only here, between rows.
                    If (Not g_UpgradeFlag) Then '停止按钮按下
                        Exit Sub
                    End If
                    '判断复选框是否选择
                    If CBool(row.Cells(COLS.UPGRADE).Value) = True Then
                        UpdateRowItemInfo(row, itemInfo)
                        state = False
                        addr = itemInfo.address
                        showItemStatus(rowIndex, "Operation...", COLOR_MESSAGE)
                        syncFlag = False
                        devModel = ""
                        searchResult = False
                        ' g_UpgradeRetryCnt is shared by every stage and reset to 0 after each
                        ' stage succeeds, so each stage gets g_UpgradeMaxRetry+1 attempts. With a
                        ' maximum of 2, successive failures raise the counter to 1, then 2, and
                        ' the third failure gives up.
                        g_UpgradeRetryCnt = 0
                        RichTextBox1.AppendText(vbNewLine & "行号：" & j & "开始握手!" & vbNewLine)
                        ' Each stage is its own Do loop. On success, control enters the next
                        ' stage's loop, and the Exit Do after that loop leaves the enclosing one.
                        ' Reaching the retry limit exits with the failure status already shown.
                        ' Either way, control unwinds to the success/fail tally below.
                        Do
                            '1. 群设置波特率
                            SetStatus("DevAdd: " & addr & ", Handshaking...", COLOR_MESSAGE)
                            If (g_DevType <> DEV_TYPE.PELRETIA_C1) Then
                                SetPortBaud(2400)
                            Else
                                SetPortBaud(HANDSHAKE_BAUD)
                            End If
                            ' The device is tried first at the bootloader rate, for the case where
                            ' it is already in the bootloader, then at the application rate with
                            ' the application-level search. runType is then written to the row's
                            ' run flag cell and decides the next stage.
                            searchResult = SearchDeviceCmd(addr, devId, runType, devModel, g_maxRetry, 100)
                            If (searchResult = False) Then
                                SetPortBaud(Val(Cbo_Baud.Text))
                                searchResult = AllAppSearchDeviceCmd(addr, devId, runType, devModel, g_maxRetry, 100)
                            End If
                            If (searchResult) Then
                                g_UpgradeRetryCnt = 0
                                RichTextBox1.AppendText(vbNewLine & "行号：" & j & "握手成功!" & vbNewLine)
                                RichTextBox1.AppendText(vbNewLine & "行号：" & j & "开始跳转到Bootloader!" & vbNewLine)
                                Do
                                    row.Cells(COLS.RUN_FLAG).Value = runType
                                    ' A device running its application is told to jump, given one
                                    ' second, and searched for again at the bootloader rate. Any
                                    ' other run type is treated as already in the bootloader.
                                    If (row.Cells(COLS.RUN_FLAG).Value = "APP") Then
                                        SetPortBaud(Val(Cbo_Baud.Text))
                                        SetStatus("DevAdd: " & addr & ", Jump to Bootloader", COLOR_MESSAGE)
                                        If (AllAppJumpCmd(addr, g_maxRetry, g_UpgradeTimerout)) Then
                                            Delay(1000)
                                            If (g_DevType <> DEV_TYPE.PELRETIA_C1) Then
                                                SetPortBaud(2400)
                                            Else
                                                SetPortBaud(HANDSHAKE_BAUD)
                                            End If
                                            If (SearchDeviceCmd(addr, devId, runType, devModel, g_maxRetry, g_UpgradeTimerout)) Then
                                                syncFlag = True
                                            End If
                                        End If
                                    Else
                                        syncFlag = True
                                    End If
                                    If (syncFlag = True) Then
                                        g_UpgradeRetryCnt = 0
                                        RichTextBox1.AppendText(vbNewLine & "行号：" & j & "跳转到Bootloader成功，开始更新参数!" & vbNewLine)
                                        Do
                                            SetStatus("DevAdd: " & addr & ", Set Baudrate...", COLOR_MESSAGE)
                                            ' Parameters go out while the port is still at the
                                            ' bootloader rate; the handshake that follows runs at
                                            ' the Cbo_Baud rate.
                                            If (SetParamCmd(addr, Val(Cbo_Baud.Text), Val(Tb_Timeout.Text))) Then
                                                g_UpgradeRetryCnt = 0
                                                RichTextBox1.AppendText(vbNewLine & "行号：" & j & "更新参数成功，开始在boot区握手!" & vbNewLine)
                                                Do
                                                    SetPortBaud(Val(Cbo_Baud.Text))
                                                    SetStatus("DevAdd: " & addr & ",Handshaking...", COLOR_MESSAGE)
                                                    ' This handshake allows three more retries than the
                                                    ' other exchanges.
                                                    If (SearchDeviceCmd(addr, devId, runType, devModel, g_maxRetry + 3, g_UpgradeTimerout)) Then
                                                        g_UpgradeRetryCnt = 0
                                                        RichTextBox1.AppendText(vbNewLine & "行号：" & j & "在boot区握手成功，开始写入Flash!" & vbNewLine)
                                                        Do
                                                            SetStatus("DevAdd: " & addr & ",Load Hex Data...", COLOR_MESSAGE)
                                                            SetStatus("DevAdd: " & addr & ",Upgrading...", COLOR_MESSAGE)
                                                            If (DownloadData(addr)) Then
                                                                g_UpgradeRetryCnt = 0
                                                                RichTextBox1.AppendText(vbNewLine & "行号：" & j & "写入Flash成功，开始验证Flash！" & vbNewLine)
                                                                Do
                                                                    SetStatus("DevAdd: " & addr & ",Verifying...", COLOR_MESSAGE)
                                                                    ' Verify is called with 0 and 3000 where the other
                                                                    ' stages pass g_maxRetry and g_UpgradeTimerout.
                                                                    If (CheckCmd(addr, 0, 3000)) Then
                                                                        g_UpgradeRetryCnt = 0
                                                                        RichTextBox1.AppendText(vbNewLine & "行号：" & j & "验证Flash成功，跳转到App！" & vbNewLine)
                                                                        Do
                                                                            SetStatus("DevAdd: " & addr & ",Reboot App...", COLOR_MESSAGE)
                                                                            If (JumpToApp(addr, g_maxRetry, g_UpgradeTimerout)) Then
                                                                                SetStatus("DevAdd: " & addr & ",Upgrade Completed!", COLOR_MESSAGE)
                                                                                showItemStatus(rowIndex, "Upgrade Complete", COLOR_NORMAL)
                                                                                ' state is set only here, so every other way out of
                                                                                ' the ladder counts the row as failed.
                                                                                state = True
                                                                                Exit Do
                                                                            Else
                                                                                If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                                                                    showItemStatus(rowIndex, "Jump to Bootloader fail", COLOR_ERROR)
                                                                                    Exit Do
                                                                                End If
                                                                                g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                                                            End If
                                                                        Loop
                                                                        Exit Do
                                                                    Else
                                                                        If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                                                            showItemStatus(rowIndex, "Verify fail", COLOR_ERROR)
                                                                            Exit Do
                                                                        End If
                                                                        g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                                                    End If
                                                                Loop
                                                                Exit Do
                                                            Else
                                                                If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                                                    showItemStatus(rowIndex, "Write Flash fail", COLOR_ERROR)
                                                                    Exit Do
                                                                End If
                                                                g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                                            End If
                                                        Loop
                                                        Exit Do
                                                    Else
                                                        If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                                            showItemStatus(rowIndex, "Handshak in Bootloader fail", COLOR_ERROR)
                                                            Exit Do
                                                        End If
                                                        g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                                    End If
                                                Loop
                                                Exit Do
                                            Else
                                                If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                                    showItemStatus(rowIndex, "Set Parameter fail", COLOR_ERROR)
                                                    Exit Do
                                                End If
                                                g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                            End If
                                        Loop
                                        Exit Do
                                    Else
                                        If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                            showItemStatus(rowIndex, "Jump to Bootloader fail", COLOR_ERROR)
                                            Exit Do
                                        End If
                                        g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                                    End If
                                Loop
                                Exit Do
                            Else
                                If (g_UpgradeRetryCnt >= g_UpgradeMaxRetry) Then
                                    showItemStatus(rowIndex, "Handshak fail", COLOR_ERROR)
                                    Exit Do
                                End If
                                g_UpgradeRetryCnt = g_UpgradeRetryCnt + 1
                            End If
                        Loop
                        If (state) Then
                            g_SuccessCount += 1
                        Else
                            g_FailCount += 1
                        End If
                        UpdateCountInfo()
                    End If
                    rowIndex = rowIndex + 1
                Next
            End If
        End If
    End Sub

    '更新网格单行数据
    Private Sub UpdateRowItemInfo(ByVal pRow As DataGridViewRow, ByRef itemInfo As ROW_ITEM_INFO)
        ' Copies every cell of the row into itemInfo; UpgradeDevice then reads only the address
        ' from it. CInt and CBool throw if a cell holds text they cannot convert.
        itemInfo.index = CInt(pRow.Cells(COLS.INDEX).Value)
        itemInfo.upgradeCheck = CBool(pRow.Cells(COLS.UPGRADE).Value)
        itemInfo.address = CInt(pRow.Cells(COLS.ADDR).Value)
        itemInfo.devId = CStr(pRow.Cells(COLS.DEVID).Value)
        itemInfo.runType = CStr(pRow.Cells(COLS.RUN_FLAG).Value)
        itemInfo.status = CStr(pRow.Cells(COLS.STATUS).Value)
        itemInfo.btnAllChip = CStr(pRow.Cells(COLS.READ_ALL_CHIP).Value)
        itemInfo.btnEEP = CStr(pRow.Cells(COLS.READ_EEPROM).Value)
    End Sub
#End Region
End Class
