' Handles the form's display side: a read-flash button that moves through sync, read and reset on
' successive clicks, a colour-coded log with timestamps, and a grid view of an Intel HEX file. It
' also shows a summary after a hex reload, keeps settings fields in step with their controls, and
' saves settings on close. Shared state lives in form-level globals, chiefly g_ReadBtnPressCnt,
' g_RichTextBoxLastTick and the timeout and retry values. ShowReadFlash depends on DoEvents: its
' first call keeps looping until a later, nested call or the Closing handler changes
' g_ReadBtnPressCnt.
Imports System.Text
Imports System.IO.Ports
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call advances a cycle kept in g_ReadBtnPressCnt: 0 starts syncing, 1 reads flash if
    ''' boot was reached, and 2 resets. The call made in state 0 does not return while the counter
    ''' stays at 1. The state-1 call therefore runs nested inside it, through DoEvents, and the
    ''' outer loop ends once that call returns.
    ''' </summary>
    Private Sub ShowReadFlash(ByVal endAddr As UInt32)
        Dim sub_Form_ReadBootFirmware As New ReadFlash
        Dim CurrentRowNumb As UInt16
        Dim CurrentColumnNumb As UInt16
        ' The device address comes from the ADDR column of the clicked row, and the cell value is
        ' converted implicitly to Byte.
        Dim CurrentAddr As Byte

        Dim devId As String = ""
        Dim runType As String = ""
        Dim devModel As String = ""

        ' Status text is written back into the clicked cell, so its row and column are kept for
        ' the whole call.
        CurrentRowNumb = Me.DataGridView1.CurrentCell.RowIndex
        CurrentColumnNumb = Me.DataGridView1.CurrentCell.ColumnIndex

        CurrentAddr = DataGridView1.Rows(CurrentRowNumb).Cells(COLS.ADDR).Value

        If g_ReadBtnPressCnt = 0 Then
            g_ReadBtnPressCnt = 1
            Me.DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "正在同步"

            '正在同步 中状态，等待按钮改变
            Do While (g_ReadBtnPressCnt = 1)    '正在同步
                If g_DevType <> DEV_TYPE.PELRETIA_C1 Then
                    SetPortBaud(2400)  '标准模式,先用2400,是因为MBED板子开发板有gpio口
                Else
                    SetPortBaud(HANDSHAKE_BAUD)  'C1集中器，先用512000波特率
                End If

                RichTextBox_Show("发送Boot搜索命令", COLOR_ERROR)
                ' A successful search marks the cell "BOOT区", and the state-1 branch checks for
                ' exactly that text. The retry count here is 0, so each pass makes a single
                ' attempt.
                If SearchDeviceCmd(CurrentAddr, devId, runType, devModel, 0, SEARCH_TIMEROUT) Then
                    DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "BOOT区"
                End If

                SetPortBaud(Val(Me.Cbo_Baud.Text))  '标准模式
                RichTextBox_Show("发送APP跳转命令", COLOR_ERROR)
                AllAppJumpCmd(CurrentAddr, 0, SEARCH_TIMEROUT)
                ' Without DoEvents the UI would freeze, no further click could be handled, and the
                ' counter could never change.
                System.Windows.Forms.Application.DoEvents()
            Loop
        ElseIf g_ReadBtnPressCnt = 1 Then
            ' Setting 2 before anything else ends the outer sync loop once this nested call
            ' returns.
            g_ReadBtnPressCnt = 2
            ' The read goes ahead only if some earlier loop pass found the device in boot and
            ' marked the cell.
            If DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "BOOT区" Then
                '需要完成读操作
                DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "正在读取"

                sub_Form_ReadBootFirmware.Show()
                SetStatus(sub_Form_ReadBootFirmware.ToolStripStatusLabel1, "读取FLASH：" & "正在读取地址" & CStr(CurrentAddr), COLOR_MESSAGE)

                '先设置参数
                If g_DevType <> DEV_TYPE.PELRETIA_C1 Then
                    SetPortBaud(2400)
                Else
                    SetPortBaud(HANDSHAKE_BAUD)  'C1集中器，先用512000波特率
                End If

                ' The steps run in this order: parameters (user baud and Tb_Timeout) are sent at
                ' the handshake baud, then the port moves to the user baud for a search with
                ' retries, then the read runs up to endAddr. Only full success resets the counter
                ' to 0. On any failure it stays 2 and the cell keeps "正在读取", so the next click
                ' resets it.
                If SetParamCmd(CurrentAddr, Val(Me.Cbo_Baud.Text), Val(Me.Tb_Timeout.Text)) Then
                    SetPortBaud(Val(Me.Cbo_Baud.Text))
                    If SearchDeviceCmd(CurrentAddr, devId, runType, devModel, g_maxRetry, g_UpgradeTimerout) Then
                        If ReadFlash(sub_Form_ReadBootFirmware, CurrentAddr, endAddr) = True Then
                            SetStatus(sub_Form_ReadBootFirmware.ToolStripStatusLabel1, "地址" & CStr(CurrentAddr) & "读取完成", COLOR_MESSAGE)
                            g_ReadBtnPressCnt = 0
                            DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "读取"
                        End If
                    End If
                End If

            Else
                SetStatus("还没有跳到BOOT区，读取失败", COLOR_ERROR)
                g_ReadBtnPressCnt = 0
                DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "读取"

            End If
        ElseIf g_ReadBtnPressCnt = 2 Then
            ' State 2 only resets the counter and restores the cell's "读取" text, so the next click
            ' starts a new sync.
            g_ReadBtnPressCnt = 0
            DataGridView1.Rows(CurrentRowNumb).Cells(CurrentColumnNumb).Value = "读取"
        End If
    End Sub

    ''' <summary>
    ''' Writes a prefix of the form "[&lt;timestamp&gt;] [&lt;elapsed&gt;]". The timestamp is 17
    ''' digits run together: a four-digit year, two digits each for month, day, hour, minute and
    ''' second, then three for milliseconds. Elapsed is the time in milliseconds since the previous
    ''' log line, padded to at least five characters. TotalMilliseconds is a Double, so it can carry
    ''' a fraction; for example, 12.5 ms gives "[ 12.5]". Any exception is swallowed.
    ''' </summary>
    Private Sub RichTextBox_AddTick()
        Dim onestr As String = ""
        Try
            onestr = "["
            Dim stamp As DateTime = Now
            onestr = onestr & String.Format("{0}{1}{2}{3}{4}{5}{6}", stamp.Year, stamp.Month.ToString.PadLeft(2, "0"), stamp.Day.ToString.PadLeft(2, "0"), _
                                            stamp.Hour.ToString.PadLeft(2, "0"), stamp.Minute.ToString.PadLeft(2, "0"), _
                                            stamp.Second.ToString.PadLeft(2, "0"), stamp.Millisecond.ToString.PadLeft(3, "0"))

            onestr = onestr & "] ["
            Dim elapsed As TimeSpan = Now - g_RichTextBoxLastTick
            onestr = onestr & elapsed.TotalMilliseconds.ToString.PadLeft(5, " ")
            onestr = onestr & "]"
            RichTextBox1.AppendText(onestr)

            ' The tick is updated after writing, so every prefix measures the gap between two
            ' consecutive log lines.
            g_RichTextBoxLastTick = Now
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' LastLength is taken after AddTick, so only the message text is coloured and the timestamp
    ''' prefix keeps the default colour. The newline is appended after the colouring, which keeps it
    ''' outside the selection. Errors are swallowed.
    ''' </summary>
    Public Sub RichTextBox_Show(ByVal str As String, ByVal cor As System.Drawing.Color)
        Try
            RichTextBox_AddTick()
            Dim LastLength As Integer
            LastLength = RichTextBox1.TextLength
            RichTextBox1.AppendText(str)
            Dim changedLength As Integer
            changedLength = RichTextBox1.TextLength - LastLength
            RichTextBox1.Select(LastLength, changedLength)
            RichTextBox1.SelectionColor = cor
            RichTextBox1.AppendText(vbNewLine)
            RichTextBox1.ScrollToCaret()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the label, then "--", then the first len bytes of buf as two-digit hex, each followed
    ''' by a space. For example, bytes &amp;H0A and &amp;HFF with len 2 give "0A FF ". With len 0
    ''' only the label and "--" appear. The colour covers both the label and the bytes.
    ''' </summary>
    Public Sub RichTextBox_Show(ByVal str1 As String, ByVal buf() As Byte, ByVal len As UInt16, ByVal cor As System.Drawing.Color)
        Dim LastLength As Integer
        Dim changedLength As Integer
        Dim i As UInt16
        Dim str As String = ""

        Try
            RichTextBox_AddTick()
            LastLength = RichTextBox1.TextLength
            RichTextBox1.AppendText(str1)
            RichTextBox1.AppendText("--")

            If len > 0 Then
                For i = 0 To (len - 1)
                    str = str & Hex(buf(i)).PadLeft(2, "0")
                    str = str & " "
                Next i
            End If

            RichTextBox1.AppendText(str)

            changedLength = RichTextBox1.TextLength - LastLength
            RichTextBox1.Select(LastLength, changedLength)
            RichTextBox1.SelectionColor = cor

            RichTextBox1.AppendText(vbNewLine)
            RichTextBox1.ScrollToCaret()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reuses the ReadFlash form with Button1 hidden, so the grid shows the selected file's
    ''' contents instead of device flash.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        If Tb_HexFilePath.Text = "" Then
            MsgBox("Please select a file!")
        Else
            Dim sub_Form_ShowHexFile As New ReadFlash
            sub_Form_ShowHexFile.Button1.Visible = False
            sub_Form_ShowHexFile.Show()
            ShowHexFileData(sub_Form_ShowHexFile.DataGridView1, Tb_HexFilePath.Text)
        End If
    End Sub

    ''' <summary>
    ''' Parses Intel HEX records from the file. Checksum-valid data records are placed into 16-byte
    ''' grid rows: columns 0 to 15 hold hex text and column 16 holds printable ASCII.
    ''' </summary>
    Private Sub ShowHexFileData(ByVal showDataGridView1 As DataGridView, ByVal path As String)
        Dim i As UInt32
        Dim DataLen As UInt32
        Dim tempBuf4(3) As Byte
        Dim StartAdd As UInt16
        Dim StartAdd_Str As UInt16
        Dim recordType As Byte
        Dim HexDataStr(509) As Byte
        Dim HexDataHex(254) As Byte
        Dim check As Byte
        Dim j, k, l As UInt16
        Dim part, rowLen As UInt16
        Dim AscDataStr(519) As Byte
        Dim CheckDataHex(259) As Byte
        Dim CheckDataStr_Len As UInt16

        ' The file is read only if it fits in this 1,024,000-byte buffer. A larger file, or one
        ' that fails to open, leaves totalLen at 0, so no record is parsed.
        Dim fileBuffer(1023999) As Byte
        Dim totalLen As UInt32
        Dim ASC_Buf(15) As Byte

        showDataGridView1.Rows.Clear()

        Try
            Dim fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            If fs.Length <= fileBuffer.Length Then
                fs.Read(fileBuffer, 0, fs.Length)
                totalLen = fs.Length
            End If
            fs.Close()
        Catch ex As Exception
            MsgBox("文件读取失败，可能的原因" & vbCrLf & ex.Message)
        End Try

        For i = 0 To totalLen
            ' &H3A is ':', the start of a record. The record layout is: length (2 chars), address
            ' (4), type (2), data, checksum (2).
            If fileBuffer(i) = &H3A Then
                '找到了一个开始的头
                DataLen = StrToHex(fileBuffer(i + 1)) * 16 + StrToHex(fileBuffer(i + 2))
                If DataLen = 0 Then
                    Continue For
                End If
                Array.Copy(fileBuffer, i + 3, tempBuf4, 0, 4)
                StrToHex(StartAdd, tempBuf4)

                ' Only the second character of the type field, at offset 8, is converted.
                recordType = StrToHex(fileBuffer(i + 8))

                Array.Clear(HexDataStr, 0, 510)
                Array.Clear(HexDataHex, 0, 255)
                ' The buffers hold the largest record, 255 data bytes.
                Array.Copy(fileBuffer, i + 9, HexDataStr, 0, DataLen * 2)
                StrToHex(HexDataHex, HexDataStr, DataLen)

                ' The checksum byte follows the data at offset 9 + 2*DataLen.
                check = StrToHex(fileBuffer(i + 9 + DataLen * 2)) * 16 + StrToHex(fileBuffer(i + 10 + DataLen * 2))

                Array.Clear(AscDataStr, 0, 520)
                Array.Clear(CheckDataHex, 0, 260)
                ' The checked span runs from length through checksum: 2+4+2+2*DataLen+2
                ' characters. For DataLen 16 that is 42 characters, or 21 bytes. A record is
                ' accepted only when HexCalcCheckSum returns 0.
                CheckDataStr_Len = DataLen * 2 + 10
                Array.Copy(fileBuffer, i + 1, AscDataStr, 0, CheckDataStr_Len)
                StrToHex(CheckDataHex, AscDataStr, CheckDataStr_Len / 2)
                If HexCalcCheckSum(CheckDataHex, CheckDataStr_Len / 2) = 0 Then
                    ' Any non-zero record type ends the whole scan, so only data records that come
                    ' before it are shown.
                    If recordType Then
                        '一行数据包含了多项
                        Exit For
                    End If

                    ' Each grid row holds 16 bytes, and a record goes into the row of its start
                    ' address, a longer record on into the rows after it. Records are expected to
                    ' start on 16-byte boundaries, e.g. address &H0120 goes into row 18.
                    For part = 0 To (DataLen - 1) \ 16
                        StartAdd_Str = StartAdd / 16 + part
                        ' For example, a 20-byte record gives part 0 with 16 bytes and part 1 with
                        ' 4. Any cells past rowLen keep their earlier value or "--".
                        rowLen = Math.Min(16, DataLen - part * 16)
                        ' A row at exactly Rows.Count is appended directly. A gap is filled with
                        ' "--" rows whose headers come from row index*16. The l loop adds
                        ' StartAdd_Str - Count + 1 rows; for example, with Count 2 and a target of
                        ' 5 it adds rows 2 to 5, so the target row then exists.
                        If StartAdd_Str = showDataGridView1.Rows.Count Then
                            showDataGridView1.Rows.Add()
                            showDataGridView1.Rows(StartAdd_Str).HeaderCell.Value = Hex(StartAdd + part * 16).PadLeft(4, "0")
                            For k = 0 To 15
                                showDataGridView1.Rows(StartAdd_Str).Cells(k).Value = "--"
                            Next k
                        ElseIf StartAdd_Str > showDataGridView1.Rows.Count Then
                            For l = 0 To StartAdd_Str - showDataGridView1.Rows.Count
                                showDataGridView1.Rows.Add()
                                showDataGridView1.Rows(showDataGridView1.Rows.Count - 1).HeaderCell.Value = Hex((showDataGridView1.Rows.Count - 1) * 16).PadLeft(4, "0")
                                For k = 0 To 15
                                    showDataGridView1.Rows(showDataGridView1.Rows.Count - 1).Cells(k).Value = "--"
                                Next k
                            Next l
                        End If

                        For j = 0 To (rowLen - 1)
                            showDataGridView1.Rows(StartAdd_Str).Cells(j).Value = Hex(HexDataHex(part * 16 + j)).PadLeft(2, "0")
                        Next j

                        ' Bytes outside 32..126 are replaced with 46 ('.') so that the ASCII
                        ' column stays printable.
                        Array.Copy(HexDataHex, part * 16, ASC_Buf, 0, rowLen)
                        For j = 0 To (rowLen - 1)
                            If ((ASC_Buf(j) < 32) Or (ASC_Buf(j) > 126)) Then
                                ASC_Buf(j) = 46
                            End If
                        Next j
                        showDataGridView1.Rows(StartAdd_Str).Cells(16).Value = Encoding.ASCII.GetString(ASC_Buf, 0, rowLen)
                    Next part

                Else
                    ' A bad checksum shows a message for that record only, and the scan continues
                    ' with the next ':'.
                    MsgBox("文件的校验和不对")
                End If
            End If
        Next

    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        ' Val yields 0 for text that is not numeric, and that 0 becomes the search timeout.
        SEARCH_TIMEROUT = Val(TextBox1.Text)
    End Sub

    Private Sub Cbo_BusType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cbo_BusType.SelectedIndexChanged
        UpdateDevType()
    End Sub

    Private Sub TextBox2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged
        g_UpgradeTimerout = Val(TextBox2.Text)
    End Sub

    Private Sub NumericUpDown3_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown3.ValueChanged
        ' The retry count is used by the state-1 search in ShowReadFlash.
        g_maxRetry = NumericUpDown3.Value
    End Sub

    Private Sub Btn_Help_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sub_Form_help As New Help

        sub_Form_help.ShowDialog()
    End Sub

    ''' <summary>
    ''' After a successful load this shows the start offset, the end address and their difference as
    ''' the length. The checksum covers g_LoaderDataBuffer up to g_LoaderEndAddr. It is printed with
    ''' checksum(3) first, so the most significant byte comes first.
    ''' </summary>
    Private Sub btn_Reload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Reload.Click
        Dim loaded As Boolean
        Dim checksum(3) As Byte
        Dim str1 As String = ""
        Dim tmpFileLen As UInt32
        loaded = LoadDataFromFile(Me.Tb_HexFilePath.Text)

        If loaded = True Then
            tmpFileLen = g_LoaderEndAddr - g_HexStartAdd_For_C1
            MsgBox("Hex 装载成功！" & vbCrLf & "起始偏移地址 ：" & CStr(g_HexStartAdd_For_C1) & vbCrLf & "    结束地址 ：" & CStr(g_LoaderEndAddr) & vbCrLf & "    文件长度 ：" & CStr(tmpFileLen) & vbCrLf)
            CalcCheckSum(g_LoaderDataBuffer, g_LoaderEndAddr, checksum)
            str1 = HexByte2Str(checksum(3))
            str1 = str1 & " " & HexByte2Str(checksum(2))
            str1 = str1 & " " & HexByte2Str(checksum(1))
            str1 = str1 & " " & HexByte2Str(checksum(0))

            lab_HexLastModifyDate.Text = System.IO.File.GetLastWriteTime(Me.Tb_HexFilePath.Text)
            lab_HexDataLenght.Text = Format(tmpFileLen, "###,###") & " Bytes"
            lab_HexDataCks.Text = str1
            Me.Text = "Norrerex Nano485 Loader(" & Application.ProductVersion & ")" & " - " & Me.Tb_HexFilePath.Text
        Else
            lab_HexDataLenght.Text = ""
            lab_HexDataCks.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Pads to two digits; for example, &amp;H0A gives "0A" and &amp;HFF gives "FF".
    ''' </summary>
    Private Function HexByte2Str(ByVal hexByte As Byte) As String
        If hexByte < &H10 Then
            Return "0" & Hex(hexByte)
        Else
            Return Hex(hexByte)
        End If
    End Function


    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    Private Sub RichTextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RichTextBox1.TextChanged
        ' Once the log reaches 65535 characters it is cleared entirely rather than trimmed, so all
        ' earlier lines are lost.
        If Me.RichTextBox1.TextLength < 65535 Then
            Exit Sub
        End If
        Me.RichTextBox1.Clear()
    End Sub

    ''' <summary>
    ''' Settings are written back so the next start restores the port, file path, address range,
    ''' timeouts, baud, protocol mode, bus type and window height.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        g_SearchStart = False
        g_UpgradeFlag = False
        g_ReadBtnPressCnt = 0
        g_ReadEepBtnPressCnt = 0
        ' The flags are cleared before the port is closed, so the search, upgrade and read loops end.
        If Port.IsOpen = True Then
            Port.Close()
        End If

        ' Save the settings
        My.Settings.chk_UpgradeAllSelect = Chk_UpgradeAllSel.Checked

        My.Settings.CommPortNumber = Cbo_Port.Text
        My.Settings.CustomeProtocol_JumpToBootloader = tb_CustomeProtocol_JumpToBl.Text
        My.Settings.CustomeProtocol_Serach = tb_CustomeProtocol_Serach.Text
        My.Settings.HexFilePatch = Tb_HexFilePath.Text
        My.Settings.SerachAddStart = num_AddrStart.Value
        My.Settings.SerachAddEnd = num_AddrEnd.Value
        My.Settings.SerachTimeout = TextBox1.Text
        My.Settings.UpgradeTimeout = TextBox2.Text
        My.Settings.BootloaderTimeout = Tb_Timeout.Text
        My.Settings.CommBaudRate = Cbo_Baud.Text
        My.Settings.Opt_ProtocolMode = Opt_ProtocolMode
        My.Settings.BusType = Cbo_BusType.Text
        My.Settings.Windows_High = Me.Height
        My.Settings.Save()
    End Sub

    Private Sub opt_ProtocolHexMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opt_ProtocolHexMode.CheckedChanged
        ' The handler runs on every change of the option's state and sets the mode to HEX_MODE
        ' each time.
        Opt_ProtocolMode = OPT_PROTOCOL_MODE.HEX_MODE
    End Sub


    Private Sub opt_ProtocolTextMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opt_ProtocolTextMode.CheckedChanged
        ' Likewise, every change of this option's state sets TEXT_MODE.
        Opt_ProtocolMode = OPT_PROTOCOL_MODE.TEXT_MODE
    End Sub


    Private Sub Chk_BackupUpgrade_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Chk_BackupUpgrade.CheckedChanged
        ' Backup upgrade and logic file exclude each other: checking one disables the other. Both
        ' handlers clear the file path, so a file must be chosen again.
        If Chk_BackupUpgrade.Checked = True Then
            Chk_LogicFile.Enabled = False
        Else
            Chk_LogicFile.Enabled = True
        End If
        Tb_HexFilePath.Text = Nothing
    End Sub

    Private Sub Chk_LogicFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Chk_LogicFile.CheckedChanged
        If Chk_LogicFile.Checked = True Then
            Chk_BackupUpgrade.Enabled = False
        Else
            Chk_BackupUpgrade.Enabled = True
        End If
        Tb_HexFilePath.Text = Nothing
    End Sub

    ''' <summary>
    ''' Parses the fixed byte text below into bytes and passes them to CalcCRC16 together with a
    ''' 4097-byte output buffer and a length variable.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim sample As String

        sample = "0C 21 00 00 DE 32 00 00 CE 32 00 00 84 21 00 00 " & _
        "D6 32 00 00 94 32 00 00 84 21 00 00 C6 32 00 00" & _
        " BE 32 00 00 84 21 00 00 84 21 00 00 84 21 00 00" & _
        " 84 21 00 00 84 21 00 00 84 21 00 00 84 21 00 00" & _
        " B6 32 00 00 AE 32 00 00 A6 32 00 00 9E 32 00 00" & _
        " 84 21 00 00 84 21 00 00 84 21 00 00 84 21 00 00" & _
        " 84 21 00 00 84 21 00 00 84 21 00 00 84 21 00 00" & _
        " 84 21 00 00 84 21 00 00 84 21 00 00 96 32 00 00" & _
        " 64 41 00 00 68 29 00 00 60 2A 00 00 C8 2A 00 00" & _
        " 30 2B 00 00 84 21 00 00 D8 2C 00 00 78 30 00 00" & _
        " A8 30 00 00 0C 2D 00 00 84 21 00 00 84 21 00 00" & _
        " 8C 2D 00 00 FC 2D 00 00 50 2E 00 00 B8 2E 00 00" & _
        " 84 21 00 00 EE 32 00 00 84 21 00 00 0C 2F 00 00" & _
        " F4 2F 00 00 D8 30 00 00 20 31 00 00 7C 31 00 00" & _
        " E6 32 00 00 5C 36 00 00 DC 31 00 00 84 21 00 00" & _
        " 10 32 00 00 4C 32 00 00 84 21 00 00 84 21 00 00" & _
        " 05 00 AA 55 00 00 00 00 00 00 00 00 00 30 00 31" & _
        " 00 32 00 33 00 34 00 35 00 36 00 37 5B 10 02 C0" & _
        " 21 64 00 C0 22 60 A8 3A 02 C0 20 64 38 10 00 32" & _
        " 40 B1 F8 10 9F 6F CF 5F 04 33 8D 5F 00 35 03 24" & _
        " A0 B4 18 65 FD 0B 14 10 C1 7B 03 6C 03 6C 8F EA" & _
        " 13 00 13 10 00 78 03 6C 03 6C 03 6C 03 6C 03 6C" & _
        " 90 10 43 6D A0 B4 00 C0 21 60 2F 10 01 C0 2B 64" & _
        " 2E 10 00 30 20 B0 2E 10 01 C0 2B 64 2D 10 00 30" & _
        " 20 B0 FA 07 F9 07 00 00 00 20 00 00 90 EF 00 E0" & _
        " F8 0F 00 20 D8 22 00 00 60 21 00 00 3C 33 00 00" & _
        " 00 30 00 20 FF FF 00 00 FF 0F 00 00 EE EE 00 00" & _
        " EE 0E 00 00 21 14 20 B8 7F 6C 40 60 20 81 21 41" & _
        " C4 63 20 98 01 14 3C 78 C3 14 44 74 40 3A 1F 0C" & _
        " 43 6D 03 6D 03 36 18 69 40 3C 1A 0C 20 A5 00 2A" & _
        " 40 3A 15 0C 00 25 17 6D 03 36 18 69 40 3C 10 0C" & _
        " 20 A5 00 2A 40 3A 0B 0C 00 25 17 6D 03 36 18 69 "
        Dim HexData1 As List(Of Byte)
        HexData1 = StrToHexData(sample)
        Dim sampleData() As Byte = HexData1.ToArray()
        Dim crc16Buf(4096) As Byte
        Dim crc16Len As UInt32
        CalcCRC16(sampleData, sampleData.Length, crc16Buf, crc16Len)
    End Sub

    ''' <summary>
    ''' Tokens must be separated by single spaces and have at least two characters, and only the
    ''' first two characters of each are used. For example, "DE" gives 13*16+14 = 222.
    ''' </summary>
    Function StrToHexData(ByVal hexString As String) As List(Of Byte)
        Dim bytes As New List(Of Byte)
        Dim tokens() As String = hexString.Trim.Split(" ")
        Dim value As Integer
        value = 0
        For Each token As String In tokens
            token = token.Trim
            ' token(0) is a Char and is converted implicitly to the String parameter of
            ' HexStrToInt.
            value = HexStrToInt(token(0)) * 16 + HexStrToInt(token(1))
            bytes.Add(value)
        Next

        Return bytes
    End Function

    ''' <summary>
    ''' Decimal digits go through TryParse, and A to F match regardless of case. Any other input
    ''' returns 0 instead of raising an error.
    ''' </summary>
    Function HexStrToInt(ByVal onestr As String) As Integer
        Dim tmpi As Integer = 0

        If Int32.TryParse(onestr, tmpi) Then
            Return tmpi
        Else
            Select Case onestr.Trim.ToUpper
                Case "A"
                    Return 10
                Case "B"
                    Return 11
                Case "C"
                    Return 12
                Case "D"
                    Return 13
                Case "E"
                    Return 14
                Case "F"
                    Return 15
                Case Else
                    Return 0
            End Select
        End If

    End Function

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Dispose runs even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
