''' <summary>
''' R2, R4, R5 and R9 through Form1 as the program creates it, against the RS485 bus stand-in
''' (stubs/RS485Bus) with board 1 in its application and board 2 in its bootloader. Mono can open
''' the stand-in's pty only with stubs/ModemLines preloaded (LD_PRELOAD), as test.sh runs the tests.
''' </summary>
Public Class BusTests
    <Fact>
    Public Sub OpenPort_WantsAPort_OpensAndClosesTheStandIn_AndPB485KeepsOnly9600Or2400()
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenForm()
                      Dim btn = CType(Ctl(f, "Btn_OpenPort"), Button), port = CType(GetField(f, "Port"), IO.Ports.SerialPort)
                      Assert.Contains("Please select a valid Com Port number!", WithModals(AddressOf btn.PerformClick).Single())
                      Assert.False(port.IsOpen)

                      Ctl(f, "Cbo_Port").Text = bus.Path
                      For Each opened In {True, False, True, False}
                          Assert.Empty(WithModals(AddressOf btn.PerformClick))
                          Assert.Equal(opened, port.IsOpen)
                          Assert.Equal(If(opened, "Close Com Port", "Open Com Port"), btn.Text)
                          Assert.Equal(If(opened, Drawing.Color.Green, Drawing.Color.Red), btn.ForeColor)
                      Next

                      Ctl(f, "Cbo_BusType").Text = "PB 485"
                      For Each baud In {"115200", "2400", "9600"}
                          Ctl(f, "Cbo_Baud").Text = baud
                          btn.PerformClick()
                          Dim kept = If(baud = "115200", "9600", baud)
                          Assert.Equal({kept, kept}, {Ctl(f, "Cbo_Baud").Text, CStr(port.BaudRate)})
                          btn.PerformClick()
                      Next
                  End Sub)
        End Using
    End Sub

    <Theory>
    <InlineData("Public Protocol", "11 22 33 44", "NANO 485")>
    <InlineData("Public Protocol", "11 22 33 44", "PELRETIA_C1")>
    <InlineData("Public Protocol", "11 22 33 44", "CH592")>
    <InlineData("DORDAREL Protocol", "11 22 33 44", "NANO 485")>
    <InlineData("Customize hex", "0", "NANO 485")>
    <InlineData("Customize text", "0", "NANO 485")>
    Public Sub Search_ListsTheBoardsInBootAndApp_UntilPressedAgain(protocol As String, appId As String, busType As String)
        Using bus As New StandIn(busType)
            RunUI(Sub()
                      Dim f = OpenOn(bus, protocol)
                      Ctl(f, "Cbo_BusType").Text = busType
                      Search(f)
                      Assert.Equal({"1 NX-APP " & appId & " APP", "2 NX-BOOT 55 66 77 88 BOOT"}, Rows(f))
                      Assert.Equal("Serach", Ctl(f, "Btn_Search").Text)
                      Assert.Equal("Serach completed. Total devices: 2", Status(f, "tssl_Status"))
                      Assert.StartsWith("Total Devices: 2 ", Status(f, "ToolStripStatusLabel1"))
                      ' The bootloader search runs at 512000 baud on the PELRETIA_C1 device type, at 2400 on the others.
                      Assert.Contains("波特率设置成功：" & If(busType = "NANO 485", "2400", "512000"), Ctl(f, "RichTextBox1").Text)
                  End Sub, 60)
        End Using
    End Sub

    ''' <summary>
    ''' At a first start the tab 4 strings are empty and Customize Protocol is chosen, so an address
    ''' whose bootloader search goes unanswered gets a bare CR LF, which nothing answers either.
    ''' </summary>
    <Fact>
    Public Sub Search_WithEmptyCustomStrings_GoesOnPastAnAddressWithNoBoard()
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenOnPort(bus.Path)
                      CType(Ctl(f, "num_AddrEnd"), NumericUpDown).Value = 2
                      Search(f, 1)
                      Assert.Equal({"2 NX-BOOT 55 66 77 88 BOOT"}, Rows(f))
                  End Sub, 60)
        End Using
    End Sub

    <Fact>
    Public Sub RowBoxes_AndSelectAll_ChangeTheSelectedCount()
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenOn(bus, "Public Protocol")
                      Search(f)
                      Dim grid = CType(Ctl(f, "DataGridView1"), DataGridView)
                      Dim selected = Function() Status(f, "ToolStripStatusLabel1").Split({"Total Selected: "}, StringSplitOptions.None)(1).Split(" "c)(0)
                      ' A click on a row's box, as the mouse gives it, then the count it leaves: row 1, row 2, row 1 again.
                      For Each step1 In {New Integer() {0, 1}, New Integer() {1, 2}, New Integer() {0, 1}}
                          Dim r = grid.GetCellDisplayRectangle(1, step1(0), False)
                          Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
                          For Each happening In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
                              CallPrivate(grid, happening, e)
                          Next
                          Assert.Equal(CStr(step1(1)), selected())
                      Next
                      Dim all = CType(Ctl(f, "Chk_UpgradeAllSel"), CheckBox)
                      all.Checked = True
                      Assert.Equal("2", selected())
                      Assert.All(grid.Rows.Cast(Of DataGridViewRow), Sub(row) Assert.True(CBool(row.Cells(1).Value)))
                      all.Checked = False
                      Assert.Equal("0", selected())
                  End Sub, 60)
        End Using
    End Sub

    <Fact>
    Public Sub Upgrade_TakesEveryCheckedBoardToComplete_AndTheBoardsThenHoldTheImage()
        ' 48 records of 16 bytes from &H100: two 512-byte CRC blocks, the second only partly written.
        Dim image = SampleImage(), path = HexFile(image, &H100)
        Using bus As New StandIn()
            RunUI(Sub()
                      Dim f = OpenOn(bus, "Public Protocol")
                      Search(f)
                      Dim upgrade = CType(Ctl(f, "Btn_Upgrade"), Button)
                      upgrade.PerformClick()
                      Assert.Equal("Please select the device which you want to upgrade!", Status(f, "tssl_Status"))
                      CType(Ctl(f, "Chk_UpgradeAllSel"), CheckBox).Checked = True
                      upgrade.PerformClick()
                      Assert.Equal("Please open Hex file", Status(f, "tssl_Status"))

                      Ctl(f, "Tb_HexFilePath").Text = path
                      Assert.Contains("Hex 装载成功", WithModals(AddressOf CType(Ctl(f, "btn_Reload"), Button).PerformClick).Single())
                      Assert.Empty(WithModals(AddressOf upgrade.PerformClick))
                      Assert.Equal({"Upgrade Complete", "Upgrade Complete"},
                                   CType(Ctl(f, "DataGridView1"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(row) CStr(row.Cells(6).Value)))
                      Assert.Contains("Upgrade Completed: 2    Upgrade Fail: 0", Status(f, "ToolStripStatusLabel1"))

                      ' Each board now runs its application; back in its bootloader it reads out the image.
                      AssertBoardsHold(f, image)
                  End Sub, 90)
        End Using
        IO.File.Delete(path)
    End Sub

    ''' <summary>R10 backup upgrade: on PELRETIA_C1 the image goes to the backup area at &amp;H40000 and passes the check there.</summary>
    <Fact>
    Public Sub BackupUpgrade_OnPelretiaC1_WritesTheImageFrom40000_AndNotAt0()
        Dim image = SampleImage(), path = HexFile(image, &H100)
        Using bus As New StandIn("PELRETIA_C1")
            RunUI(Sub()
                      Dim f = OpenOn(bus, "Public Protocol")
                      Ctl(f, "Cbo_BusType").Text = "PELRETIA_C1"
                      Search(f)
                      CType(Ctl(f, "Chk_BackupUpgrade"), CheckBox).Checked = True ' clears the file path, so the file comes after
                      CType(Ctl(f, "Chk_UpgradeAllSel"), CheckBox).Checked = True
                      Ctl(f, "Tb_HexFilePath").Text = path
                      WithModals(AddressOf CType(Ctl(f, "btn_Reload"), Button).PerformClick)
                      Assert.Empty(WithModals(AddressOf CType(Ctl(f, "Btn_Upgrade"), Button).PerformClick))
                      Assert.Contains("Upgrade Completed: 2    Upgrade Fail: 0", Status(f, "ToolStripStatusLabel1"))

                      ' Back in its bootloader each board reads out the image at &H40100 and erased flash at &H100.
                      For Each address As Byte In {1, 2}
                          Assert.True(CallPrivate(f, "AppJumpCmd", address, 1, 300))
                          Assert.Equal(image, ReadBack(f, address, &H40100, image.Length))
                          Assert.All(ReadBack(f, address, &H100, image.Length), Sub(b) Assert.Equal(&HFF, b))
                      Next
                  End Sub, 90)
        End Using
        IO.File.Delete(path)
    End Sub

    Private Function SampleImage() As Byte()
        Return Enumerable.Range(0, 768).Select(Function(i) CByte((i * 7 + 3) And 255)).ToArray()
    End Function

    ''' <summary>Form1 with its port open on the stand-in, searching addresses 1 to 2 through protocol.</summary>
    Private Function OpenOn(bus As StandIn, protocol As String) As RS485Loader.Form1
        Dim f = OpenOnPort(bus.Path)
        CType(Ctl(f, "num_AddrStart"), NumericUpDown).Value = 1
        CType(Ctl(f, "num_AddrEnd"), NumericUpDown).Value = 2
        Ctl(f, "Tb_DevType").Text = "7"
        Ctl(f, "Cbo_ProType").Text = protocol.Replace("Customize hex", "Customize Protocol").Replace("Customize text", "Customize Protocol")
        If protocol = "Customize hex" Then
            CType(Ctl(f, "opt_ProtocolHexMode"), RadioButton).Checked = True
            Ctl(f, "tb_CustomeProtocol_Serach").Text = "AA 01 <ADD> <TYPE> <SN> <CKS>"
            Ctl(f, "tb_CustomeProtocol_JumpToBl").Text = "AA 02 <ADD> <TYPE> <SN> <CKS>"
        Else
            CType(Ctl(f, "opt_ProtocolTextMode"), RadioButton).Checked = True
            Ctl(f, "tb_CustomeProtocol_Serach").Text = "SCAN <ADD>"
            Ctl(f, "tb_CustomeProtocol_JumpToBl").Text = "BOOT <ADD>"
        End If
        Return f
    End Function

    ''' <summary>Presses Search, which scans until pressed again; a timer presses it once boards (both unless told) are listed.</summary>
    Private Sub Search(f As RS485Loader.Form1, Optional boards As Integer = 2)
        Dim btn = CType(Ctl(f, "Btn_Search"), Button), grid = CType(Ctl(f, "DataGridView1"), DataGridView)
        Dim started = DateTime.Now
        Using stopper As New Timer With {.Interval = 50}
            AddHandler stopper.Tick, Sub()
                                         If grid.Rows.Count < boards AndAlso (DateTime.Now - started).TotalSeconds < 20 Then Return
                                         stopper.Stop()
                                         btn.PerformClick()
                                     End Sub
            stopper.Start()
            btn.PerformClick()
        End Using
    End Sub

    Private Function Rows(f As RS485Loader.Form1) As IEnumerable(Of String)
        Return CType(Ctl(f, "DataGridView1"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(
            Function(r) String.Join(" ", {2, 3, 4, 5}.Select(Function(c) CStr(r.Cells(c).Value)))).ToList()
    End Function

    Private Function Status(f As RS485Loader.Form1, name As String) As String
        Return CType(GetField(f, name), ToolStripItem).Text
    End Function
End Class

''' <summary>The RS485 bus stand-in run as a process, its port at a fresh path, two boards on it.</summary>
Friend Class StandIn
    Implements IDisposable
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "rs485bus-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly proc As Process

    Public Sub New(Optional bus As String = "NANO 485")
        ' CodeBase, not Location, which xunit's shadow copy moves away from the repository.
        Dim root = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(StandIn).Assembly.CodeBase).LocalPath), "..", "..", "..", "..", "..")
        Dim args = {"link=" & Path, "bus=" & bus, "type=7", "search=SCAN <ADD>", "jump=BOOT <ADD>", "search=AA 01 <ADD> <TYPE> <SN> <CKS>",
                    "jump=AA 02 <ADD> <TYPE> <SN> <CKS>", "board=1,11223344,NX-APP,APP", "board=2,55667788,NX-BOOT,BOOT"}
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(root, "stubs", "RS485Bus", "bin", "Debug", "net48", "RS485Bus.exe") & """ " &
                                        String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        proc = Process.Start(psi)
        proc.BeginOutputReadLine() ' its log of frames is drained, not kept
        Dim until = DateTime.Now.AddSeconds(20)
        Do Until IO.File.Exists(Path) OrElse proc.HasExited OrElse DateTime.Now > until
            Threading.Thread.Sleep(50)
        Loop
        If Not IO.File.Exists(Path) Then Dispose() : Throw New InvalidOperationException("the RS485 bus stand-in did not start (is stubs/RS485Bus built?)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proc.HasExited Then proc.Kill()
        proc.WaitForExit(5000)
        IO.File.Delete(Path)
    End Sub
End Class
