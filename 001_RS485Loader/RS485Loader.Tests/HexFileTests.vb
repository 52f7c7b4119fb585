''' <summary>
''' R3 and the file rules it rests on: Intel HEX parsing into the data buffer, and the logic-file
''' layout at 0x90000.
''' </summary>
Public Class HexFileTests
    ''' <summary>One Intel HEX record, ":LLAAAATT" + data + two's-complement checksum, and a line end.</summary>
    Private Shared Function Rec(address As Integer, type As Integer, ParamArray data() As Byte) As String
        ' Rec takes the address as 16 bits, high byte first, and the length as one byte. Addresses
        ' above 0xFFFF are reached with a type-4 record instead, as in Rec(0, 4, 0, 1). For
        ' example, Rec(0, 0, 1, 2, 3, 4) starts with the bytes 04 00 00 00 01 02 03 04.
        Dim bytes As New List(Of Byte) From {CByte(data.Length), CByte(address >> 8), CByte(address And 255), CByte(type)}
        bytes.AddRange(data)
        ' For the example above the sum is 4+1+2+3+4 = 14, which is 0x0E.
        Dim sum As Integer = bytes.Sum(Function(b) CInt(b))
        ' The checksum makes the record's byte total a multiple of 256: 256 - 14 = 242 gives 0xF2.
        ' The outer And 255 turns a low byte of 0 into checksum 0, not 256, which CByte could not
        ' hold.
        bytes.Add(CByte((256 - (sum And 255)) And 255))
        ' BitConverter writes upper-case pairs joined by "-". With the dashes removed, the example
        ' reads ":0400000001020304F2" plus CRLF, and "F2" appears only as its checksum.
        Return ":" & BitConverter.ToString(bytes.ToArray()).Replace("-", "") & vbCrLf
    End Function

    Private Shared Function Ascii(text As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>Loads the file as btn_Reload does and returns whether it was accepted.</summary>
    Private Shared Function Load(form As RS485Loader.Form1, extension As String, content As Byte()) As Boolean
        ' The content goes to a temporary file with the given extension, and that path is passed
        ' to LoadDataFromFile. Its result is read as the accepted flag.
        Return CBool(CallPrivate(form, "LoadDataFromFile", TempFile(extension, content)))
    End Function

    <Fact>
    Public Sub ChosenHexFile_IsLoadedAndShown_AndABadOneClearsTheLabels()
        RunUI(Sub()
                  Dim f = OpenForm()
                  ' The file holds one 4-byte data record at address 0 and then the end record
                  ' (type 1).
                  Dim good = TempFile(".hex", Ascii(Rec(0, 0, 1, 2, 3, 4) & Rec(0, 1)))
                  Dim filter As String = ""
                  ' seen collects what each modal showed while the click ran. The open-file dialog
                  ' gets the good file, and any other modal, such as the message box, is closed.
                  Dim seen = WithModals(Sub() CType(Ctl(f, "Button3"), System.Windows.Forms.Button).PerformClick(),
                                        Sub(m)
                                            If TypeOf GetField(m, "owner") Is System.Windows.Forms.OpenFileDialog Then
                                                filter = CType(DialogOf(m), System.Windows.Forms.OpenFileDialog).Filter
                                                ChooseFile(m, good)
                                            Else
                                                m.Close()
                                            End If
                                        End Sub)
                  Assert.Equal("HEX File|*.hex;*.ihex", filter)
                  Assert.Equal(good, Ctl(f, "Tb_HexFilePath").Text)
                  ' The message box gives start, end and length.
                  Assert.Equal(2, seen.Count)
                  ' The message box gives each number after a full-width colon. Data at 0..3
                  ' yields start 0, end 4 and length 4, so the end is one past the last byte.
                  Assert.Equal({"0", "4", "4"}, System.Text.RegularExpressions.Regex.Matches(seen(1), "：(\d+)").Cast(Of System.Text.RegularExpressions.Match).Select(Function(x) x.Groups(1).Value))
                  ' 01+02+03+04 and 124 bytes of 0xFF up to the 128-byte chunk: 0x7B8E, shown low byte first.
                  Assert.Equal("8E 7B 00 00", Ctl(f, "lab_HexDataCks").Text)
                  Assert.Equal("4 Bytes", Ctl(f, "lab_HexDataLenght").Text)
                  ' The date label must match the default ToString of the file's last write time.
                  Assert.Equal(System.IO.File.GetLastWriteTime(good).ToString(), Ctl(f, "lab_HexLastModifyDate").Text)

                  ' With the logic-file option the dialog asks for .dat files instead.
                  CType(Ctl(f, "Chk_LogicFile"), System.Windows.Forms.CheckBox).Checked = True
                  ' In logic-file mode the dialog is only read for its filter and closed without a
                  ' choice.
                  WithModals(Sub() CType(Ctl(f, "Button3"), System.Windows.Forms.Button).PerformClick(),
                             Sub(m)
                                 filter = CType(DialogOf(m), System.Windows.Forms.OpenFileDialog).Filter
                                 m.Close()
                             End Sub)
                  Assert.Equal("Logic File|*.dat;*.ihex", filter)
                  ' The option is cleared again so that the reloads below parse the files as Intel
                  ' HEX.
                  CType(Ctl(f, "Chk_LogicFile"), System.Windows.Forms.CheckBox).Checked = False

                  ' A bad file after one loaded above address 0 leaves the start above the end.
                  Ctl(f, "Tb_HexFilePath").Text = TempFile(".hex", Ascii(Rec(0, 4, 0, 1) & Rec(0, 0, 1, 2, 3, 4) & Rec(0, 1)))
                  ' The type-4 record sets the upper address to 0x0001, so the data lands at
                  ' 0x10000. The reload is accepted and shows exactly one modal.
                  Assert.Single(WithModals(Sub() CType(Ctl(f, "btn_Reload"), System.Windows.Forms.Button).PerformClick()))
                  ' Changing F2 to F3 spoils the only checksum in the data record, so this file is
                  ' refused.
                  Ctl(f, "Tb_HexFilePath").Text = TempFile(".hex", Ascii(Rec(0, 0, 1, 2, 3, 4).Replace("F2", "F3") & Rec(0, 1)))
                  ' A refused reload shows no message box and empties the checksum and length
                  ' labels.
                  Assert.Empty(WithModals(Sub() CType(Ctl(f, "btn_Reload"), System.Windows.Forms.Button).PerformClick()))
                  Assert.Equal("", Ctl(f, "lab_HexDataCks").Text)
                  Assert.Equal("", Ctl(f, "lab_HexDataLenght").Text)
              End Sub)
    End Sub

    <Fact>
    Public Sub HexFile_PutsEachDataRecordAtTheExtendedLinearAddress()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  Dim data = Enumerable.Range(0, 32).Select(Function(i) CByte(i)).ToArray() ' a record may carry 32 bytes
                  Dim more = Enumerable.Range(&HA0, 12).Select(Function(i) CByte(i)).ToArray()
                  ' Lower-case hex digits are read too, in the length ("0c") as in the data.
                  Dim text = Rec(0, 4, 0, 1) & Rec(0, 0, data) & Rec(&H20, 0, more).ToLower() & Rec(0, 1)
                  Assert.True(Load(f, ".hex", Ascii(text)))

                  Dim buffer = CType(GetField(f, "g_LoaderDataBuffer"), Byte())
                  ' The type-4 record's data 00 01 becomes the upper 16 bits, so the start is
                  ' 0x00010000.
                  Assert.Equal(&H10000UI, CUInt(GetField(f, "g_HexStartAdd_For_C1")))
                  ' The end is 0x10000 + 32 + 12 = 0x1002C, again one past the last byte written.
                  Assert.Equal(&H1002CUI, CUInt(GetField(f, "g_LoaderEndAddr")))
                  ' The record at offset 0x20 continues right after the 32 bytes of the first one.
                  Assert.Equal(data.Concat(more), buffer.Skip(&H10000).Take(44))
                  Assert.Equal(&HFF, buffer(&HFFFF)) ' gaps read as erased flash
                  ' The first byte past the end stays 0xFF.
                  Assert.Equal(&HFF, buffer(&H1002C))
              End Sub)
    End Sub

    ''' <summary>The hex view of a file: 16 bytes a row under its address, then the row's printable characters.</summary>
    <Fact>
    Public Sub HexView_SpreadsALongRecordOverRows_AndShowsEachRowsOwnCharacters()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  Dim shown As New RS485Loader.ReadFlash()
                  shown.Show()
                  Dim grid = CType(GetField(shown, "DataGridView1"), System.Windows.Forms.DataGridView)
                  ' This gives 32 printable characters at 0 and 2 more at 0x20, so the file spans
                  ' two full rows and a partial third.
                  Dim text = Rec(0, 0, Ascii("0123456789:;<=>?@ABCDEFGHIJKLMNO")) & Rec(&H20, 0, Ascii("AB")) & Rec(0, 1)
                  CallPrivate(f, "ShowHexFileData", grid, TempFile(".hex", Ascii(text)))
                  Dim rows = grid.Rows.Cast(Of System.Windows.Forms.DataGridViewRow).ToList()
                  ' Each row header is its start address in four hex digits.
                  Assert.Equal({"0000", "0010", "0020"}, rows.Select(Function(r) CStr(r.HeaderCell.Value)))
                  ' Column 16 holds the row's characters, and the third row has only the two it
                  ' was given.
                  Assert.Equal({"0123456789:;<=>?", "@ABCDEFGHIJKLMNO", "AB"}, rows.Select(Function(r) CStr(r.Cells(16).Value)))
                  ' The cells past the data in the short row show "--".
                  Assert.Equal({"41", "42", "--"}, Enumerable.Range(0, 3).Select(Function(c) CStr(rows(2).Cells(c).Value)))
              End Sub)
    End Sub

    <Theory>
    <InlineData("bad record checksum")>
    <InlineData("no end record")>
    <InlineData("no data record")>
    Public Sub HexFile_IsRefused(fault As String)
        RunUI(Sub()
                  Dim data = Rec(0, 0, 1, 2, 3, 4)
                  ' The three cases are: "bad record checksum" turns F2 into F3, "no end record"
                  ' drops the type-1 record, and "no data record" keeps only the end record.
                  Dim text = If(fault = "bad record checksum", data.Replace("F2", "F3") & Rec(0, 1),
                             If(fault = "no end record", data, Rec(0, 1)))
                  Assert.False(Load(New RS485Loader.Form1(), ".hex", Ascii(text)))
              End Sub)
    End Sub

    <Fact>
    Public Sub LogicFile_GetsHeaderAndMd5At0x90000_AndItsContentAt0x90200()
        RunUI(Sub()
                  Dim f As New RS485Loader.Form1()
                  CType(Ctl(f, "Chk_LogicFile"), System.Windows.Forms.CheckBox).Checked = True
                  ' The 300 bytes cycle through 0..250, so the content is not an all-zero block.
                  Dim content = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 251)).ToArray()
                  Assert.True(Load(f, ".dat", content))

                  Dim buffer = CType(GetField(f, "g_LoaderDataBuffer"), Byte())
                  ' 01 00 06 CC, then the length 300 = 0x12C as 4 bytes low first.
                  Assert.Equal(New Byte() {1, 0, 6, &HCC, &H2C, 1, 0, 0}, buffer.Skip(&H90000).Take(8))
                  ' After the 8-byte header come the 16 bytes of the MD5 of the raw content, at
                  ' 0x90008.
                  Assert.Equal(System.Security.Cryptography.MD5.Create().ComputeHash(content), buffer.Skip(&H90008).Take(16))
                  ' The content starts at 0x90200, leaving 0x90000 to 0x901FF to the header area.
                  Assert.Equal(content, buffer.Skip(&H90200).Take(300))
                  Assert.Equal(&H90000UI, CUInt(GetField(f, "g_HexStartAdd_For_C1")))
                  ' The end is 0x90200 + 300 = 0x9032C, the content's last byte plus one.
                  Assert.Equal(&H90200UI + 300UI, CUInt(GetField(f, "g_LoaderEndAddr")))

                  ' A file over 0x6FFFF bytes is refused.
                  Assert.False(Load(f, ".dat", New Byte(&H70000 - 1) {}))
              End Sub)
    End Sub
End Class
