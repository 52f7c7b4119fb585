''' <summary>
''' R12, the CRC button, and the rules the bus jobs rest on: the DORDAREL frames of PelretiaBus and
''' the answers it takes, the Customize Protocol hex frame and text echo, and the hex dump of the
''' read window. Answers come from a Peer (FrameTests.vb), the far end of a pty the test plays.
''' </summary>
Public Class ProtocolTests
    <Fact>
    Public Sub CrcButton_LogsTheBigEndianCrc16OfEach512ByteBlockOfItsSample()
        RunUI(Sub()
                  Dim f = OpenForm()
                  CType(Ctl(f, "Button2"), Button).PerformClick()
                  ' The sample is the one string constant of Button2_Click, read from its IL (ldstr = &H72, string tokens &H70xxxxxx).
                  Dim il = GetType(RS485Loader.Form1).GetMethod("Button2_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetMethodBody().GetILAsByteArray()
                  Dim at = Enumerable.Range(0, il.Length - 4).First(Function(i) il(i) = &H72 AndAlso il(i + 4) = &H70)
                  Dim sample = GetType(RS485Loader.Form1).Module.ResolveString(BitConverter.ToInt32(il, at + 1)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
                      Select(Function(t) Convert.ToByte(t, 16)).ToArray()
                  Assert.Equal(512, sample.Length)
                  Dim crc = CRC16.NetCRC16(sample, 0, 512, "")
                  Dim logged = Ctl(f, "RichTextBox1").Text.Split({"CRC--"}, StringSplitOptions.None)(1).Split({vbCr(0), vbLf(0)})(0)
                  Assert.Equal((crc >> 8).ToString("X2") & " " & (crc And 255).ToString("X2") & " ", logged)
              End Sub)
    End Sub

    <Theory>
    <InlineData("", True)>
    <InlineData("command", False)>
    <InlineData("length", False)>
    <InlineData("address", False)>
    <InlineData("device type", False)>
    <InlineData("checksum", False)>
    Public Sub DordarelSearch_SendsItsFrame_AndTakesOnlyAnAnswerFromTheBoard_WithCommandPlus10_ItsLength_AndAZeroChecksum(spoil As String, taken As Boolean)
        ' Answer: board address, send type, device type, address 0, length, checksum, command + &H10, ID, model.
        Using peer As New Peer(Function(m, n)
                                   Dim r = New Byte() {m(3), m(1), m(2), 0, 0, 0, CByte(m(6) + &H10), &H11, &H22, &H33, &H44, Asc("N"), Asc("X")}
                                   r(4) = CByte(r.Length - If(spoil = "length", 1, 0))
                                   If spoil = "command" Then r(6) += 1
                                   If spoil = "address" Then r(0) += 1
                                   If spoil = "device type" Then r(2) += 1
                                   r(5) = Cks(r) Xor If(spoil = "checksum", 1, 0)
                                   Return r
                               End Function)
            RunUI(Sub()
                      Dim f = OpenOn(peer, "DORDAREL Protocol")
                      Dim args As Object() = {CByte(5), "", "", "", 1, 300}
                      Assert.Equal(taken, CallPrivate(f, "AllAppSearchDeviceCmd", args))
                      If taken Then Assert.Equal({"11 22 33 44", "APP", "NX"}, args.Skip(1).Take(3))
                      ' Source 0, sequence number 1, device type, address, length, checksum, search: sent once.
                      Dim sent = peer.Take().Single()
                      Assert.Equal(New Byte() {0, 1, 7, 5, 7, &H2B, &HC0}, sent)
                      ' With the port closed the jump goes nowhere, and says so.
                      CType(GetField(f, "Port"), IO.Ports.SerialPort).Close()
                      Assert.False(CallPrivate(f, "AllAppJumpCmd", CByte(5), 0, 300))
              End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub HexCustomFrame_FillsItsTokens_AndItsChecksumCoversEveryByte()
        RunUI(Sub()
                  Dim f = OpenForm()
                  Ctl(f, "Tb_DevType").Text = "7"
                  SetField(f, "g_SN_CustomProtocol", 200)
                  ' Tokens in any case and with spaces doubled; the checksum slot counts as 0, the byte after it counts.
                  Assert.Equal(6, CInt(CallPrivate(f, "TextStringToByteArray", "aa  <add> <Type> <sn> <CKS> 5f", CByte(9))))
                  Assert.Equal(New Byte() {&HAA, 9, 7, 200, &H1E, &H5F, 0}, CType(GetField(f, "g_SendBuffer"), Byte()).Take(7))
              End Sub)
    End Sub

    ''' <summary>answers holds the answer to each try, split by "/"; the search tries that often.</summary>
    <Theory>
    <InlineData("SCAN 5|NX-APP", "NX-APP")>
    <InlineData("SCAN 6|NX-APP", Nothing)>
    <InlineData("SCAN 5 NX-APP", Nothing)>
    <InlineData("SCAN 5|", Nothing)>
    <InlineData("SCAN 5 NX-APP/SCAN 5|NX-APP", "NX-APP")>
    Public Sub TextSearch_TakesAnAnswerThatEchoesTheLineAndHoldsACr_AndReadsTheModelAfterIt(answers As String, model As String)
        Dim tries = answers.Split("/"c)
        Using peer As New Peer(Function(m, n) Text.Encoding.ASCII.GetBytes(tries(n - 1).Replace("|", vbCr)))
            RunUI(Sub()
                      Dim f = OpenOn(peer, "Customize Protocol")
                      CType(Ctl(f, "opt_ProtocolTextMode"), RadioButton).Checked = True
                      Ctl(f, "tb_CustomeProtocol_Serach").Text = "SCAN <ADD>"
                      Dim args As Object() = {CByte(5), "", "", "", tries.Length - 1, 300}
                      Assert.Equal(model IsNot Nothing, CallPrivate(f, "AllAppSearchDeviceCmd", args))
                      If model IsNot Nothing Then Assert.Equal(model, args(3))
                      Assert.Equal(Enumerable.Repeat("SCAN 5" & vbCrLf, tries.Length), peer.Take().Select(Function(sent) Text.Encoding.ASCII.GetString(sent)))
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub FlashDump_Shows16BytesARow_UnderItsAddress_WithNonPrintablesAsDots()
        RunUI(Sub()
                  Dim f = OpenForm()
                  CallPrivate(f, "JudgeGroupAddr") ' the reply header's length, as a search leaves it
                  Dim shown As New RS485Loader.ReadFlash()
                  shown.Show()
                  Dim grid = CType(GetField(shown, "DataGridView1"), DataGridView)
                  ' Two 128-byte answers (5 bytes of header first) holding the bytes 0 to 255.
                  For Each at In {0, 128}
                      Dim answer = New Byte(4) {}.Concat(Enumerable.Range(at, 128).Select(Function(i) CByte(i))).ToArray()
                      CallPrivate(f, "ShowFlashData", grid, CUInt(at), answer)
                  Next
                  Dim rows = grid.Rows.Cast(Of DataGridViewRow).ToList()
                  Assert.Equal(Enumerable.Range(0, 16).Select(Function(r) (r * 16).ToString("X4")), rows.Select(Function(r) CStr(r.HeaderCell.Value)))
                  Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) i.ToString("X2")), rows.SelectMany(Function(r) Enumerable.Range(0, 16).Select(Function(c) CStr(r.Cells(c).Value))))
                  Dim dots = New String("."c, 16)
                  Assert.Equal({dots, dots, " !""#$%&'()*+,-./", "0123456789:;<=>?", "@ABCDEFGHIJKLMNO", "PQRSTUVWXYZ[\]^_", "`abcdefghijklmno", "pqrstuvwxyz{|}~."}.
                                   Concat(Enumerable.Repeat(dots, 8)), rows.Select(Function(r) CStr(r.Cells(16).Value)))
              End Sub)
    End Sub

    ''' <summary>Form1 shown with its port open on the peer, speaking protocol to device type 7 with single addresses.</summary>
    Private Function OpenOn(peer As Peer, protocol As String) As RS485Loader.Form1
        Dim f = OpenOnPort(peer.Path)
        Ctl(f, "Cbo_ProType").Text = protocol
        Ctl(f, "Tb_DevType").Text = "7"
        CallPrivate(f, "JudgeGroupAddr")
        Return f
    End Function

    Private Shared Function Cks(r As Byte()) As Byte
        Return CByte(255 - r.Sum(Function(b) CInt(b)) Mod 256)
    End Function
End Class
