''' <summary>
''' R6 group upgrade, R7 flash read and R8 EEPROM read through Form1 as the program creates it,
''' against the RS485 bus stand-in (board 1 in its application, board 2 in its bootloader; see
''' StandIn in BusTests.vb). Each job loops until a second press, which a timer gives.
''' </summary>
Public Class UpgradeReadTests
    ' 48 records of 16 bytes from &H100.
    Private ReadOnly image As Byte() = Enumerable.Range(0, 768).Select(Function(i) CByte((i * 7 + 3) And 255)).ToArray()

    <Fact>
    Public Sub GroupUpgrade_WantsBitmapAddresses_SyncsUntilPressedAgain_AndLeavesEachBoardRunningTheImage()
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenOn(bus)
                      AddRow(f, 1) ' left by an earlier search
                      Dim one = CType(Ctl(f, "chk_OneAddEn"), CheckBox), upgrade = CType(Ctl(f, "Btn_Upgrade"), Button)
                      one.Checked = False
                      Assert.True(CType(Ctl(f, "chk_GroupAddEn"), CheckBox).Checked)
                      Assert.False(Ctl(f, "Btn_Search").Enabled)
                      ' Tab 2, which holds the address bitmap, is hidden, so from the window nothing is selected.
                      upgrade.PerformClick()
                      Assert.Equal("Please Select the device which you want to upgrade!", Status(f))
                      Assert.Empty(Grid(f).Rows)

                      ' Addresses 1 and 2 checked on the hidden tab.
                      CType(Ctl(f, "CheckBox2"), CheckBox).Checked = True
                      CType(Ctl(f, "CheckBox3"), CheckBox).Checked = True
                      Ctl(f, "Tb_HexFilePath").Text = HexFile(image, &H100)
                      Dim log = Ctl(f, "RichTextBox1")
                      PressTwice(AddressOf upgrade.PerformClick,
                                 Function() log.Text.Split({"Handshak in bootloader"}, StringSplitOptions.None).Length > 2,
                                 AddressOf upgrade.PerformClick)
                      Assert.Equal("Upgrade Completed", Status(f))
                      Assert.Equal({"1 Upgrade Completed", "2 Upgrade Completed"},
                                   Grid(f).Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(2).Value & " " & r.Cells(6).Value))
                      Assert.Equal("升级", upgrade.Text)

                      ' Each board answers an application command, then in its bootloader reads out the image.
                      one.Checked = True
                      CallPrivate(f, "JudgeGroupAddr")
                      AssertBoardsHold(f, image)
                  End Sub, 90)
        End Using
    End Sub

    <Fact>
    Public Sub ReadFlash_SyncsTheBoardIntoItsBootloader_ThenShowsItsFlash_AndRefusesABoardNotThere()
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenOn(bus)
                      ' Board 2 upgraded, so it runs the image.
                      AddRow(f, 2, upgrade:=True)
                      Ctl(f, "Tb_HexFilePath").Text = HexFile(image, &H100)
                      CType(Ctl(f, "Btn_Upgrade"), Button).PerformClick()
                      Assert.Equal("Upgrade Complete", Grid(f).Rows(0).Cells(6).Value)

                      ' Address 9 has no board, so the second press finds it outside its bootloader.
                      AddRow(f, 9)
                      Dim syncing As String = ""
                      PressTwice(Sub() ClickCell(f, 7, 1), Function() Ctl(f, "RichTextBox1").Text.Contains("发送APP跳转命令"),
                                 Sub()
                                     syncing = CStr(Grid(f).Rows(1).Cells(7).Value)
                                     ClickCell(f, 7, 1)
                                 End Sub)
                      Assert.Equal("正在同步", syncing)
                      Assert.Equal("还没有跳到BOOT区，读取失败", Status(f))
                      Assert.Equal("读取", Grid(f).Rows(1).Cells(7).Value)
                      Assert.Empty(Application.OpenForms.OfType(Of RS485Loader.ReadFlash))

                      Dim progress As New List(Of Integer)
                      ReadTwice(f, 8, 0, progress)
                      Assert.Equal("读取", Grid(f).Rows(0).Cells(8).Value)
                      Dim shown = Application.OpenForms.OfType(Of RS485Loader.ReadFlash).Single()
                      Assert.Equal("地址2读取完成", CType(GetField(shown, "ToolStripStatusLabel1"), ToolStripItem).Text)
                      Assert.Equal(100, ProgressOf(shown))
                      Assert.Contains(progress, Function(p) p > 0 AndAlso p < 100)
                      ' &H6800 bytes, 16 a row: erased below the image, the image, erased after its end.
                      Dim expected = Enumerable.Repeat(CByte(&HFF), &H100).Concat(image).Concat(Enumerable.Repeat(CByte(&HFF), &H6800 - &H400))
                      Assert.Equal(expected.Select(Function(b) b.ToString("X2")), Dump(shown))
                      Assert.Equal("6700", DumpGrid(shown).Rows(&H670).HeaderCell.Value)

                      ' Closing the window while a read syncs ends the sync.
                      PressTwice(Sub() ClickCell(f, 7, 0), Function() CStr(Grid(f).Rows(0).Cells(7).Value) = "BOOT区", AddressOf f.Close)
                      Assert.True(f.IsDisposed)
                  End Sub, 120)
        End Using
    End Sub

    <Theory>
    <InlineData("NANO 485")>
    <InlineData("PELRETIA_C1")>
    Public Sub ReadEeprom_SyncsTheBoardIntoItsBootloader_ThenShowsIts1024Bytes(busType As String)
        Using bus As New StandIn(busType)
            RunUI(Sub()
                      Dim f = OpenOn(bus)
                      Ctl(f, "Cbo_BusType").Text = busType
                      AddRow(f, 1)
                      ReadTwice(f, 9, 0, New List(Of Integer))
                      Assert.Equal("读取", Grid(f).Rows(0).Cells(9).Value)
                      ' So the next press starts a new read.
                      Assert.Equal(0, GetField(f, "g_ReadEepBtnPressCnt"))
                      Dim shown = Application.OpenForms.OfType(Of RS485Loader.ReadFlash).Single()
                      Assert.Equal("地址1读取完成", CType(GetField(shown, "ToolStripStatusLabel1"), ToolStripItem).Text)
                      Assert.Equal(100, ProgressOf(shown))
                      ' The stand-in's EEPROM: address, ID, model, the rest erased.
                      Dim expected = New Byte() {1, &H11, &H22, &H33, &H44}.Concat(Text.Encoding.ASCII.GetBytes("NX-APP")).Concat(Enumerable.Repeat(CByte(&HFF), 1024 - 11))
                      Assert.Equal(expected.Select(Function(b) b.ToString("X2")), Dump(shown))
                  End Sub, 60)
        End Using
    End Sub

    ''' <summary>
    ''' Presses the read button in column col of row twice, sampling the progress bar. The second
    ''' press comes once the cell says "BOOT区", while the sync loop waits out a jump command (the
    ''' last frame built is &amp;H02 and the log's last line is its TX): the rest of that pass then
    ''' only waits for an answer that does not come. Pressed earlier in a pass, the pass's own
    ''' search would answer after the read and set the cell to "BOOT区" again.
    ''' </summary>
    Private Sub ReadTwice(f As RS485Loader.Form1, col As Integer, row As Integer, progress As List(Of Integer))
        Dim log = CType(Ctl(f, "RichTextBox1"), RichTextBox)
        Dim ready = Function() CStr(Grid(f).Rows(row).Cells(col).Value) = "BOOT区" AndAlso CType(GetField(f, "g_SendBuffer"), Byte())(1) = 2 AndAlso
                               log.Lines.Reverse().SkipWhile(Function(l) l = "").FirstOrDefault().Contains("TX--")
        Using sampler As New Timer With {.Interval = 5}
            AddHandler sampler.Tick, Sub() progress.AddRange(Application.OpenForms.OfType(Of RS485Loader.ReadFlash).Select(Function(w) ProgressOf(w)))
            sampler.Start()
            PressTwice(Sub() ClickCell(f, col, row), ready, Sub() ClickCell(f, col, row))
        End Using
    End Sub

    ''' <summary>Does first, which loops until pressed again; a timer does second once ready holds (or after 20 s).</summary>
    Private Sub PressTwice(first As Action, ready As Func(Of Boolean), second As Action)
        Dim started = DateTime.Now
        Using stopper As New Timer With {.Interval = 10}
            AddHandler stopper.Tick, Sub()
                                         If Not ready() AndAlso (DateTime.Now - started).TotalSeconds < 20 Then Return
                                         stopper.Stop()
                                         second()
                                     End Sub
            stopper.Start()
            first()
        End Using
    End Sub

    ''' <summary>A left click on a cell of the device grid, as the mouse gives it.</summary>
    Private Sub ClickCell(f As RS485Loader.Form1, col As Integer, row As Integer)
        Dim r = Grid(f).GetCellDisplayRectangle(col, row, False)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
        For Each happening In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
            CallPrivate(Grid(f), happening, e)
        Next
    End Sub

    ''' <summary>Form1 with its port open on the stand-in, on Public Protocol.</summary>
    Private Function OpenOn(bus As StandIn) As RS485Loader.Form1
        Dim f = OpenOnPort(bus.Path)
        Ctl(f, "Cbo_ProType").Text = "Public Protocol"
        Return f
    End Function

    ''' <summary>A grid row for the board at address, as a search lists it (and with the addressing a search sets).</summary>
    Private Sub AddRow(f As RS485Loader.Form1, address As Integer, Optional upgrade As Boolean = False)
        CallPrivate(f, "AddItem", New RS485Loader.Form1.ROW_ITEM_INFO With {.index = Grid(f).Rows.Count + 1, .address = address, .upgradeCheck = upgrade,
                    .btnAllChip = "Read", .btnApp = "Read", .btnEEP = "Read"})
        If upgrade Then SetField(f, "g_SelectCount", CInt(GetField(f, "g_SelectCount")) + 1) ' as a click on its box counts it
        CallPrivate(f, "JudgeGroupAddr")
    End Sub

    ''' <summary>The hex cells of a read window, row by row.</summary>
    Private Function Dump(shown As RS485Loader.ReadFlash) As IEnumerable(Of String)
        Return DumpGrid(shown).Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) Enumerable.Range(0, 16).Select(Function(c) CStr(r.Cells(c).Value))).ToList()
    End Function

    Private Function DumpGrid(shown As RS485Loader.ReadFlash) As DataGridView
        Return CType(GetField(shown, "DataGridView1"), DataGridView)
    End Function

    Private Function ProgressOf(shown As RS485Loader.ReadFlash) As Integer
        Return CType(GetField(shown, "ToolStripProgressBar1"), ToolStripProgressBar).Value
    End Function

    Private Function Grid(f As RS485Loader.Form1) As DataGridView
        Return CType(Ctl(f, "DataGridView1"), DataGridView)
    End Function

    Private Function Status(f As RS485Loader.Form1) As String
        Return CType(GetField(f, "tssl_Status"), ToolStripItem).Text
    End Function
End Class
