''' <summary>
''' R1 and R11: the window as the program opens it on a first start, and what comes back after a
''' restart.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FirstStart_ShowsEveryControlReadable_WithTheSettingsDefaults()
        RunUI(Sub()
                  Dim f = OpenForm()

                  Assert.Equal("Norrerex Nano485 Loader(1.0.0) - ", f.Text)
                  Assert.Equal(720, f.Height)
                  ' Each name is paired by position with its expected text, so Cbo_Port and the
                  ' custom search line start empty.
                  Assert.Equal({"115200", "NANO 485", "0", "31", "100", "500", "3000", "1", "Customize Protocol", "", ""},
                               {"Cbo_Baud", "Cbo_BusType", "num_AddrStart", "num_AddrEnd", "TextBox1", "TextBox2", "Tb_Timeout",
                                "NumericUpDown3", "Cbo_ProType", "tb_CustomeProtocol_Serach", "Cbo_Port"}.Select(Function(n) Ctl(f, n).Text))
                  Assert.True(CType(Ctl(f, "opt_ProtocolTextMode"), System.Windows.Forms.RadioButton).Checked)

                  ' Every control sits inside its parent, clear of its siblings, with its whole text
                  ' shown; the tabs that Form1_Load hides (2 and 3) are laid out all the same.
                  Assert.Equal({"TabPage1", "TabPage4", "TabPage5", "TabPage6"},
                               CType(Ctl(f, "TabControl1"), System.Windows.Forms.TabControl).TabPages.Cast(Of System.Windows.Forms.TabPage).Select(Function(p) p.Name))
                  For Each box In {f, Ctl(f, "GroupBox1"), Ctl(f, "GroupBox2"), Ctl(f, "GroupBox3"), Ctl(f, "TabPage1"), Ctl(f, "TabPage2"),
                                   Ctl(f, "TabPage4"), Ctl(f, "TabPage5"), Ctl(f, "TabPage6")}
                      ' AssertLaidOut checks only the direct children of each container, which is
                      ' why every group box and tab page is listed.
                      AssertLaidOut(box)
                  Next

                  ' The grid's columns follow COLS, and the lists hold the words the code switches on.
                  Assert.Equal({"No.", "Upgrade", "Address", "Model", "Device ID", "Run type", "Status", "Read all chip", "Read app", "Read EEPROM"},
                               CType(Ctl(f, "DataGridView1"), System.Windows.Forms.DataGridView).Columns.Cast(Of System.Windows.Forms.DataGridViewColumn).Select(Function(c) c.HeaderText))
                  Dim bauds = CType(Ctl(f, "Cbo_Baud"), System.Windows.Forms.ComboBox).Items.Cast(Of String)()
                  ' The list holds exactly 12 rates, and the four named ones must all be among
                  ' them.
                  Assert.Equal(12, bauds.Count())
                  Assert.Subset(New HashSet(Of String)(bauds), New HashSet(Of String)({"2400", "9600", "115200", "512000"}))
                  Assert.Equal({"DORDAREL Protocol", "Public Protocol", "Customize Protocol"}, CType(Ctl(f, "Cbo_ProType"), System.Windows.Forms.ComboBox).Items.Cast(Of String))
                  Dim busType = CType(Ctl(f, "Cbo_BusType"), System.Windows.Forms.ComboBox)
                  Assert.Equal({"NANO 485", "PB 485", "PELRETIA_C1", "CH592"}, busType.Items.Cast(Of String))
                  For Each item As String In busType.Items
                      ' Each bus type is selected in turn, and its Text must come back unchanged.
                      busType.SelectedItem = item
                      Assert.Equal(item, busType.Text) ' an unknown bus type would fall back to NANO 485
                  Next
              End Sub)
    End Sub

    Private Sub AssertLaidOut(box As System.Windows.Forms.Control)
        Dim kids = box.Controls.Cast(Of System.Windows.Forms.Control).ToList()
        For Each c In kids
            ' DisplayRectangle is the container's inner area, so a child must fit wholly inside
            ' it, not just overlap it.
            Assert.True(box.DisplayRectangle.Contains(c.Bounds), c.Name & " lies outside " & box.Name)
            ' Every pair is compared in both orders, and a control is not compared with itself.
            For Each other In kids
                Assert.True(other Is c OrElse Not c.Bounds.IntersectsWith(other.Bounds), c.Name & " overlaps " & other.Name)
            Next
            ' Only buttons, check boxes, radio buttons and labels need text. Labels named lab_Hex
            ' are left out because they stay empty until a file is loaded.
            If TypeOf c Is System.Windows.Forms.ButtonBase OrElse (TypeOf c Is System.Windows.Forms.Label AndAlso Not c.Name.StartsWith("lab_Hex")) Then
                Assert.True(c.Text <> "", c.Name & " has no text")
                ' Under Mono only labels size themselves to their text; buttons and boxes are measured.
                Dim need = If(TypeOf c Is System.Windows.Forms.Label, c.PreferredSize, System.Windows.Forms.TextRenderer.MeasureText(c.Text, c.Font) +
                              If(TypeOf c Is System.Windows.Forms.Button, New System.Drawing.Size(0, 0), New System.Drawing.Size(16, 0)))
                ' Both width and height must fit, or the control is reported as cutting its text.
                Assert.True(need.Width <= c.Width AndAlso need.Height <= c.Height, c.Name & " cuts its text")
            End If
        Next
    End Sub

    <Fact>
    Public Sub Restart_BringsBackWhatTheUserSet()
        RunUI(Sub()
                  Dim names = {"Cbo_Port", "Cbo_Baud", "Cbo_BusType", "num_AddrStart", "num_AddrEnd", "TextBox1", "TextBox2", "Tb_Timeout",
                               "tb_CustomeProtocol_Serach", "tb_CustomeProtocol_JumpToBl"}
                  ' values line up with names by index, such as "9600" for Cbo_Baud.
                  Dim values = {"COM7", "9600", "PB 485", "3", "9", "150", "600", "4000", "01 <ADD>", "02 <ADD> <CKS>"}
                  Dim f = OpenForm()
                  For i = 0 To names.Length - 1
                      Ctl(f, names(i)).Text = values(i)
                  Next
                  CType(Ctl(f, "num_AddrStart"), System.Windows.Forms.NumericUpDown).Value = 3 ' Text alone does not set Value under Mono
                  CType(Ctl(f, "num_AddrEnd"), System.Windows.Forms.NumericUpDown).Value = 9
                  CType(Ctl(f, "opt_ProtocolHexMode"), System.Windows.Forms.RadioButton).Checked = True
                  CType(Ctl(f, "Chk_UpgradeAllSel"), System.Windows.Forms.CheckBox).Checked = True
                  ' A height other than the first-start 720 shows that the window size is restored
                  ' too.
                  f.Height = 760
                  ' The form g reopened below must show what was set before this Close.
                  f.Close()

                  Dim g = OpenForm(firstStart:=False)
                  ' All ten texts must come back exactly as they were set, including the custom
                  ' protocol frames with their tokens.
                  Assert.Equal(values, names.Select(Function(n) Ctl(g, n).Text))
                  Assert.True(CType(Ctl(g, "opt_ProtocolHexMode"), System.Windows.Forms.RadioButton).Checked)
                  Assert.True(CType(Ctl(g, "Chk_UpgradeAllSel"), System.Windows.Forms.CheckBox).Checked)
                  Assert.Equal(760, g.Height)
              End Sub)
    End Sub

    ''' <summary>R13: the log pane keeps text below 65535 characters and clears itself once it gets there.</summary>
    <Fact>
    Public Sub Log_ClearsItselfOnceItReaches65535Characters()
        RunUI(Sub()
                  Dim log = CType(Ctl(OpenForm(), "RichTextBox1"), System.Windows.Forms.RichTextBox)
                  ' 60000 characters is still below 65535, so the text is kept.
                  log.AppendText(New String("a"c, 60000))
                  Assert.True(log.TextLength >= 60000)
                  ' This makes 66000 characters in all, past 65535. Fewer than 6000 may remain, so
                  ' not even this whole block survives the clearing.
                  log.AppendText(New String("b"c, 6000))
                  Assert.True(log.TextLength < 6000, "log not cleared: " & log.TextLength)
              End Sub)
    End Sub
End Class
