' Restores saved settings into the form, finds devices on the serial bus and builds the command
' packets for the device loader. Form1_Load fills the controls, then UpdateDevType sets the device
' type and the data length per packet. JudgeGroupAddr sets the addressing mode and g_ParamOffset,
' and it must run before any packet is built. EraseFlashCmd and WriteFlashCmd put their parameters
' at g_ParamOffset in the shared g_SendBuffer. FillSendBuf then writes the header, the address or
' group bitmap, the sequence number and the checksum, and WriteToDevice sends the packet.
' SearchDevice, ReadFlash and ReadEeprom run on the UI thread and stop when a flag or press
' counter changes while Application.DoEvents runs.
Imports System.IO.Ports

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '控件显示的数据格式
    '0,16进制
    '1,文本格式
    Public Opt_ProtocolMode As Integer = OPT_PROTOCOL_MODE.TEXT_MODE
    ''' <summary>
    ''' Declared without a type, so it holds an Object. UpdateDevType raises it to 2000 only for
    ''' NANO 485, and no case shown sets it back to 1000.
    ''' </summary>
    Public Property ERASE_CMD_TIMEROUT = 1000
    'Declare the RichTextBox Color used In Form
    Private COLOR_ERROR As Color = Color.Red
    Private COLOR_NORMAL As Color = Color.Blue
    Private COLOR_MESSAGE As Color = Color.Black
    '硬件接口模块提供的数据存储区
    Private g_SendBuffer(LOADER_PKT_LEN - 1) As Byte
    ''' <summary>
    ''' Also read by ReadFlash and ReadEeprom, which pass it to ShowFlashData after each read
    ''' command.
    ''' </summary>
    Private g_RecvBuffer(LOADER_PKT_LEN - 1) As Byte
    ''' <summary>
    ''' First address that CalcCRC16 covers with its CRC blocks.
    ''' </summary>
    Private g_HexStartAdd_For_C1 As UInt32 = 0
    ''' <summary>
    ''' Data bytes per write packet. UpdateDevType sets it to 128, or to g_PELRETIACxPackageLen for
    ''' PELRETIA_C1.
    ''' </summary>
    Private g_Download_DataLenght_Pre_Package As UInt16 = 128
    ''' <summary>
    ''' WriteFlashCmd recomputes this before each write as the data length plus the address bytes.
    ''' The start value 130 is 128 + 2.
    ''' </summary>
    Private g_Download_ParamLenght_Pre_Package As UInt16 = 130

    ''' <summary>
    ''' The search run flag. Btn_Search_Click sets it and clears it. SearchDevice loops while it is
    ''' True, so a second click clears it and ends the loop after the current address.
    ''' </summary>
    Private g_SearchStart As Boolean = False
    '群升级标示
    Private g_GroupAddrFlag As Boolean = False
    ''' <summary>
    ''' Sequence number in the low 6 bits of the SN byte. FillSendBuf advances it after each packet
    ''' and wraps it from 63 to 0.
    ''' </summary>
    Private g_SendSn As Byte = 1
    '升级标志
    Private g_UpgradeFlag As Boolean = False
    '升级/停止 按键按下次数
    Private g_UpgradeBtnPressCnt As Byte = 0
    '设备类型
    Private g_DevType As DEV_TYPE = DEV_TYPE.NANO_485
    ''' <summary>
    ''' 0x800 = 2048 bytes. This is both the data length per packet and the CRC block size for
    ''' PELRETIA_C1.
    ''' </summary>
    Private g_PELRETIACxPackageLen As UInt32 = &H800
    Private g_PELRETIACxBackupAppOffsetAddr As UInt32 = &H40000

    '搜索次数
    Private g_SearchCount As Int32 = 0
    '选中次数
    Private g_SelectCount As Int32 = 0 'Number of seleted item for upgrade
    '成功次数
    Private g_SuccessCount As Int32 = 0
    '失败次数
    Private g_FailCount As Int32 = 0

    Private g_LoaderHexFile As HexFile
    '数据buffer
    Private g_LoaderHexFileBuffer(LOADER_FILE_SIZE_MAX - 1) As Byte
    Private g_LoaderHexFileLen As UInt32
    Private g_LoaderDataBuffer(LOADER_DATA_SIZE_MAX - 1) As Byte
    Private g_LoaderDataBufferLen As UInt32

    '表明读取按钮现在是第几个按下。
    Private g_ReadBtnPressCnt As Integer = 0  'When Read start action press button "read", cnt++
    ''' <summary>
    ''' Like g_ReadBtnPressCnt, but for ReadEeprom. Reading goes on only while it equals 2, and any
    ''' other value stops the read after the current 128-byte block.
    ''' </summary>
    Private g_ReadEepBtnPressCnt As Integer = 0

    Private g_SN_CustomProtocol As Integer = 0
    Private g_CustomProtocolPacketLen As Integer = 0

    Private g_RcvedPackageLen As Integer = 0

    Private g_UpgradeRetryCnt As Integer = 0
    Private g_UpgradeMaxRetry As Integer = 5

    Private g_RcvedString As String = ""

    '通信同步标示
    Private g_SyncFlag As Boolean = False

    ''' <summary>
    ''' InitializeComponent must run here so the controls exist before Form1_Load writes settings
    ''' into them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Maps the bus-type text to a device type and a data length per packet. Unknown text is
    ''' replaced with NANO 485.
    ''' </summary>
    Private Sub UpdateDevType()
        Select Case Cbo_BusType.Text
            Case "NANO 485"
                g_DevType = DEV_TYPE.NANO_485
                g_Download_DataLenght_Pre_Package = 128
                ERASE_CMD_TIMEROUT = 2000
            Case "PB 485"
                g_DevType = DEV_TYPE.PB_485
                g_Download_DataLenght_Pre_Package = 128
            ' Both names choose the PELRETIA_C1 path, so writes use 2048-byte data packets.
            Case "PELRETIA_C1", "CH592"
                g_DevType = DEV_TYPE.PELRETIA_C1
                g_Download_DataLenght_Pre_Package = g_PELRETIACxPackageLen
            ' This branch keeps the current packet length and erase timeout and changes only the
            ' type and the combo text.
            Case Else
                Cbo_BusType.Text = "NANO 485"
                g_DevType = DEV_TYPE.NANO_485
        End Select
    End Sub

    ''' <summary>
    ''' The order matters. The port list is filled before the saved port text is applied. The
    ''' timeout text boxes are filled before they are parsed into SEARCH_TIMEROUT and the others.
    ''' The device type is set before anything else depends on it.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        AddCboPort()

        My.Settings.Reload()
        Cbo_Port.Text = My.Settings.CommPortNumber
        tb_CustomeProtocol_JumpToBl.Text = My.Settings.CustomeProtocol_JumpToBootloader
        tb_CustomeProtocol_Serach.Text = My.Settings.CustomeProtocol_Serach
        Tb_HexFilePath.Text = Nothing    'don't reload hex file path, default hex file is old software version
        num_AddrStart.Value = My.Settings.SerachAddStart
        num_AddrEnd.Value = My.Settings.SerachAddEnd
        Cbo_BusType.Text = My.Settings.BusType

        Me.Height = My.Settings.Windows_High
        ' A saved timeout of zero or less leaves the text box at its designer value.
        If My.Settings.SerachTimeout > 0 Then
            TextBox1.Text = My.Settings.SerachTimeout
        End If
        If My.Settings.UpgradeTimeout > 0 Then
            TextBox2.Text = My.Settings.UpgradeTimeout
        End If

        If My.Settings.BootloaderTimeout > 0 Then
            Tb_Timeout.Text = My.Settings.BootloaderTimeout
        End If
        If My.Settings.CommBaudRate > 0 Then
            Cbo_Baud.Text = My.Settings.CommBaudRate
        End If
        Chk_UpgradeAllSel.Checked = CBool(My.Settings.chk_UpgradeAllSelect)

        Opt_ProtocolMode = CInt(My.Settings.Opt_ProtocolMode)

        ' Only the two known modes tick a radio button. Any other saved value leaves both buttons
        ' at their designer state.
        If Opt_ProtocolMode = OPT_PROTOCOL_MODE.HEX_MODE Then
            opt_ProtocolHexMode.Checked = True
        End If
        If Opt_ProtocolMode = OPT_PROTOCOL_MODE.TEXT_MODE Then
            opt_ProtocolTextMode.Checked = True
        End If
        Cbo_ProType.Text = "Customize Protocol"

        ' Gets the log box so bus messages can be written to it.
        g_PelretiaBus = New PelretiaBus(RichTextBox1)

        UpdateCountInfo()
        UpdateDevType()
        ' Val reads leading digits, so "500ms" gives 500 and non-numeric text gives 0. CUShort
        ' throws OverflowException for a value outside 0..65535.
        SEARCH_TIMEROUT = CUShort(Val(TextBox1.Text))
        g_UpgradeTimerout = CUShort(Val(TextBox2.Text))
        g_maxRetry = CUShort(NumericUpDown3.Value)

        ' Runs btn_Reload's handler synchronously, before the title is built from Tb_HexFilePath.
        btn_Reload.PerformClick()
        Me.Text = "Norrerex Nano485 Loader(" + Application.ProductVersion + ") - " + Tb_HexFilePath.Text

        ' Setting Parent to Nothing removes the pages from their tab control, which hides them.
        TabPage2.Parent = Nothing
        TabPage3.Parent = Nothing
    End Sub

    ''' <summary>
    ''' When no port exists, the combo keeps its current items and selection. Otherwise the first
    ''' port is selected, which the saved port at load may then override.
    ''' </summary>
    Private Sub AddCboPort()
        Dim portNames As String()
        portNames = SerialPort.GetPortNames()
        If portNames.Length <> 0 Then
            Cbo_Port.Items.Clear()
            Cbo_Port.Items.AddRange(portNames)
            Cbo_Port.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The two checkboxes are kept opposite. Setting the other box raises its handler, which writes
    ''' back the value this box already has, so no further CheckedChanged fires and the loop stops.
    ''' </summary>
    Private Sub Chk_OneAddEn_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chk_OneAddEn.CheckedChanged
        If chk_OneAddEn.Checked = True Then
            chk_GroupAddEn.Checked = False
        Else
            chk_GroupAddEn.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Search is disabled in group mode because SearchDevice addresses one device at a time.
    ''' </summary>
    Private Sub Chk_GroupAddEn_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chk_GroupAddEn.CheckedChanged
        If chk_GroupAddEn.Checked = True Then
            chk_OneAddEn.Checked = False
            Btn_Search.Enabled = False
        Else
            chk_OneAddEn.Checked = True
            Btn_Search.Enabled = True
        End If
    End Sub

    Private Sub Chk_AllSelect_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chk_AllSelect.CheckedChanged
        SetGroupAddCheckBoxAll(chk_AllSelect.Checked)
    End Sub

    ''' <summary>
    ''' Packs the 32 group checkboxes into 4 bytes, where bit n of byte k is the checkbox at index
    ''' k*8+n. For example, CheckBox1 and CheckBox10 give byte0 = 0x01 and byte1 = 0x02. groupAdd
    ''' needs at least 4 elements.
    ''' </summary>
    Private Sub GetGroupAddr(ByRef groupAdd As Byte())
        Dim bitShift As Byte
        Dim byteLoop As Byte

        Array.Clear(groupAdd, 0, 4)
        For byteLoop = 0 To 3
            For bitShift = 0 To 7
                If GetGroupAddrCheckBox(CByte(byteLoop * 8 + bitShift)) Then
                    ' 2 ^ bitShift is a Double that is converted back to Byte. Each bit is added
                    ' at most once, so a byte reaches at most 255.
                    groupAdd(byteLoop) += 2 ^ bitShift
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Index 0..31 maps to CheckBox1..CheckBox32. Any other index matches no case and changes
    ''' nothing.
    ''' </summary>
    Private Sub SetGroupAddrCheckBox(index As Byte, isEn As Boolean)
        Select Case index
            Case 0
                CheckBox1.Checked = isEn
            Case 1
                CheckBox2.Checked = isEn
            Case 2
                CheckBox3.Checked = isEn
            Case 3
                CheckBox4.Checked = isEn
            Case 4
                CheckBox5.Checked = isEn
            Case 5
                CheckBox6.Checked = isEn
            Case 6
                CheckBox7.Checked = isEn
            Case 7
                CheckBox8.Checked = isEn
            Case 8
                CheckBox9.Checked = isEn
            Case 9
                CheckBox10.Checked = isEn
            Case 10
                CheckBox11.Checked = isEn
            Case 11
                CheckBox12.Checked = isEn
            Case 12
                CheckBox13.Checked = isEn
            Case 13
                CheckBox14.Checked = isEn
            Case 14
                CheckBox15.Checked = isEn
            Case 15
                CheckBox16.Checked = isEn
            Case 16
                CheckBox17.Checked = isEn
            Case 17
                CheckBox18.Checked = isEn
            Case 18
                CheckBox19.Checked = isEn
            Case 19
                CheckBox20.Checked = isEn
            Case 20
                CheckBox21.Checked = isEn
            Case 21
                CheckBox22.Checked = isEn
            Case 22
                CheckBox23.Checked = isEn
            Case 23
                CheckBox24.Checked = isEn
            Case 24
                CheckBox25.Checked = isEn
            Case 25
                CheckBox26.Checked = isEn
            Case 26
                CheckBox27.Checked = isEn
            Case 27
                CheckBox28.Checked = isEn
            Case 28
                CheckBox29.Checked = isEn
            Case 29
                CheckBox30.Checked = isEn
            Case 30
                CheckBox31.Checked = isEn
            Case 31
                CheckBox32.Checked = isEn
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same index mapping as SetGroupAddrCheckBox. An index outside 0..31 reads as
    ''' unchecked.
    ''' </summary>
    Private Function GetGroupAddrCheckBox(index As Byte) As Boolean
        Select Case index
            Case 0
                Return CheckBox1.Checked
            Case 1
                Return CheckBox2.Checked
            Case 2
                Return CheckBox3.Checked
            Case 3
                Return CheckBox4.Checked
            Case 4
                Return CheckBox5.Checked
            Case 5
                Return CheckBox6.Checked
            Case 6
                Return CheckBox7.Checked
            Case 7
                Return CheckBox8.Checked
            Case 8
                Return CheckBox9.Checked
            Case 9
                Return CheckBox10.Checked
            Case 10
                Return CheckBox11.Checked
            Case 11
                Return CheckBox12.Checked
            Case 12
                Return CheckBox13.Checked
            Case 13
                Return CheckBox14.Checked
            Case 14
                Return CheckBox15.Checked
            Case 15
                Return CheckBox16.Checked
            Case 16
                Return CheckBox17.Checked
            Case 17
                Return CheckBox18.Checked
            Case 18
                Return CheckBox19.Checked
            Case 19
                Return CheckBox20.Checked
            Case 20
                Return CheckBox21.Checked
            Case 21
                Return CheckBox22.Checked
            Case 22
                Return CheckBox23.Checked
            Case 23
                Return CheckBox24.Checked
            Case 24
                Return CheckBox25.Checked
            Case 25
                Return CheckBox26.Checked
            Case 26
                Return CheckBox27.Checked
            Case 27
                Return CheckBox28.Checked
            Case 28
                Return CheckBox29.Checked
            Case 29
                Return CheckBox30.Checked
            Case 30
                Return CheckBox31.Checked
            Case 31
                Return CheckBox32.Checked
        End Select
        Return False
    End Function

    Private Sub SetGroupAddCheckBoxAll(isEn As Boolean)
        Dim index As Byte

        For index = 0 To 31
            SetGroupAddrCheckBox(index, isEn)
        Next
    End Sub

    ''' <summary>
    ''' Lists the ports again each time the list opens, so ports plugged in after load appear.
    ''' </summary>
    Private Sub Cbo_Port_DropDown(sender As Object, e As System.EventArgs) Handles Cbo_Port.DropDown
        Dim portNames As String()
        portNames = SerialPort.GetPortNames()
        Cbo_Port.Items.Clear()
        Cbo_Port.Items.AddRange(portNames)
    End Sub

    ''' <summary>
    ''' Locked during a search so the address range and mode stay as SearchDevice read them.
    ''' </summary>
    Private Sub SetAddrControl(isEn As Boolean)
        chk_OneAddEn.Enabled = isEn
        chk_GroupAddEn.Enabled = isEn
        num_AddrStart.Enabled = isEn
        num_AddrEnd.Enabled = isEn
    End Sub

    ''' <summary>
    ''' One button both starts and stops a search. SearchDevice runs on the UI thread, and the
    ''' DoEvents in SetStatus lets a Stop click re-enter this handler. That re-entry takes the Else
    ''' branch, and the outer call then restores the controls.
    ''' </summary>
    Private Sub Btn_Search_Click(sender As Object, e As System.EventArgs) Handles Btn_Search.Click
        If g_SearchStart = False Then
            RichTextBox1.Clear()
            g_SearchStart = True
            Btn_Upgrade.Enabled = False
            Btn_Search.Text = "Stop"
            SetAddrControl(False)
            SearchDevice()
            SetAddrControl(True)
            Btn_Search.Text = "Serach"
            Btn_Upgrade.Enabled = True

            g_SearchStart = False
        Else
            ' Only clears the flag. The running SearchDevice sees it at its next loop test.
            g_SearchStart = False
        End If
    End Sub

    ''' <summary>
    ''' PELRETIA_C1 always takes a single address: its parameters start at 6, where a group bitmap
    ''' would lie.
    ''' </summary>
    Private Sub JudgeGroupAddr()
        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            g_GroupAddrFlag = False
            g_ParamOffset = 6
            Return
        End If
        ' In group mode the parameters start 3 bytes later, because a 4-byte bitmap replaces the
        ' 1-byte address.
        If chk_OneAddEn.Checked = True Then
            g_GroupAddrFlag = False
            g_ParamOffset = 5
        Else
            g_GroupAddrFlag = True
            g_ParamOffset = 8
        End If
    End Sub

    ''' <summary>
    ''' DoEvents repaints the label and handles pending input, which is also how button clicks reach
    ''' their handlers during long loops.
    ''' </summary>
    Public Sub SetStatus(ByVal conStatus As ToolStripStatusLabel, ByVal status As String, ByVal clr As Color)
        conStatus.Text = status
        conStatus.ForeColor = clr
        Application.DoEvents()
    End Sub

    Public Sub SetStatus(status As String, clr As Color)
        tssl_Status.Text = status
        tssl_Status.ForeColor = clr
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Cycles from the start address to the end address and wraps back to the start until the flag
    ''' is cleared. A pass never ends the search by itself. A device found again at an address
    ''' already in the grid is skipped, so each address appears at most once.
    ''' </summary>
    Private Sub SearchDevice()
        Dim rowIndex As Integer = 0
        Dim devAddr As Integer = 0
        Dim searchResult As Boolean = False
        Dim addressStart, addressEnd As Decimal
        Dim isDevFound As Boolean = False
        Dim devID As String = ""
        Dim runType As String = ""
        Dim devModel As String = ""

        Dim row As ROW_ITEM_INFO = New ROW_ITEM_INFO()

        ' Checked before anything is reset, so a closed port leaves the grid and the counters
        ' unchanged.
        If Port.IsOpen = False Then
            MsgBox("Please Open Com Port!")
            Return
        End If

        ' The grid and all four counters start empty, so the counts cover this search only.
        DataGridView1.Rows.Clear()
        addressStart = num_AddrStart.Value
        addressEnd = num_AddrEnd.Value

        g_SearchCount = 0
        g_SelectCount = 0
        g_SuccessCount = 0
        g_FailCount = 0

        ' Sets g_ParamOffset and the group flag for the chosen device type and mode before the
        ' first command is built.
        JudgeGroupAddr()
        devAddr = CInt(addressStart)
        While g_SearchStart = True
            ' Checked again on each pass because the port can close while DoEvents runs.
            If Port.IsOpen = False Then
                MsgBox("Please Open Com Port!")
                Return
            End If
            RichTextBox_Show("Serach by DevAdd：" & CStr(devAddr), Color.Black)
            SetStatus("Serach by DevAdd：" & CStr(devAddr), Color.Black)
            ' The bootloader search runs at a fixed baud first: 2400, or 512000 for PELRETIA_C1. If
            ' nothing answers, the application search is tried at the baud chosen in the combo
            ' box. The chosen baud is always restored afterwards.
            If g_DevType <> DEV_TYPE.PELRETIA_C1 Then
                SetPortBaud(2400)
            Else
                SetPortBaud(HANDSHAKE_BAUD)
            End If
            searchResult = SearchDeviceCmd(CByte(devAddr), devID, runType, devModel, g_maxRetry, SEARCH_TIMEROUT)
            If searchResult = False Then
                ' Switches to the chosen baud before the application search.
                SetPortBaud(Val(Cbo_Baud.Text))
                Delay(1)
                searchResult = AllAppSearchDeviceCmd(CByte(devAddr), devID, runType, devModel, g_maxRetry, SEARCH_TIMEROUT)
            End If
            SetPortBaud(Val(Cbo_Baud.Text))
            If searchResult = True Then
                ' A device counts as new only when no grid row already holds its address in the
                ' COLS.ADDR cell.
                isDevFound = False
                For Each dgRow As DataGridViewRow In DataGridView1.Rows
                    If dgRow.Cells(COLS.ADDR).Value = devAddr Then
                        isDevFound = True
                        Exit For
                    End If
                Next

                If isDevFound = False Then
                    row.index = rowIndex + 1
                    ' The selection count rises only when new rows are pre-ticked for upgrade.
                    If Chk_UpgradeAllSel.Checked = True Then
                        row.upgradeCheck = True
                        g_SelectCount += 1
                    End If

                    row.address = devAddr
                    row.devModel = devModel
                    row.devId = devID
                    row.runType = runType
                    row.btnAllChip = "Read"
                    row.btnApp = "Read"
                    row.btnEEP = "Read"
                    AddItem(row)
                    rowIndex = rowIndex + 1
                    g_SearchCount += 1
                    UpdateCountInfo()
                End If
            End If
            ' With start 1 and end 3, the addresses go 1, 2, 3, 1, 2, and so on.
            devAddr = devAddr + 1
            If devAddr > addressEnd Then
                devAddr = CInt(addressStart)
            End If
            Delay(BOOT_TIMEROUT_MIN)

        End While

        ' The count shown is the number of distinct addresses found, because repeated finds were
        ' skipped.
        SetStatus("Serach completed. Total devices: " & CStr(g_SearchCount), Color.Green)

    End Sub

    Public Sub UpdateCountInfo()
        ToolStripStatusLabel1.Text = "Total Devices: " & CStr(g_SearchCount) & "    Total Selected: " & CStr(g_SelectCount) & "    Upgrade Completed: " & CStr(g_SuccessCount) & "    Upgrade Fail: " & CStr(g_FailCount)
    End Sub

    ''' <summary>
    ''' The cell order must match the COLS indices, because SearchDevice reads the address back
    ''' through COLS.ADDR, the third cell. The item is also kept in row.Tag. The function returns
    ''' True in every case.
    ''' </summary>
    Private Function AddItem(item As ROW_ITEM_INFO) As Boolean

        Dim row As New DataGridViewRow
        Dim cell As DataGridViewCell

        cell = New DataGridViewTextBoxCell
        cell.Value = item.index
        row.Cells.Add(cell)

        cell = New DataGridViewCheckBoxCell
        cell.Value = item.upgradeCheck
        row.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell
        cell.Value = item.address
        row.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell
        cell.Value = item.devModel
        row.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell
        cell.Value = item.devId
        row.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell
        cell.Value = item.runType
        row.Cells.Add(cell)

        cell = New DataGridViewTextBoxCell
        cell.Value = item.status
        row.Cells.Add(cell)

        cell = New DataGridViewButtonCell
        cell.Value = item.btnAllChip
        row.Cells.Add(cell)

        cell = New DataGridViewButtonCell
        cell.Value = item.btnApp
        row.Cells.Add(cell)

        cell = New DataGridViewButtonCell
        cell.Value = item.btnEEP
        row.Cells.Add(cell)

        row.Tag = item

        DataGridView1.Rows.Add(row)
        Return True
    End Function

    ''' <summary>
    ''' Two's complement of the byte sum, kept to 8 bits. For bytes 0x10 and 0x20 the sum is 0x30,
    ''' and (Not 0x30) + 1 masked to 255 gives 0xD0.
    ''' </summary>
    Private Function HexCalcCheckSum(ByVal buf As Byte(), len As UInt16) As UInt64
        Dim sum As Long
        Dim i As UInt16

        For i = 0 To len - 1
            sum += buf(i)
            sum = sum And 255
        Next
        sum = ((Not sum) + 1) And 255
        Return sum


    End Function

    ''' <summary>
    ''' One's complement of the 8-bit byte sum. For bytes 0x10 and 0x20 the sum is 0x30 and the
    ''' result is 0xCF. Masking at each step keeps sum within 0..510, so Int16 cannot overflow.
    ''' </summary>
    Private Function CalcCheckSum(ByVal buf As Byte(), len As UInt16) As Byte
        Dim sum As Int16 = 0
        Dim i As UInt16 = 0

        For i = 0 To len - 1
            sum += buf(i)
            sum = sum And 255
        Next
        Return (Not sum) And 255
    End Function

    ''' <summary>
    ''' One CRC is made per block of 0x800 bytes for PELRETIA_C1 and 0x200 bytes otherwise, starting at
    ''' g_HexStartAdd_For_C1. Each CRC is stored big-endian. len is an end address: from 0 to 0x1000
    ''' with 0x200 blocks gives 8 CRCs, 16 bytes. outBuf needs 2 bytes per block.
    ''' </summary>
    Private Sub CalcCRC16(buf As Byte(), len As UInt32, ByRef outBuf As Byte(), ByRef outLen As UInt16)
        Dim addr As UInt32 = g_HexStartAdd_For_C1
        Dim crc As UInt16 = 0
        Dim crcBufIndex As UInt16 = 0
        Dim returnStr As String = ""
        ' Do...Loop While runs at least once, so at least one CRC is produced even when len is not
        ' above the start address.
        Do
            If g_DevType = DEV_TYPE.PELRETIA_C1 Then
                crc = CRC16.NetCRC16(buf, addr, &H800, returnStr)

                ' High byte first, then low byte.
                outBuf(crcBufIndex) = CByte(crc \ 256)
                crcBufIndex += 1
                outBuf(crcBufIndex) = CByte(crc Mod 256)
                crcBufIndex += 1
                addr += &H800
            Else
                crc = CRC16.NetCRC16(buf, addr, &H200, returnStr)

                outBuf(crcBufIndex) = CByte(crc \ 256)
                crcBufIndex += 1
                outBuf(crcBufIndex) = CByte(crc Mod 256)
                crcBufIndex += 1
                addr += &H200
            End If
        Loop While addr < len
        outLen = crcBufIndex
        RichTextBox_Show("CRC", outBuf, outLen, COLOR_ERROR)
    End Sub

    ''' <summary>
    ''' 32-bit sum over whole 128-byte blocks, so len is rounded up to a multiple of 128. A len of
    ''' 200 sums bytes 0..255, so buf must hold that many bytes. The result is written big-endian
    ''' into resultBuf(0..3).
    ''' </summary>
    Private Sub CalcCheckSum(buf As Byte(), len As UInt32, ByRef resultBuf As Byte())
        Dim sum As Int64 = 0
        Dim addr As UInt32 = 0
        Dim index As UInt16 = 0

        Do
            index = 0
            Do
                sum += buf(addr + index)
                ' Keeps the sum to 32 bits so it wraps like an unsigned 32-bit total.
                sum = sum And &HFFFFFFFF
                index += 1
            Loop While index <= 127
            addr = 128 + addr
        Loop While addr < len
        ' \ binds tighter than And, so each byte is (sum \ divisor) And 255. A sum of 0x01020304
        ' gives 01 02 03 04.
        resultBuf(0) = sum \ &H1000000 And 255
        resultBuf(1) = sum \ 65536 And 255
        resultBuf(2) = sum \ 256 And 255
        resultBuf(3) = sum And 255
    End Sub

    ''' <summary>
    ''' The caller must put the parameters at g_ParamOffset first. This then fills the header, puts
    ''' the address or bitmap at PARAM and sets the length to g_ParamOffset + paramLen. The checksum
    ''' covers that whole length with its own field zeroed first, so an earlier value never enters
    ''' the sum.
    ''' </summary>
    Private Sub FillSendBuf(ByRef sendBuf As Byte(), cmd As Byte, paramLen As UInt16, Optional address As Integer = 0)
        Dim groupAddr As Byte() = New Byte(3) {}
        Dim sendLen As UInt16 = 0
        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            sendBuf(FMT_C1.CMD) = cmd
            ' A 16-bit length split high then low. For example, 6 + 2051 = 2057 = 0x809 gives
            ' LEN_H 0x08 and LEN_L 0x09.
            sendBuf(FMT_C1.LEN_H) = CByte((g_ParamOffset + paramLen) \ 256)
            sendBuf(FMT_C1.LEN_L) = CByte((g_ParamOffset + paramLen) Mod 256)
            sendBuf(FMT_C1.CHECK_SUM) = &H0
            sendBuf(FMT_C1.SN) = CByte(g_SendSn And 63)

            If g_GroupAddrFlag Then
                ' Bit 7 of SN marks a group packet. The sequence is masked to 6 bits, so it never
                ' reaches bit 7.
                sendBuf(FMT_C1.SN) = sendBuf(FMT_C1.SN) Or &H80
                GetGroupAddr(groupAddr)
                Array.Copy(groupAddr, 0, sendBuf, FMT_C1.PARAM, 4)
            Else
                sendBuf(FMT_C1.PARAM) = CByte(address)
            End If

            sendLen = CUShort(sendBuf(FMT_C1.LEN_H) * 256 + sendBuf(FMT_C1.LEN_L))
            sendBuf(FMT_C1.CHECK_SUM) = CalcCheckSum(sendBuf, sendLen)
        Else
            sendBuf(FMT.CMD) = cmd
            ' A single length byte, so g_ParamOffset + paramLen must stay at or below 255 or CByte
            ' throws. For example, 5 + 130 = 135.
            sendBuf(FMT.LEN) = CByte(g_ParamOffset + paramLen)
            sendBuf(FMT.CHECK_SUM) = &H0
            sendBuf(FMT.SN) = CByte(g_SendSn And 63)

            If g_GroupAddrFlag Then
                sendBuf(FMT.SN) = sendBuf(FMT.SN) Or &H80
                GetGroupAddr(groupAddr)
                Array.Copy(groupAddr, 0, sendBuf, FMT.PARAM, 4)
            Else
                sendBuf(FMT.PARAM) = CByte(address)
            End If

            sendBuf(FMT.CHECK_SUM) = CalcCheckSum(sendBuf, sendBuf(FMT.LEN))
        End If

        ' The sequence starts at 1, counts to 63 and then wraps to 0.
        g_SendSn += 1
        If g_SendSn > 63 Then
            g_SendSn = 0
        End If
    End Sub

    ''' <summary>
    ''' Mode byte: 2 when the logic-file box is ticked, which takes priority, else 1 for backup
    ''' upgrade, else 0. It is the only parameter, so paramLen is 1.
    ''' </summary>
    Private Function EraseFlashCmd(address As Byte, maxRetry As UInt16, timeout As UInt16) As Boolean
        Dim sendLen As UInt16 = 0

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        If Chk_LogicFile.Checked Then
            g_SendBuffer(g_ParamOffset) = &H2
        Else
            If Chk_BackupUpgrade.Checked Then
                g_SendBuffer(g_ParamOffset) = &H1
            Else
                g_SendBuffer(g_ParamOffset) = &H0
            End If
        End If

        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_ERASE_FLASH, 1, address)
        ' The send length is read back from the header that FillSendBuf has just written.
        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * 256 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If

        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)
    End Function

    ''' <summary>
    ''' Copies g_Download_DataLenght_Pre_Package bytes from flashDataBuffer, starting at
    ''' bufferIndex, after the flash address bytes. flashDataBuffer must hold that many bytes past
    ''' bufferIndex, or Array.Copy throws.
    ''' </summary>
    Private Function WriteFlashCmd(address As Byte, flashAddr As UInt32, flashDataBuffer As Byte(), bufferIndex As UInt32, maxRetry As UInt16, timeout As UInt16) As Boolean
        Dim sendLen As UInt16 = 0

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            ' PELRETIA_C1 takes a 3-byte big-endian flash address, so its parameter length is data + 3.
            ' The others take data + 2, e.g. 128 + 2 = 130.
            g_SendBuffer(g_ParamOffset) = CByte(flashAddr >> 16 And &HFF)
            g_SendBuffer(g_ParamOffset + 1) = CByte(flashAddr >> 8 And &HFF)
            g_SendBuffer(g_ParamOffset + 2) = CByte(flashAddr And &HFF)
            g_Download_ParamLenght_Pre_Package = g_Download_DataLenght_Pre_Package + 3
            Array.Copy(flashDataBuffer, bufferIndex, g_SendBuffer, g_ParamOffset + 3, g_Download_DataLenght_Pre_Package)
        Else
            ' Outside PELRETIA_C1 the flash address goes out as 2 big-endian bytes. flashAddr must stay
            ' below &H10000, or CByte throws OverflowException.
            g_SendBuffer(g_ParamOffset) = CByte(flashAddr \ 256)
            g_SendBuffer(g_ParamOffset + 1) = CByte(flashAddr Mod 256)
            g_Download_ParamLenght_Pre_Package = g_Download_DataLenght_Pre_Package + 2
            Array.Copy(flashDataBuffer, bufferIndex, g_SendBuffer, g_ParamOffset + 2, g_Download_DataLenght_Pre_Package)
        End If

        ' The length passed is the data plus the address bytes. FillSendBuf adds g_ParamOffset to
        ' it to get the packet length.
        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_WRITE_FLASH, g_Download_ParamLenght_Pre_Package, address)
        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            sendLen = CUShort(g_SendBuffer(FMT_C1.LEN_H) * 256 + g_SendBuffer(FMT_C1.LEN_L))
        Else
            sendLen = g_SendBuffer(FMT.LEN)
        End If

        Return WriteToDevice(g_SendBuffer, sendLen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout)
    End Function

    ''' <summary>
    ''' Reads a fixed 1024 bytes in 128-byte steps, eight reads at 0, 128, ..., 896. It shows each
    ''' block as it arrives and returns False on the first failed read or when the press counter
    ''' leaves 2.
    ''' </summary>
    Private Function ReadEeprom(readFlashDlg As ReadFlash, address As Byte) As Boolean
        Dim llFlashAdd As UInt16
        Dim llFlashEndAdr As UInt16
        Dim cnt As UInt16

        llFlashEndAdr = 1024

        Do
            If ReadEEPROMCmd(address, llFlashAdd, 128) = True Then
                ShowFlashData(readFlashDlg.DataGridView1, llFlashAdd, g_RecvBuffer)
                ' / divides as floating point and CUShort rounds half to even, so 128*100/1024 =
                ' 12.5 gives 12. The last block gives 87.5, which becomes 88 before the bar is set
                ' to 100 at the end.
                cnt = CUShort((llFlashAdd * 100) / llFlashEndAdr)
                If cnt > 100 Then
                    cnt = 100
                End If
                readFlashDlg.ToolStripProgressBar1.Value = cnt
                Application.DoEvents()
            Else
                Return False
            End If

            llFlashAdd += 128

            If g_ReadEepBtnPressCnt <> 2 Then
                Return False
            End If

        Loop While llFlashAdd < llFlashEndAdr
        readFlashDlg.ToolStripProgressBar1.Value = 100
        Return True

    End Function

    ''' <summary>
    ''' Reads from 0 toward endAddr in 128-byte steps. Reads start below endAddr, but the last one
    ''' may run past it, so endAddr 300 reads at 0, 128 and 256. The loop runs at least once. It
    ''' returns False on a failed read or when g_ReadBtnPressCnt leaves 2.
    ''' </summary>
    Private Function ReadFlash(readFlashDlg As ReadFlash, address As Byte, endAddr As UInt32) As Boolean
        Dim llFlashAdd As UInt32 = 0
        Dim llFlashEndAdr As UInt16
        Dim cnt As UInt16

        ' endAddr must fit in 0..65535, or CUShort throws OverflowException.
        llFlashEndAdr = CUShort(endAddr)

        Do
            If ReadFlashCmd(address, llFlashAdd, 128) = True Then
                ShowFlashData(readFlashDlg.DataGridView1, llFlashAdd, g_RecvBuffer)
                ' The floating-point percentage is rounded by CUShort and capped at 100 below.
                cnt = CUShort((llFlashAdd * 100) / llFlashEndAdr)
                If cnt > 100 Then
                    cnt = 100
                End If
                readFlashDlg.ToolStripProgressBar1.Value = cnt
                Application.DoEvents()
            Else
                Return False
            End If

            llFlashAdd += 128
            ' Checked after each block, so a press that changes the counter ends the read at the
            ' next block boundary.
            If g_ReadBtnPressCnt <> 2 Then
                Return False
            End If

        Loop While llFlashAdd < llFlashEndAdr
        readFlashDlg.ToolStripProgressBar1.Value = 100
        Return True

    End Function

End Class
