''' <summary>
''' The rules the bus work rests on: the frames Form1 builds for one address, for a group and for
''' PELRETIA_C1; the replies WriteToDevice takes; its retries and timeouts; the CRC blocks of the
''' verify step. Replies come from a Peer, a pty whose far end the test plays (LD_PRELOAD as for BusTests).
''' </summary>
Public Class FrameTests
    ''' <summary>
    ''' With no group address, a frame is sequence number, command, total length, checksum, address,
    ''' then parameters. For example, two parameter bytes give a length of 5 + 2 = 7.
    ''' </summary>
    <Fact>
    Public Sub SingleAddressFrame_IsSnCmdLenChecksumAddress_ThenParameters_AndSnWrapsAfter63()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  ' Run first, so the form's framing mode and g_ParamOffset follow its group
                  ' settings before Frame copies parameters to that offset.
                  CallPrivate(f, "JudgeGroupAddr")
                  Dim m = Frame(f, 99, {&HB, &HB8}, 5)
                  Assert.Equal(New Byte() {1, 99, 7, m(3), 5, &HB, &HB8}, m)
                  ' The checksum byte is the complement of the sum of the other bytes, so all
                  ' seven bytes sum to FF and CalcCheckSum over the whole frame gives 0.
                  Assert.Equal(0, CallPrivate(f, "CalcCheckSum", m, CUShort(m.Length)))
                  ' Each FillSendBuf call advances the sequence number, so the second frame
                  ' carries 2.
                  Assert.Equal(2, Frame(f, 1, {}, 5)(0))
                  SetField(f, "g_SendSn", CByte(63))
                  ' The array's elements are built left to right, so the first frame goes out with
                  ' 63 and the next with 0: the number stays within 0 to 63.
                  Assert.Equal({63, 0}, {Frame(f, 1, {}, 5)(0), Frame(f, 1, {}, 5)(0)})
              End Sub)
    End Sub

    ''' <summary>
    ''' In group mode byte 0 gets bit 7 (1 becomes &amp;H81), and a four-byte address bitmap, low
    ''' address first, takes byte 4 onward. Address 0 sets bit 0 of byte 4 (1), and address 9 sets
    ''' bit 1 of byte 5 (2). The parameter then follows at offset 8, so the length is 4 + 4 + 1 = 9.
    ''' </summary>
    <Fact>
    Public Sub GroupFrame_SetsBit7_AndCarriesTheAddressBitmap_BeforeItsParameters()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  CType(Ctl(f, "chk_GroupAddEn"), CheckBox).Checked = True
                  CType(Ctl(f, "CheckBox1"), CheckBox).Checked = True   ' address 0
                  CType(Ctl(f, "CheckBox10"), CheckBox).Checked = True  ' address 9
                  ' Called after the boxes are ticked, since it reads them into the bitmap and the
                  ' parameter offset.
                  CallPrivate(f, "JudgeGroupAddr")
                  Dim m = Frame(f, 98, {2})
                  Assert.Equal(New Byte() {&H81, 98, 9, m(3), 1, 2, 0, 0, 2}, m)
                  Assert.Equal(0, CallPrivate(f, "CalcCheckSum", m, CUShort(m.Length)))
              End Sub)
    End Sub

    ''' <summary>
    ''' On PELRETIA_C1 the first frame still carries 1 in byte 0 without bit 7, although group
    ''' addressing stays ticked. The length then fills bytes 2 and 3, which moves the checksum to
    ''' byte 4 and the address to byte 5.
    ''' </summary>
    <Fact>
    Public Sub C1Frame_HasABigEndianLengthInBytes2To3_ChecksumIn4_AddressIn5_AfterGroupAddressingOnAnotherBus()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  CType(Ctl(f, "chk_GroupAddEn"), CheckBox).Checked = True
                  CallPrivate(f, "JudgeGroupAddr")
                  Ctl(f, "Cbo_BusType").Text = "PELRETIA_C1"
                  ' Makes g_DevType follow the new bus type; Frame reads the two-byte length only
                  ' when g_DevType is 2.
                  CallPrivate(f, "UpdateDevType")
                  CallPrivate(f, "JudgeGroupAddr")
                  ' 3 + &H800 = 2051 parameter bytes plus 6 header bytes gives 2057, which is
                  ' &H0809: too long for one length byte, so it goes out as 8, 9.
                  Dim data = New Byte() {1, 0, 0}.Concat(Enumerable.Repeat(CByte(&H5A), &H800)).ToArray()
                  Dim m = Frame(f, 96, data, 3)
                  Assert.Equal(New Byte() {1, 96, 8, 9, m(4), 3}, m.Take(6))
                  Assert.Equal(data, m.Skip(6))
                  Assert.Equal(0, CallPrivate(f, "CalcCheckSum", m, CUShort(m.Length)))
              End Sub)
    End Sub

    <Theory>
    <InlineData("", True)>
    <InlineData("command", False)>
    <InlineData("length", False)>
    <InlineData("address", False)>
    <InlineData("checksum", False)>
    Public Sub Reply_IsTakenOnlyWithCommandPlus10_ItsOwnLength_TheAddress_AndAZeroChecksum(spoil As String, taken As Boolean)
        ' Builds a valid reply, then spoils one field and recomputes the checksum, so only the
        ' named field is wrong. For "checksum", the correct value has bit 0 flipped.
        Using peer As New Peer(Function(m, n)
                                   Dim r = Reply(m, {&H11, &H22, &H33, &H44, &H4D})
                                   If spoil = "command" Then r(1) += 1
                                   If spoil = "length" Then r(2) -= 1
                                   If spoil = "address" Then r(4) += 1
                                   ' Cks sums every byte, byte 3 included, so the old checksum is
                                   ' zeroed first.
                                   r(3) = 0
                                   r(3) = Cks(r) Xor If(spoil = "checksum", 1, 0)
                                   Return r
                               End Function)
            RunUI(Sub()
                      Dim f = OpenOn(peer)
                      ' InvokeMember writes SearchDeviceCmd's ByRef results back into this array:
                      ' address 5, three output strings, 0 retries, a 300 ms timeout.
                      Dim args As Object() = {CByte(5), "", "", "", 0, 300}
                      Assert.Equal(taken, CallPrivate(f, "SearchDeviceCmd", args))
                      ' The four data bytes come back as spaced hex, and the final &H4D comes back
                      ' as "M".
                      If taken Then Assert.Equal({"11 22 33 44", "BOOT", "M"}, args.Skip(1).Take(3))
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub C1Reply_LongerThan255Bytes_IsReadWhole_ThoughItComesInPieces()
        ' A board's answer to a 512-byte flash read: sequence number, command + &H10, length, checksum, address, data.
        Using peer As New Peer(Function(m, n)
                                   ' The length &H0206 = 518 is 6 header bytes plus 512 data
                                   ' bytes, big-endian in bytes 2 and 3. The address is copied
                                   ' from byte 5, where C1 frames hold it.
                                   Dim r = New Byte() {m(0), CByte(m(1) + &H10), 2, 6, 0, m(5)}.Concat(Enumerable.Repeat(CByte(&HA5), 512)).ToArray()
                                   r(4) = Cks(r)
                                   Return r
                               End Function)
            RunUI(Sub()
                      Dim f = OpenOnPort(peer.Path)
                      Ctl(f, "Cbo_BusType").Text = "PELRETIA_C1"
                      ' Only g_RecvLen = 518 shows that the 256-byte pieces, sent 20 ms apart,
                      ' were gathered into one reply.
                      CallPrivate(f, "JudgeGroupAddr")
                      Assert.True(CallPrivate(f, "ReadFlashCmd", CByte(5), 0UI, CUShort(512)))
                      Assert.Equal(CUShort(518), GetField(f, "g_RecvLen"))
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub WriteToDevice_SendsUpToMaxRetryPlusOneTimes_WaitingTheTimeoutEach_AndNeverReadsAGroupFrame()
        Dim answerFrom = 3
        ' The lambda captures answerFrom, so the change further down takes effect at once. n
        ' counts messages since the last Take.
        Using peer As New Peer(Function(m, n) If(n >= answerFrom, Reply(m, {1, 2, 3, 4}), Nothing))
            RunUI(Sub()
                      Dim f = OpenOn(peer)
                      Dim search = Function(retries As Integer) CBool(CallPrivate(f, "SearchDeviceCmd", CByte(5), "", "", "", retries, 200))
                      ' With 2 retries Form1 sends three times; the peer stays silent on messages
                      ' 1 and 2 and answers the third.
                      Assert.True(search(2))
                      Assert.Equal(3, peer.Take().Count)

                      Dim watch = Stopwatch.StartNew()
                      ' Take restarted the count, so both sends go unanswered; each waits the full
                      ' 200 ms, hence at least 400 ms.
                      Assert.False(search(1))
                      Assert.Equal(2, peer.Take().Count)
                      Assert.InRange(watch.ElapsedMilliseconds, 400, 2400)

                      answerFrom = 1
                      ' Set directly, so the frames keep the single-address layout the peer's
                      ' Reply expects. Even though the peer now answers every message, both sends
                      ' still end in False.
                      SetField(f, "g_GroupAddrFlag", True)
                      Assert.False(search(1))
                      Assert.Equal(2, peer.Take().Count)
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Verify_SendsOneBigEndianCrc16PerBlock_FromTheImageStart_AndPassesOnStatus1()
        ' The single data byte of each reply; the lambda reads it at reply time, so changing it
        ' later flips the verify result.
        Dim status As Byte = 1
        Using peer As New Peer(Function(m, n) Reply(m, {status}))
            RunUI(Sub()
                      Dim f = OpenOn(peer)
                      Dim data = CType(GetField(f, "g_LoaderDataBuffer"), Byte())
                      For i = 0 To &H8FF
                          data(i) = CByte((i * 7) And 255)
                      Next
                      ' A block's CRC16 as the frame carries it, high byte first.
                      Dim crc = Function(at As Integer, len As Integer) As Byte()
                                    Dim c = CRC16.NetCRC16(data, CUInt(at), len, "")
                                    Return {CByte(c >> 8), CByte(c And 255)}
                                End Function
                      SetField(f, "g_HexStartAdd_For_C1", CUInt(&H100))
                      ' Set by hand instead of loading a HEX file: &H400 − &H100 = &H300 bytes,
                      ' which takes two &H200-byte blocks; the second block runs past the end to
                      ' &H4FF.
                      SetField(f, "g_LoaderEndAddr", CUInt(&H400))
                      Assert.True(CallPrivate(f, "CheckCmd", CByte(5), 0, 300))
                      ' End address, then blocks &H100 and &H300 of &H200 bytes each.
                      Dim sent = peer.Take().Single()
                      ' Command 103 and length 11: 5 header bytes, 2 for the end address &H400,
                      ' and 2 for each of the two CRCs.
                      Assert.Equal(New Byte() {103, 11}, sent.Skip(1).Take(2))
                      Assert.Equal(New Byte() {5, 4, 0}.Concat(crc(&H100, &H200)).Concat(crc(&H300, &H200)), sent.Skip(4))
                      ' The peer now answers with status 0, which CheckCmd takes as a failed
                      ' check.
                      status = 0
                      Assert.False(CallPrivate(f, "CheckCmd", CByte(5), 0, 300))

                      ' PELRETIA_C1 takes &H800-byte blocks, and an end at the start still gives one.
                      Ctl(f, "Cbo_BusType").Text = "PELRETIA_C1"
                      CallPrivate(f, "UpdateDevType")
                      ' The second argument is passed as &H100, the same as the start. The count
                      ' comes back ByRef through args(3).
                      Dim args As Object() = {data, CUInt(&H100), New Byte(4095) {}, CUShort(0)}
                      CallPrivate(f, "CalcCRC16", args)
                      Assert.Equal(CUShort(2), args(3))
                      ' One &H800-byte block from &H100 covers &H100 to &H8FF, which is exactly
                      ' the range filled above.
                      Assert.Equal(crc(&H100, &H800), CType(args(2), Byte()).Take(2))
                  End Sub)
        End Using
    End Sub

    ''' <summary>The frame FillSendBuf builds for cmd with params at g_ParamOffset.</summary>
    Private Function Frame(f As RS485Loader.Form1, cmd As Byte, params As Byte(), Optional address As Integer = 0) As Byte()
        ' Cleared so that bytes left from an earlier frame cannot show in the result.
        Dim buf = CType(GetField(f, "g_SendBuffer"), Byte())
        Array.Clear(buf, 0, buf.Length)
        ' Parameters go where FillSendBuf expects them: g_ParamOffset, which moves to 8 in group
        ' mode.
        params.CopyTo(buf, CInt(GetField(f, "g_ParamOffset")))
        CallPrivate(f, "FillSendBuf", buf, cmd, CUShort(params.Length), address)
        ' The frame's own length decides how much is returned: byte 2, or bytes 2 and 3 big-endian
        ' when g_DevType is 2.
        Return buf.Take(If(CInt(GetField(f, "g_DevType")) = 2, buf(2) * 256 + buf(3), buf(2))).ToArray()
    End Function

    ''' <summary>A board's answer to m: its sequence number, command + &amp;H10, length, checksum, address, data.</summary>
    Private Shared Function Reply(m As Byte(), data As Byte()) As Byte()
        ' Sequence number and address (byte 4 of a single-address frame) are echoed from m. The
        ' length counts the 5 header bytes plus the data.
        Dim r = New Byte() {m(0), CByte(m(1) + &H10), CByte(5 + data.Length), 0, m(4)}.Concat(data).ToArray()
        r(3) = Cks(r)
        Return r
    End Function

    Private Shared Function Cks(r As Byte()) As Byte
        ' Returns 255 minus the byte sum modulo 256. For example, a sum of 300 gives 300 Mod 256 =
        ' 44, so 211. Filled into a zeroed byte, it makes all bytes sum to FF.
        Return CByte(255 - r.Sum(Function(b) CInt(b)) Mod 256)
    End Function

    ''' <summary>Form1 shown with its port open on the peer, addressing one board.</summary>
    Private Function OpenOn(peer As Peer) As RS485Loader.Form1
        Dim f = OpenOnPort(peer.Path)
        CallPrivate(f, "JudgeGroupAddr")
        Return f
    End Function
