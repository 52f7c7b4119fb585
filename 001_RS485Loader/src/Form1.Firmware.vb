' Turns a firmware image into device memory and sends it to a device over the serial link.
' LoadDataFromFile reads either an Intel HEX file or a raw "logic" file and lays it out in
' g_LoaderDataBuffer at its flash addresses. It also sets g_HexStartAdd_For_C1 and
' g_LoaderEndAddr, which DownloadData and CheckCmd read later, so loading must come first.
' DownloadData erases the flash and writes the buffer packet by packet, or in backup mode writes
' the same bytes at shifted addresses. CheckCmd then asks the device to compare a CRC16 of the
' whole image. The grid and button handlers pick files, track how many rows are selected, and run
' a click-driven state machine that reads a device's EEPROM.
Imports System.IO.Ports
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const BOOT_TIMEROUT_MIN As Integer = 10

    ''' <summary>
    ''' Sends the image one packet at a time, from g_HexStartAdd_For_C1 up to g_LoaderEndAddr. Each
    ''' packet is g_Download_DataLenght_Pre_Package bytes long. It returns False at the first failed
    ''' erase or write, or as soon as g_UpgradeFlag is cleared, and True only after the loop has
    ''' passed the end address. The Do...Loop While form writes at least one packet, even when the
    ''' start is not below the end.
    ''' </summary>
    Private Function DownloadData(ByVal address As Byte) As Boolean
        Dim progress As Byte
        Dim flashStartAddr As UInt32    'Flash的起始地址
        Dim packetIndex As UInt16
        Dim MaxFlashAddr As UInt32
        Dim BufferStartAddr As UInt32   '缓冲开始读地址

        flashStartAddr = g_HexStartAdd_For_C1
        BufferStartAddr = g_HexStartAdd_For_C1
        MaxFlashAddr = g_LoaderEndAddr
        packetIndex = 0

        ' Backup mode sends no erase here. It adds the offset to the target flash address and the
        ' end address, but BufferStartAddr stays unshifted, so the same image bytes land in the
        ' backup region.
        If Chk_BackupUpgrade.Checked Then
            'BLV备份区
            flashStartAddr = flashStartAddr + g_PELRETIACxBackupAppOffsetAddr
            MaxFlashAddr = MaxFlashAddr + g_PELRETIACxBackupAppOffsetAddr
            RichTextBox1.AppendText(vbCrLf & "    --------- 开始写入备份数据！" & vbCrLf)

            Do
                If WriteFlashCmd(address, flashStartAddr, g_LoaderDataBuffer, BufferStartAddr, g_maxRetry, g_UpgradeTimerout) Then
                    packetIndex = packetIndex + 1
                    RichTextBox1.AppendText(vbCrLf & "    --------- 写入备份Flash数据，包序号： " & packetIndex & "写入地址：" & flashStartAddr & vbCrLf)
                    flashStartAddr = flashStartAddr + g_Download_DataLenght_Pre_Package
                    BufferStartAddr = BufferStartAddr + g_Download_DataLenght_Pre_Package

                    ' Progress is measured from address zero, not from the start address. With an
                    ' end of 0x10000 and a start of 0x8000, the first 256-byte packet gives 33024
                    ' * 100 / 65536 = 50.39, which CByte rounds to 50. The last packet can step
                    ' past the end, so the value is capped at 100.
                    progress = CByte((CLng(flashStartAddr) * 100) / MaxFlashAddr)
                    If progress > 100 Then
                        progress = 100
                    End If

                    ToolStripProgressBar1.Value = progress

                    ' g_UpgradeFlag is checked only between packets, so clearing it elsewhere
                    ' stops the download after the packet in flight.
                    If g_UpgradeFlag = False Then
                        Return False
                    End If
                Else
                    Return False
                End If
            Loop While flashStartAddr < MaxFlashAddr

        Else
            RichTextBox1.AppendText(vbCrLf & "    开始擦除Flash!" & vbCrLf)
            ' In normal mode every write depends on a successful erase; a failed erase returns
            ' False before any packet is sent.
            If EraseFlashCmd(address, g_maxRetry, ERASE_CMD_TIMEROUT) Then
                RichTextBox1.AppendText(vbCrLf & "    擦除Flash成功，开始写入数据！" & vbCrLf)
                Do
                    ' Without an offset, the flash address and the buffer position are the same
                    ' number, so one counter serves as both.
                    If WriteFlashCmd(address, flashStartAddr, g_LoaderDataBuffer, flashStartAddr, g_maxRetry, g_UpgradeTimerout) Then
                        packetIndex = packetIndex + 1
                        RichTextBox1.AppendText(vbCrLf & "    --------- 写入Flash数据，包序号： " & packetIndex & vbCrLf)
                        flashStartAddr = flashStartAddr + g_Download_DataLenght_Pre_Package
                        progress = CByte((CLng(flashStartAddr) * 100) / MaxFlashAddr)
                        If progress > 100 Then
                            progress = 100
                        End If
                        ToolStripProgressBar1.Value = progress
                        If g_UpgradeFlag = False Then
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Loop While flashStartAddr < MaxFlashAddr
            Else
                RichTextBox1.AppendText(vbCrLf & "    擦除Flash失败！" & vbCrLf)
                Return False
            End If
        End If
        ' The bar is set to 100 because the rounded ratio may finish below it.
        ToolStripProgressBar1.Value = 100
        Return True
    End Function

    'CRC不在循环的时候Checkcmd本地变量
    Private Function CheckCmd(ByVal address As Byte, ByVal maxRetry As Integer, ByVal timeout As Integer) As Boolean
        ' pbDest receives the CRC bytes, and CalcCRC16 reports their count in pnSize, which then
        ' sizes both the copy and the frame length.
        Dim pbDest(4096) As Byte
        Dim pnSize As UInt32
        Dim statusIndex As UInt16
        Dim checklen As UInt16
        Dim testAddr As UInt32

        statusIndex = 0

        ' Both shared buffers are cleared so that bytes from an earlier command cannot trail into
        ' this frame or be mistaken for the reply.
        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        If g_DevType = DEV_TYPE.PELRETIA_C1 Then

            '备份BLV，校验偏移地址
            If Chk_BackupUpgrade.Checked Then
                testAddr = g_LoaderEndAddr
                testAddr = testAddr + g_PELRETIACxBackupAppOffsetAddr

                ' PELRETIA_C1 takes a 24-bit end address, high byte first: 0x012345 is sent as 01 23
                ' 45. In backup mode it is shifted by the same offset the data was written with.
                g_SendBuffer(g_ParamOffset) = (testAddr >> 16) And &HFF
                g_SendBuffer(g_ParamOffset + 1) = (testAddr >> 8) And &HFF
                g_SendBuffer(g_ParamOffset + 2) = testAddr And &HFF
            Else
                g_SendBuffer(g_ParamOffset) = (g_LoaderEndAddr >> 16) And &HFF
                g_SendBuffer(g_ParamOffset + 1) = (g_LoaderEndAddr >> 8) And &HFF
                g_SendBuffer(g_ParamOffset + 2) = g_LoaderEndAddr And &HFF
            End If

            ' This changes the shared per-package parameter length to the data length plus 3 for
            ' PELRETIA_C1, or plus 2 otherwise.
            g_Download_ParamLenght_Pre_Package = g_Download_DataLenght_Pre_Package + 3
        Else
            ' Other device types take a two-byte big-endian end address: 0x1234 is 4660, so 4660 \
            ' 256 = 0x12 and 4660 Mod 256 = 0x34.
            g_SendBuffer(g_ParamOffset) = g_LoaderEndAddr \ 256
            g_SendBuffer(g_ParamOffset + 1) = g_LoaderEndAddr Mod 256
            g_Download_ParamLenght_Pre_Package = g_Download_DataLenght_Pre_Package + 2
        End If

        '获取到CRC16校验码
        ' The CRCs follow the end address: 3 bytes on PELRETIA_C1, 2 on the others.
        CalcCRC16(g_LoaderDataBuffer, g_LoaderEndAddr, pbDest, pnSize)
        Array.Copy(pbDest, 0, g_SendBuffer, g_ParamOffset + If(g_DevType = DEV_TYPE.PELRETIA_C1, 3, 2), pnSize)

        ' The parameter length passed to FillSendBuf counts the CRC bytes plus the address bytes,
        ' so it must match the offset used in the copy above.
        FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_CHECK, pnSize + If(g_DevType = DEV_TYPE.PELRETIA_C1, 3, 2), address)

        If g_DevType = DEV_TYPE.PELRETIA_C1 Then
            ' This is the index of the status byte in the reply. PELRETIA_C1 frames carry a two-byte
            ' length field, which moves it one place later.
            statusIndex = 6
        Else
            statusIndex = 5 '响应固定的数据长度 e.g ACK地址+0x67+长度+数据(1)
        End If

        checklen = 0
        If (g_DevType = DEV_TYPE.PELRETIA_C1) Then
            ' The send length is read back from the header FillSendBuf wrote: bytes 2 and 3
            ' big-endian for PELRETIA_C1, byte 2 otherwise.
            checklen = CType(g_SendBuffer(FMT_C1.LEN_H) * 256 + g_SendBuffer(FMT_C1.LEN_L), UInt16)
        Else
            checklen = CType(g_SendBuffer(FMT.LEN), UInt16)
        End If

        ' The frame length comes from the header, so WriteToDevice sends exactly what FillSendBuf
        ' framed. Retries and timeout come from the caller.
        If WriteToDevice(g_SendBuffer, checklen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, maxRetry, timeout) = True Then

            '判断执行状态
            If g_RecvBuffer(statusIndex) = 1 Then
                Return True
            Else
                RichTextBox1.AppendText(vbCrLf & "    xxxx CRC 校验错误！")
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This sends the CRC check to address 0 and discards the result, so callers learn nothing of
    ''' success. Here the non-PELRETIA_C1 CRC follows the two address bytes directly.
    ''' </summary>
    Private Sub CheckCmd()
        ' Here the CRC output buffer holds 129 bytes, and pnSize is a UInt16 rather than the
        ' UInt32 used by the overload above.
        Dim pbDest(128) As Byte
        Dim pnSize As UInt16
        Dim checklen As UInt16
        Dim testAddr As UInt32

        checklen = 0

        Array.Clear(g_SendBuffer, 0, g_SendBuffer.Length)
        Array.Clear(g_RecvBuffer, 0, g_RecvBuffer.Length)

        If g_DevType = DEV_TYPE.PELRETIA_C1 Then

            '备份BLV，校验偏移地址
            If Chk_BackupUpgrade.Checked Then
                testAddr = g_LoaderEndAddr
                testAddr = testAddr + g_PELRETIACxBackupAppOffsetAddr

                g_SendBuffer(g_ParamOffset) = (testAddr >> 16) And &HFF
                g_SendBuffer(g_ParamOffset + 1) = (testAddr >> 8) And &HFF
                g_SendBuffer(g_ParamOffset + 2) = testAddr And &HFF
            Else
                g_SendBuffer(g_ParamOffset) = (g_LoaderEndAddr >> 16) And &HFF
                g_SendBuffer(g_ParamOffset + 1) = (g_LoaderEndAddr >> 8) And &HFF
                g_SendBuffer(g_ParamOffset + 2) = g_LoaderEndAddr And &HFF
            End If

            '获取到CRC16校验码
            CalcCRC16(g_LoaderDataBuffer, g_LoaderEndAddr, pbDest, pnSize)
            Array.Copy(pbDest, 0, g_SendBuffer, g_ParamOffset + 3, pnSize)

            ' Unlike the function overload, this frame is built for address 0 and always uses the
            ' global retry count and upgrade timeout.
            FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_CHECK, pnSize + 3, 0)

            checklen = CType(g_SendBuffer(FMT_C1.LEN_H) * 256 + g_SendBuffer(FMT_C1.LEN_L), UInt16)
        Else
            g_SendBuffer(g_ParamOffset) = g_LoaderEndAddr \ 256
            g_SendBuffer(g_ParamOffset + 1) = g_LoaderEndAddr Mod 256

            '获取到CRC16校验码
            CalcCRC16(g_LoaderDataBuffer, g_LoaderEndAddr, pbDest, pnSize)
            Array.Copy(pbDest, 0, g_SendBuffer, g_ParamOffset + 2, pnSize)

            FillSendBuf(g_SendBuffer, CMD.LOADER_CMD_CHECK, pnSize + 2, 0)

            ' For non-PELRETIA_C1 frames the length is the single byte at FMT.LEN.
            checklen = g_SendBuffer(FMT.LEN)
        End If

        WriteToDevice(g_SendBuffer, checklen, g_RecvBuffer, g_RecvLen, g_GroupAddrFlag, g_maxRetry, g_UpgradeTimerout)
    End Sub

    '' 暂时不用整个升级命令效率反馈
    Private Function DownloadData() As Boolean
        ' Addresses here are 16-bit, start at 0 and advance in fixed 128-byte steps, independent
        ' of g_Download_DataLenght_Pre_Package and g_HexStartAdd_For_C1.
        Dim flashStartAddr As UInt16 '擦除Flash的起始地址
        Dim Rate As Byte    '进度
        Dim address As Byte
        Dim EraseCount As Byte

        flashStartAddr = 0

        ' The erase is sent g_maxRetry + 1 times, each with zero retries and each followed by a
        ' full ERASE_CMD_TIMEROUT delay. The loop does not stop when an erase succeeds.
        For EraseCount = 0 To g_maxRetry
            EraseFlashCmd(address, 0, ERASE_CMD_TIMEROUT)

            '擦除延时
            Delay(ERASE_CMD_TIMEROUT)

        Next

        Do

            ' The result of the write is not checked; only g_UpgradeFlag can end the loop early.
            WriteFlashCmd(address, flashStartAddr, g_LoaderDataBuffer, flashStartAddr, g_maxRetry, g_UpgradeTimerout)

            flashStartAddr = flashStartAddr + 128
            ' With an end address of 4096, the first step gives 128 * 100 / 4096 = 3.125, which is
            ' stored as 3.
            Rate = (flashStartAddr * 100) / g_LoaderEndAddr
            If Rate > 100 Then
                Rate = 100
            End If
            ToolStripProgressBar1.Value = Rate
            If g_UpgradeFlag = False Then
                Return False
            End If
        Loop While flashStartAddr < g_LoaderEndAddr

        Return True
    End Function

    '''<returns>The MD5 file md5</returns>
    Public Function GetMd5(ByVal filepath As String) As Byte()
        Dim fsLogicFile As New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim FileBuffer As Byte()

        ' ReDim takes an upper bound, so Length - 1 gives an array of exactly Length bytes.
        ReDim FileBuffer(CInt(fsLogicFile.Length - 1))

        fsLogicFile.Read(FileBuffer, 0, FileBuffer.Length)
        fsLogicFile.Close()

        Dim md5Code As Byte() = MD5.Create.ComputeHash(FileBuffer)

        Console.WriteLine("Get MD5 File:" & BitConverter.ToString(md5Code).Replace("-", " "))
        Return md5Code
    End Function


    ''' <summary>
    ''' Reads the raw file into g_LoaderHexFileBuffer and then parses it into g_LoaderDataBuffer.
    ''' The parser is chosen by Chk_LogicFile. It returns False when the file is larger than
    ''' LOADER_FILE_SIZE_MAX, when opening or reading throws, or when the parser rejects the
    ''' content. Both parsers set g_LoaderEndAddr, and the start address used by DownloadData.
    ''' </summary>
    Private Function LoadDataFromFile(ByVal path As String) As Boolean
        Dim fsHexFile As FileStream = Nothing
        Dim FileSize As Integer
        Dim ret As Boolean

        ' The raw buffer is cleared first, so bytes from a longer, earlier file do not remain
        ' after a shorter file's content.
        Array.Clear(g_LoaderHexFileBuffer, 0, g_LoaderHexFileBuffer.Length)
        FileSize = 0

        Try
            fsHexFile = New FileStream(path, FileMode.Open, FileAccess.Read)
            If fsHexFile.Length > LOADER_FILE_SIZE_MAX Then
                fsHexFile.Close()
                Return False
            Else
                FileSize = CInt(fsHexFile.Length)
                ' FileSize keeps the real file length, because the logic parser hashes and copies
                ' exactly that many bytes, not the whole buffer.
                fsHexFile.Read(g_LoaderHexFileBuffer, 0, CInt(fsHexFile.Length))
            End If
            fsHexFile.Close()
        Catch ex As Exception
            If fsHexFile IsNot Nothing Then fsHexFile.Close()
            Return False
        End Try

        If Chk_LogicFile.Checked Then
            ret = LogicFileToData(g_LoaderHexFileBuffer, FileSize, g_LoaderDataBuffer, g_HexStartAdd_For_C1, g_LoaderEndAddr)
        Else
            ret = HexFileToData(g_LoaderHexFileBuffer, g_LoaderDataBuffer, g_LoaderEndAddr)
        End If

        Return ret
    End Function

    '解析ihex格式文件并写到dataBuffer中
    Private Function HexFileToData(ByVal hexBuffer As Byte(), ByVal dataBuffer As Byte(), ByRef endAddr As UInt32) As Boolean
        '源文件索引
        Dim i As UInt32
        Dim PackageCount As UInt32              '包计数
        Dim hexFileDataCount As UInt32
        Dim recordText As Byte()
        Dim checkSrcBuff As Byte()
        Dim checkDestBuff As Byte()
        Dim recordData As Byte()                '数据校验源数据
        Dim checSumRet As Boolean               '数据校验结果
        Dim AddrOffset As Integer               '记录偏移地址
        Dim baseAddr As Integer                 '段基地址
        Dim offsetText As Byte()
        Dim recordAddr As UInt32

        PackageCount = 0
        hexFileDataCount = 0

        ' Every byte is preset to 0xFF, so any gap between records reads as 0xFF in the image that
        ' gets written.
        For i = 0 To dataBuffer.Length - 1
            dataBuffer(i) = 255
        Next

        ReDim recordText(509)
        ReDim recordData(254)
        checSumRet = True

        AddrOffset = 0
        baseAddr = 0
        endAddr = 0

        ReDim offsetText(3)

        For i = 0 To hexBuffer.Length - 1
            ' Each ':' (0x3A) starts a record laid out as LL AAAA TT data CC in ASCII hex. LL sits
            ' at i+1, the address at i+3, the type at i+7, and the data at i+9.
            If hexBuffer(i) = &H3A Then
                PackageCount = PackageCount + 1
                Dim dataLen As UInt32 = StrToHex(hexBuffer(i + 1)) * 16 + StrToHex(hexBuffer(i + 2))
                ' Zero-length records, such as the end-of-file record, skip the checksum test and
                ' leave recordData as the previous record left it.
                If dataLen > &H0 Then
                    Dim CheckSumCode As Byte = (StrToHex(hexBuffer(i + 9 + dataLen * 2)) * 16 + StrToHex(hexBuffer(i + 10 + dataLen * 2)))

                    ReDim checkSrcBuff(519)
                    ReDim checkDestBuff(259)
                    Array.Clear(checkSrcBuff, 0, 520)
                    Array.Clear(checkDestBuff, 0, 260)
                    ' Count, address, type, data and checksum fields take 5 + LL bytes, so 2*LL +
                    ' 10 characters. LL = 16 gives 42 characters and 21 bytes; the buffers hold the
                    ' largest record, LL = 255.
                    Dim copyLen As UInt16 = dataLen * 2 + 10
                    ' The record passes only when CalcCheckSum over the decoded count, address,
                    ' type, data and checksum bytes returns 0xFF.
                    Array.Copy(hexBuffer, i + 1, checkSrcBuff, 0, copyLen)
                    StrToHex(checkDestBuff, checkSrcBuff, CType(copyLen / 2, UInt16))
                    CheckSumCode = CalcCheckSum(checkDestBuff, CType(copyLen / 2, UInt16))
                    If CheckSumCode <> &HFF Then
                        Return False
                    End If

                    Array.Clear(recordText, 0, 510)
                    Array.Clear(recordData, 0, 255)
                    ' Only the data characters are decoded into recordData, LL bytes from 2*LL
                    ' characters.
                    Array.Copy(hexBuffer, i + 9, recordText, 0, dataLen * 2)
                    StrToHex(recordData, recordText, CType(dataLen, UInt16))
                End If

                Array.Copy(hexBuffer, i + 3, offsetText, 0, 4)
                ' The four address characters decode big-endian through the two-byte overload:
                ' "1A2B" becomes 0x1A2B, which is 6699.
                StrToHex(AddrOffset, offsetText)
                ' The absolute address adds the last type 04 base. A base of 0x10000 with an
                ' offset of 0x0010 gives 0x10010.
                recordAddr = baseAddr + AddrOffset
                ' Only the second character of the type field is decoded, so "04" selects case 4.
                Select Case StrToHex(hexBuffer(i + 8))
                    Case &H0
                        '数据记录
                        hexFileDataCount = hexFileDataCount + 1
                        '第一包数据地址为起始地址
                        If hexFileDataCount = 1 Then
                            ' The first data record's address becomes the start that DownloadData
                            ' writes from, even when later records lie lower.
                            g_HexStartAdd_For_C1 = recordAddr
                        End If
                        ' Data is copied to its absolute address, so dataBuffer must reach past
                        ' the highest record address.
                        Array.Copy(recordData, 0, dataBuffer, recordAddr, dataLen)
                        ' endAddr follows the last data record seen, not the highest one. A record
                        ' at 0x100 with 16 bytes sets it to 0x110.
                        endAddr = recordAddr + dataLen
                        System.Console.WriteLine("包：" & hexFileDataCount.ToString & "地址：" & recordAddr & "  长度：" & dataLen)
                    Case &H1
                        '文件结束记录
                        If (0 = endAddr) Then
                            Return False
                        Else
                            Return True
                        End If
                    ' Types 02, 03 and 05 are accepted, but they change neither the base nor the
                    ' buffer.
                    Case &H2
                        '扩展段地址记录
                    Case &H3
                        '开始段地址记录
                    Case &H4
                        '扩展线性地址记录
                        If (2 = dataLen) Then
                            ' The two data bytes become the upper 16 bits of later addresses. 00
                            ' 01 gives 0x10000, and 08 00 gives 0x8000000.
                            baseAddr = (recordData(0) * 256 + recordData(1)) * (&H10000)
                        Else
                            Return False
                        End If
                    Case &H5
                        '开始线性地址记录
                    Case Else
                        Return False
                End Select
            End If
        Next i

        ' Input that ends without a type 01 record is rejected, even when data records were read.
        Return False
    End Function

    ''' 逻辑文件：参数头(8字节，含4字节长度) + MD5码(16字节) + 文件内容
    Private Function LogicFileToData(ByVal logicBuffer As Byte(), ByVal fileLen As Integer, ByVal dataBuffer As Byte(), ByRef startAddr As UInt32, ByRef endAddr As UInt32) As Boolean
        Dim appStartAddr As Integer
        Dim logicLen As Integer
        Dim logicParamBuffer As Byte()

        appStartAddr = &H90000
        logicLen = fileLen

        If logicLen > &H6FFFF Then
            Return False
        Else
            g_HexStartAdd_For_C1 = appStartAddr
            ReDim logicParamBuffer(28)

            logicParamBuffer(0) = &H1
            logicParamBuffer(1) = &H0
            logicParamBuffer(2) = &H6
            logicParamBuffer(3) = &HCC
            '4字节长度
            logicParamBuffer(4) = CByte(logicLen And &HFF)
            logicParamBuffer(5) = CByte((logicLen >> 8) And &HFF)
            logicParamBuffer(6) = CByte((logicLen >> 16) And &HFF)
            logicParamBuffer(7) = CByte((logicLen >> 24) And &HFF)

            Array.Copy(logicParamBuffer, 0, dataBuffer, appStartAddr, 8)
            appStartAddr = appStartAddr + 8

            Console.WriteLine(String.Format("数据长度：{0} - ", logicLen) & Hex(logicLen) & " BUFF:" & BitConverter.ToString(logicParamBuffer).Replace("-", " "))

            ' The hash covers only the first logicLen bytes of the raw file buffer, that is, the
            ' file itself and not the whole buffer.
            logicParamBuffer = MD5.Create.ComputeHash(logicBuffer, 0, logicLen)
            Array.Copy(logicParamBuffer, 0, dataBuffer, appStartAddr, 16)

            Console.WriteLine("MD5:" & BitConverter.ToString(logicParamBuffer).Replace("-", " "))
            appStartAddr = &H90200
            Array.Copy(logicBuffer, 0, dataBuffer, appStartAddr, logicLen)
            ' endAddr bounds both the download loop and the CRC check: a file of 0x1000 bytes
            ' gives 0x91200.
            endAddr = appStartAddr + logicLen

            Return True
        End If

    End Function


    ''' <summary>
    ''' Maps ASCII a–z (0x61–0x7A) to A–Z by subtracting 0x20. Every other byte is returned
    ''' unchanged.
    ''' </summary>
    Private Function toupper(ByVal val As Byte) As Byte
        If (val >= &H61 AndAlso val <= &H7A) Then
            toupper = val - &H20
        Else
            toupper = val
        End If
    End Function

    'Change String 2 Hex
    Private Sub StrToHex(ByVal pbDest As Byte(), ByVal pbSrc As Byte(), ByVal nLen As UInt16)
        Dim h1 As Byte
        Dim h2 As Byte
        Dim s1 As Byte
        Dim s2 As Byte
        Dim i As UInt16

        For i = 0 To nLen - 1
            h1 = pbSrc(2 * i)
            h2 = pbSrc(2 * i + 1)

            s1 = toupper(h1) - &H30
            If (s1 > 9) Then
                s1 = CType(s1 - 7, Byte)
            End If

            s2 = toupper(h2) - &H30
            If (s2 > 9) Then
                s2 = CType(s2 - 7, Byte)
            End If

            pbDest(i) = CType(s1 * 16 + s2, Byte)
        Next
    End Sub

    '默认处理两个字节
    Private Sub StrToHex(ByRef pbDest As UInt16, ByVal pbSrc As Byte())
        Dim tmpData As Byte()
        Dim h1 As Byte
        Dim h2 As Byte
        Dim s1 As Byte
        Dim s2 As Byte
        Dim i As UInt16
        ReDim tmpData(1)

        For i = 0 To 1
            h1 = pbSrc(2 * i)
            h2 = pbSrc(2 * i + 1)

            s1 = toupper(h1) - &H30
            If (s1 > 9) Then
                s1 = CType(s1 - 7, Byte)
            End If

            s2 = toupper(h2) - &H30
            If (s2 > 9) Then
                s2 = CType(s2 - 7, Byte)
            End If

            tmpData(i) = CType(s1 * 16 + s2, Byte)
        Next
        pbDest = tmpData(0) * 256 + tmpData(1)
    End Sub

    ''' <summary>
    ''' Converts one ASCII character code to its hex value, accepting 0–9, A–F and a–f. Anything
    ''' else returns 0, so a malformed character reads as zero. For example, 'c' (0x63) gives 12.
    ''' The comparisons are late-bound because src is an Object.
    ''' </summary>
    Private Function StrToHex(ByVal src As Object) As Byte
        If src >= &H30 AndAlso src <= &H39 Then
            Return CByte(src - &H30)
        ElseIf src >= &H41 AndAlso src <= &H46 Then
            Return CByte(src - &H41 + &HA)
        ElseIf src >= &H61 AndAlso src <= &H66 Then
            Return CByte(src - &H61 + &HA)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sets the status text and colour of a single grid row.
    ''' </summary>
    Private Sub showItemStatus(ByVal rowIndex As Integer, ByVal status As String, ByVal clr As Color)
        DataGridView1.Rows(rowIndex).Cells(COLS.STATUS).Value = status
        DataGridView1.Rows(rowIndex).Cells(COLS.STATUS).Style.ForeColor = clr
    End Sub

    ''' <summary>
    ''' Sets the same status text and colour on every grid row.
    ''' </summary>
    Private Sub showItemStatus(ByVal status As String, ByVal clr As Color)
        For Each row As DataGridViewRow In DataGridView1.Rows
            row.Cells(COLS.STATUS).Value = status
            row.Cells(COLS.STATUS).Style.ForeColor = clr
        Next
    End Sub

    ''' <summary>
    ''' Opens a file dialog whose filter depends on Chk_LogicFile. It starts in the folder of the
    ''' current path when that file exists, or else in the application folder. On OK it stores the
    ''' chosen path and triggers btn_Reload's click.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If Chk_LogicFile.Checked Then
            Dim openFileDia As New OpenFileDialog
            openFileDia.InitialDirectory = Application.StartupPath
            openFileDia.Filter = "Logic File|*.dat;*.ihex"

            Dim iniPath As String = Tb_HexFilePath.Text
            If File.Exists(iniPath) Then
                openFileDia.InitialDirectory = Path.GetDirectoryName(iniPath)
                openFileDia.FileName = iniPath
            Else
                openFileDia.InitialDirectory = Application.StartupPath
            End If

            If openFileDia.ShowDialog() = DialogResult.OK Then
                Tb_HexFilePath.Text = openFileDia.FileName
                btn_Reload.PerformClick()
            End If
        Else
            Dim openFileDia As New OpenFileDialog
            openFileDia.InitialDirectory = Application.StartupPath
            openFileDia.Filter = "HEX File|*.hex;*.ihex"

            Dim iniPath As String = Tb_HexFilePath.Text
            If File.Exists(iniPath) Then
                openFileDia.InitialDirectory = Path.GetDirectoryName(iniPath)
                openFileDia.FileName = iniPath
            Else
                openFileDia.InitialDirectory = Application.StartupPath
            End If

            If openFileDia.ShowDialog() = DialogResult.OK Then
                Tb_HexFilePath.Text = openFileDia.FileName
                btn_Reload.PerformClick()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ticks or clears every row's upgrade box and sets g_SelectCount to the row count or to 0.
    ''' Nothing happens while g_GroupAddrFlag is set, so the count is then left untouched.
    ''' </summary>
    Private Sub Chk_UpgradeAllSel_CheckedChanged(sender As Object, e As EventArgs) Handles Chk_UpgradeAllSel.CheckedChanged
        If g_GroupAddrFlag = False Then
            If Chk_UpgradeAllSel.Checked Then
                For Each row As DataGridViewRow In DataGridView1.Rows
                    row.Cells(COLS.UPGRADE).Value = True
                Next
                g_SelectCount = DataGridView1.Rows.Count
            Else
                For Each row As DataGridViewRow In DataGridView1.Rows
                    row.Cells(COLS.UPGRADE).Value = False
                Next
                g_SelectCount = 0
            End If
            UpdateCountInfo()
        End If
    End Sub

    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        ' Exceptions from any of these actions end them with their message in the log.
        Try
            If e.ColumnIndex = COLS.READ_ALL_CHIP Then
                ShowReadFlash(&H8000)
            ElseIf e.ColumnIndex = COLS.READ_APP Then
                ShowReadFlash(BOOT_START_ADDR)
            ElseIf e.ColumnIndex = COLS.READ_EEPROM Then
                ShowReadEEPROM()
            ElseIf e.ColumnIndex = COLS.UPGRADE Then
                ' The cell's Value has not been committed when CellContentClick fires, so
                ' EditedFormattedValue gives the box's new state. The count goes up when the box
                ' is ticked and down when it is cleared, but never below zero.
                If CBool(DataGridView1.Rows(e.RowIndex).Cells(COLS.UPGRADE).EditedFormattedValue) Then
                    g_SelectCount += 1
                Else
                    If g_SelectCount > 0 Then
                        g_SelectCount -= 1
                    End If
                End If

                UpdateCountInfo()
            End If
        Catch ex As Exception
            RichTextBox_Show(ex.Message, COLOR_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Reads EEPROM through three clicks on the same cell, tracked by g_ReadEepBtnPressCnt. From 0,
    ''' it loops sending a boot search and an app jump. A second click, handled inside that loop's
    ''' DoEvents, moves the state from 1 to 2, which ends the loop once that handler returns; if the
    ''' row shows "BOOT区", it also reads the EEPROM. From 2, a click only resets to 0.
    ''' </summary>
    Private Sub ShowReadEEPROM()
        Dim WinShowEEP As New ReadFlash
        ' The row comes from the current cell, not from the click event's row index.
        Dim SelectIndex As UInt16 = DataGridView1.CurrentCell.RowIndex
        Dim UpgradeAddr As Byte = DataGridView1.Rows(SelectIndex).Cells(COLS.ADDR).Value
        Dim devId As String
        Dim runType As String
        Dim devModel As String

        If g_ReadEepBtnPressCnt = 0 Then
            g_ReadEepBtnPressCnt = 1
            DataGridView1.Rows(SelectIndex).Cells(COLS.READ_EEPROM).Value = "正在同步"
            While (g_ReadEepBtnPressCnt = 1)

                If g_DevType <> DEV_TYPE.PELRETIA_C1 Then
                    ' Boot commands go out at 2400 baud, or 512000 for PELRETIA_C1, before the port
                    ' returns to the chosen baud rate.
                    SetPortBaud(2400)
                Else
                    SetPortBaud(HANDSHAKE_BAUD)
                End If
                RichTextBox_Show("发送Boot搜索命令", COLOR_ERROR)
                If SearchDeviceCmd(UpgradeAddr, devId, runType, devModel, 0, SEARCH_TIMEROUT) Then
                    DataGridView1.Rows(SelectIndex).Cells(COLS.READ_EEPROM).Value = "BOOT区"
                End If
                ' The search runs at the handshake rate, but the app jump is sent at the rate
                ' chosen in Cbo_Baud.
                SetPortBaud(Val(Cbo_Baud.Text))
                RichTextBox_Show("发送APP跳转命令", COLOR_ERROR)
                AllAppJumpCmd(UpgradeAddr, 0, SEARCH_TIMEROUT)
                ' DoEvents lets further clicks run while this loop keeps going, and that is how
                ' state 1 is left.
                Application.DoEvents()
            End While
        ElseIf g_ReadEepBtnPressCnt = 1 Then
            g_ReadEepBtnPressCnt = 2
            If DataGridView1.Rows(SelectIndex).Cells(COLS.READ_EEPROM).Value = "BOOT区" Then
                DataGridView1.Rows(SelectIndex).Cells(COLS.READ_EEPROM).Value = "正在读取"
                WinShowEEP.Show()
                SetStatus(WinShowEEP.ToolStripStatusLabel1, "读取EEPROM：正在读取地址" & UpgradeAddr, COLOR_MESSAGE)
                If g_DevType <> DEV_TYPE.PELRETIA_C1 Then
                    SetPortBaud(2400)
                Else
                    SetPortBaud(HANDSHAKE_BAUD)
                End If
                ' SetParamCmd is sent at the handshake rate and passes on the chosen baud rate and
                ' timeout. After that the port switches to the chosen rate before searching and
                ' reading.
                If SetParamCmd(UpgradeAddr, Val(Cbo_Baud.Text), Val(Tb_Timeout.Text)) Then
                    SetPortBaud(Val(Cbo_Baud.Text))
                    If SearchDeviceCmd(UpgradeAddr, devId, runType, devModel, g_maxRetry, g_UpgradeTimerout) Then
                        If ReadEeprom(WinShowEEP, UpgradeAddr) Then
                            SetStatus(WinShowEEP.ToolStripStatusLabel1, "地址" & UpgradeAddr & "读取完成", COLOR_MESSAGE)
                            ' The state returns to 0 only after a full successful read. On any
                            ' failure it stays at 2, so the next click only resets it.
                            g_ReadEepBtnPressCnt = 0
                            DataGridView1.Rows(SelectIndex).Cells(COLS.READ_EEPROM).Value = "读取"
                        End If
                    End If
                End If
            Else
                SetStatus("还没有跳到BOOT区，读取失败", COLOR_ERROR)
            End If
        ElseIf g_ReadEepBtnPressCnt = 2 Then
            g_ReadEepBtnPressCnt = 0
        End If
    End Sub

End Class
