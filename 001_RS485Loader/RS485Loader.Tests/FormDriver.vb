' Every test here drives one WinForms UI under Mono, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as the program creates it, for tests: on a UI thread of its own, with the user
''' settings reset to their defaults, Private members reached by reflection, and the modal
''' windows (MsgBox, file dialogs) that the code opens answered by the test.
''' </summary>
Friend Module FormDriver
    Private Const ANY_MEMBER As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Public Or
        System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance

    ' A folder of this test run's own, removed when the run ends: it holds the temporary files.
    Private ReadOnly RunFolder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "RS485Loader.Tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>
    ''' Mono keeps My.Settings in a user.config under XDG_DATA_HOME (~/.local/share), one file
    ''' for every run of this test assembly. Each run keeps it in RunFolder instead, so runs side
    ''' by side share no settings and the user's own are left alone.
    ''' </summary>
    Sub New()
        System.IO.Directory.CreateDirectory(RunFolder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", RunFolder)
        Dim cleanUp As EventHandler = Sub()
                                          If System.IO.Directory.Exists(RunFolder) Then System.IO.Directory.Delete(RunFolder, True)
                                      End Sub
        AddHandler AppDomain.CurrentDomain.DomainUnload, cleanUp
        AddHandler AppDomain.CurrentDomain.ProcessExit, cleanUp
    End Sub

    ''' <summary>
    ''' Runs body on a new STA thread and fails the test if it does not finish within seconds (a
    ''' modal window nobody closed, for example). Forms the body left open are disposed.
    ''' </summary>
    Friend Sub RunUI(body As Action, Optional seconds As Integer = 30)
        Dim failure As Exception = Nothing
        Dim t As New System.Threading.Thread(
            Sub()
                System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                Finally
                    For Each f As System.Windows.Forms.Form In OpenForms()
                        f.Dispose()
                    Next
                End Try
            End Sub)
        t.IsBackground = True
        t.SetApartmentState(System.Threading.ApartmentState.STA)
        t.Start()
        If Not t.Join(seconds * 1000) Then
            ' Close what is left open through its own thread, so the next test starts clean.
            For Each f As System.Windows.Forms.Form In OpenForms()
                f.BeginInvoke(New Action(AddressOf f.Close))
            Next
            t.Join(2000)
            Throw New TimeoutException("UI test did not finish in " & seconds & " s")
        End If
        If failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Puts every user setting back to its default, as on a first start.</summary>
    Friend Sub ResetSettings()
        ' Mono's Reset does not reliably rewrite the user file, which Form1_Load reloads, so each
        ' default is set and saved over it.
        Dim s = Settings()
        For Each p As System.Configuration.SettingsProperty In s.Properties
            s(p.Name) = System.ComponentModel.TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(CStr(p.DefaultValue))
        Next
        s.Save()
    End Sub

    ''' <summary>RS485Loader.My.MySettings.Default, which is Friend to the program.</summary>
    Friend Function Settings() As System.Configuration.ApplicationSettingsBase
        Dim t As Type = GetType(RS485Loader.Form1).Assembly.GetType("RS485Loader.My.MySettings")
        Return CType(t.GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
    End Function

    ''' <summary>Creates and shows Form1 as Sub Main does, so Form1_Load runs; settings reset first unless told.</summary>
    Friend Function OpenForm(Optional firstStart As Boolean = True) As RS485Loader.Form1
        If firstStart Then ResetSettings()
        Dim form As New RS485Loader.Form1()
        form.Show()
        System.Windows.Forms.Application.DoEvents()
        Return form
    End Function

    ''' <summary>Form1 shown with its port opened on path through Btn_OpenPort, as a user opens it.</summary>
    Friend Function OpenOnPort(path As String) As RS485Loader.Form1
        Dim f = OpenForm()
        Ctl(f, "Cbo_Port").Text = path
        Dim shown = WithModals(AddressOf CType(Ctl(f, "Btn_OpenPort"), System.Windows.Forms.Button).PerformClick)
        Assert.True(CType(GetField(f, "Port"), IO.Ports.SerialPort).IsOpen, "port not open (is stubs/ModemLines preloaded?) " & String.Join(" ", shown))
        Return f
    End Function

    ''' <summary>Boards 1 and 2, sent from their application back to their bootloader, read out image at &amp;H100.</summary>
    Friend Sub AssertBoardsHold(f As RS485Loader.Form1, image As Byte())
        For Each address As Byte In {1, 2}
            Assert.True(CallPrivate(f, "AppJumpCmd", address, 1, 300))
            Assert.Equal(image, ReadBack(f, address, &H100, image.Length))
        Next
    End Sub

    ''' <summary>count bytes (whole 128-byte blocks) of a board's flash from at, each block read by ReadFlashCmd.</summary>
    Friend Function ReadBack(f As RS485Loader.Form1, address As Byte, at As Integer, count As Integer) As Byte()
        Dim read As New List(Of Byte)
        For block = at To at + count - 1 Step 128
            Assert.True(CallPrivate(f, "ReadFlashCmd", address, CUInt(block), CUShort(128)))
            read.AddRange(CType(GetField(f, "g_RecvBuffer"), Byte()).Skip(CInt(GetField(f, "g_ParamOffset"))).Take(128))
        Next
        Return read.ToArray()
    End Function

    ''' <summary>Calls a Private method; ByRef results come back in args. Overloads are told apart by the argument types.</summary>
    Friend Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().InvokeMember(name, System.Reflection.BindingFlags.InvokeMethod Or ANY_MEMBER, Nothing, target, args)
    End Function

    ''' <summary>Reads a Private field, or a property such as a WithEvents control.</summary>
    Friend Function GetField(target As Object, name As String) As Object
        Dim m = MemberOf(target, name)
        If TypeOf m Is System.Reflection.FieldInfo Then Return CType(m, System.Reflection.FieldInfo).GetValue(target)
        Return CType(m, System.Reflection.PropertyInfo).GetValue(target)
    End Function

    Friend Sub SetField(target As Object, name As String, value As Object)
        Dim m = MemberOf(target, name)
        If TypeOf m Is System.Reflection.FieldInfo Then
            CType(m, System.Reflection.FieldInfo).SetValue(target, value)
        Else
            CType(m, System.Reflection.PropertyInfo).SetValue(target, value)
        End If
    End Sub

    ' The field or property called name, looked up through the base classes too, since their
    ' Private fields are not inherited.
    Private Function MemberOf(target As Object, name As String) As System.Reflection.MemberInfo
        Dim t As Type = target.GetType()
        Do While t IsNot Nothing
            Dim m As System.Reflection.MemberInfo = t.GetField(name, ANY_MEMBER Or System.Reflection.BindingFlags.DeclaredOnly)
            If m Is Nothing Then m = t.GetProperty(name, ANY_MEMBER Or System.Reflection.BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then Return m
            t = t.BaseType
        Loop
        Throw New MissingMemberException(target.GetType().FullName, name)
    End Function

    ''' <summary>A control of the form by its field name, found even on a hidden tab page.</summary>
    Friend Function Ctl(form As Object, name As String) As System.Windows.Forms.Control
        Return CType(GetField(form, name), System.Windows.Forms.Control)
    End Function

    ''' <summary>
    ''' Runs action on the UI thread while a timer hands each modal window it opens to answer,
    ''' which must close it (by default it is just closed). Returns each window's caption and
    ''' message, joined by a line feed, in the order they appeared.
    ''' </summary>
    Friend Function WithModals(action As Action, Optional answer As Action(Of System.Windows.Forms.Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of System.Windows.Forms.Form)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As System.Windows.Forms.Form In OpenForms()
                    If f.Modal AndAlso handled.Add(f) Then
                        seen.Add(f.Text & vbLf & MessageOf(f))
                        If answer Is Nothing Then f.Close() Else answer(f)
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    Private Function OpenForms() As System.Windows.Forms.Form()
        Dim forms(System.Windows.Forms.Application.OpenForms.Count - 1) As System.Windows.Forms.Form
        CType(System.Windows.Forms.Application.OpenForms, System.Collections.ICollection).CopyTo(forms, 0)
        Return forms
    End Function

    ''' <summary>The message of a Mono MessageBox form, or "" for other forms.</summary>
    Private Function MessageOf(f As System.Windows.Forms.Form) As String
        Dim fi = f.GetType().GetField("msgbox_text", ANY_MEMBER)
        If fi Is Nothing Then Return ""
        Return CStr(fi.GetValue(f))
    End Function

    ''' <summary>The OpenFileDialog (or other common dialog) that a modal window belongs to.</summary>
    Friend Function DialogOf(modal As System.Windows.Forms.Form) As System.Windows.Forms.CommonDialog
        Return CType(GetField(modal, "owner"), System.Windows.Forms.CommonDialog)
    End Function

    ''' <summary>Answers a Mono file dialog window as a user would: types path as the file name and presses Open.</summary>
    Friend Sub ChooseFile(modal As System.Windows.Forms.Form, path As String)
        Dim dialog = DialogOf(modal)
        CType(GetField(dialog, "fileNameComboBox"), System.Windows.Forms.ComboBox).Text = path
        CType(GetField(dialog, "openSaveButton"), System.Windows.Forms.Button).PerformClick()
    End Sub

    ''' <summary>An Intel HEX file of data from start, 16 bytes a record.</summary>
    Friend Function HexFile(data As Byte(), start As Integer) As String
        Dim hex As New Text.StringBuilder
        For at = 0 To data.Length - 1 Step 16
            Dim rec = New Byte() {16, CByte((start + at) >> 8), CByte((start + at) And 255), 0}.Concat(data.Skip(at).Take(16)).ToArray()
            hex.AppendLine(":" & BitConverter.ToString(rec).Replace("-", "") & ((256 - rec.Sum(Function(b) CInt(b)) Mod 256) And 255).ToString("X2"))
        Next
        hex.AppendLine(":00000001FF")
        Return TempFile(".hex", Text.Encoding.ASCII.GetBytes(hex.ToString()))
    End Function

    ''' <summary>Writes bytes to a new file in RunFolder with the given extension and returns its path.</summary>
    Friend Function TempFile(extension As String, content As Byte()) As String
        Dim path As String = System.IO.Path.Combine(RunFolder, Guid.NewGuid().ToString("N") & extension)
        System.IO.File.WriteAllBytes(path, content)
        Return path
    End Function
End Module