End Class

''' <summary>
''' A pseudo-terminal whose far end the test plays: each message Form1 writes (what arrives before 5 ms
''' of quiet) is kept and handed, with its number, to answer, whose result, if any, is written back.
''' </summary>
Friend Class Peer
    Implements IDisposable
    Public ReadOnly Path As String
    Private ReadOnly received As New List(Of Byte())
    Private ReadOnly answer As Func(Of Byte(), Integer, Byte())
    ''' <summary>
    ''' File descriptors of the pty: the test reads and writes master, and Form1 opens the slave's
    ''' path.
    ''' </summary>
    Private ReadOnly master, slave As Integer
    Private ReadOnly reader As Threading.Thread
    Private running As Boolean = True

    ''' <summary>
    ''' Laid out as C's struct pollfd: an int, then two shorts.
    ''' </summary>
    Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public Revents As Short
    End Structure
    <DllImport("libc")> Private Shared Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function open(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function close(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function poll(ByRef fds As PollFd, n As IntPtr, timeout As Integer) As Integer
    End Function
    ''' <summary>
    ''' In and Out make the marshaller copy the bytes read back into the managed array.
    ''' </summary>
    <DllImport("libc")> Private Shared Function read(fd As Integer, <[In], Out> buf As Byte(), n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(fd As Integer, buf As Byte(), n As IntPtr) As IntPtr
    End Function

    Public Sub New(answer As Func(Of Byte(), Integer, Byte()))
        Me.answer = answer
        master = posix_openpt(&H102) ' O_RDWR | O_NOCTTY
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IO.IOException("no pseudo-terminal")
        ' ptsname returns a buffer owned by libc, so its text is copied out at once.
        Path = Marshal.PtrToStringAnsi(ptsname(master))
        slave = open(Path, &H102) ' kept open, so Form1 closing its port does not hang up the line
        ' A background thread, so a Peer that is never disposed does not keep the test process
        ' alive.
        reader = New Threading.Thread(AddressOf Run) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub Run()
        Dim msg As New List(Of Byte), buf(4095) As Byte
        Do While running
            Dim p As New PollFd With {.Fd = master, .Events = 1}
            ' A 5 ms wait: bytes that arrive are appended to the current message, and a wait with
            ' nothing new ends that message.
            If poll(p, New IntPtr(1), 5) > 0 Then
                Dim n = CInt(read(master, buf, New IntPtr(buf.Length)))
                ' A failed read or end of file stops the reader for good.
                If n <= 0 Then Return
                msg.AddRange(buf.Take(n))
            ElseIf msg.Count > 0 Then
                Dim m = msg.ToArray(), count As Integer
                msg.Clear()
                SyncLock received
                    received.Add(m)
                    ' The number is taken under the lock, so it restarts after each Take just as
                    ' the list does. answer then runs outside the lock.
                    count = received.Count
                End SyncLock
                Dim r = answer(m, count)
                ' Written in pieces of at most 256 bytes, 20 ms apart, as a slow line brings them.
                For at = 0 To If(r Is Nothing, -1, r.Length - 1) Step 256
                    If at > 0 Then Threading.Thread.Sleep(20)
                    ' Math.Min trims the last piece, for example to 518 − 512 = 6 bytes.
                    write(master, r.Skip(at).Take(256).ToArray(), New IntPtr(Math.Min(256, r.Length - at)))
                Next
            End If
        Loop
    End Sub

    ''' <summary>The messages received since the last Take; numbering starts again after it.</summary>
    Public Function Take() As List(Of Byte())
        SyncLock received
            Dim all = received.ToList()
            received.Clear()
            Return all
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The loop sees this within one 5 ms poll, so the Join normally returns well before its 2
        ' s limit.
        running = False
        reader.Join(2000)
        close(slave)
        close(master)
    End Sub
End Class
