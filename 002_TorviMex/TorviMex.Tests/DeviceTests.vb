' Runs against the HidStack stand-in: its boards are the serial numbers in TORVIMEX_STUB_SERIALS, and
' each echoes every output report as an input report. One class, so no two tests share the variable.
Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' Names the variable HidStack reads on every call to list the attached boards, so a test can
    ''' change the attached set partway through.
    ''' </summary>
    Private Const StubSerials As String = "TORVIMEX_STUB_SERIALS"
    ''' <summary>
    ''' Serials listed here fail CreateFile for reading or writing; Dispose clears it so the next
    ''' test can open every board.
    ''' </summary>
    Private Const StubLocked As String = "TORVIMEX_STUB_LOCKED"
    ''' <summary>
    ''' Every Device made through Open is kept here so Dispose can close it after the test, whether
    ''' the test passed or failed.
    ''' </summary>
    Private ReadOnly Opened As New ArrayList
    ''' <summary>
    ''' The handlers add to this queue while Received polls it from the test thread, so the queue
    ''' has to take additions from another thread.
    ''' </summary>
    Private ReadOnly Reports As New Concurrent.ConcurrentQueue(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with boards A1 and B2
    ''' attached.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable(StubSerials, "A1,B2")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each board As Device In Opened
            board.Close()
        Next
        Environment.SetEnvironmentVariable(StubLocked, Nothing)
    End Sub

    ''' <summary>
    ''' Works for a serial that is not attached too, as C3 shows, so checkExist can then report it
    ''' missing.
    ''' </summary>
    Private Function Open(ByVal serialNumber As String) As Device
        Dim board As New Device(serialNumber)
        AddHandler board.reportData, AddressOf OnData
        AddHandler board.reportString, AddressOf OnString
        Opened.Add(board)
        Return board
    End Function

    ''' <summary>
    ''' The data comes as hyphenated hex, e.g. "B2 30-31-32-33-34-35-36"; the expected values show
    ''' seven data bytes per report.
    ''' </summary>
    Private Sub OnData(ByVal serialNumber As String, ByRef data() As Byte)
        Reports.Enqueue(serialNumber & " " & BitConverter.ToString(data))
    End Sub

    ''' <summary>
    ''' Zeros show as dots so the padding stays visible: "x" comes back as "x......".
    ''' </summary>
    Private Sub OnString(ByVal serialNumber As String, ByRef str As String)
        Reports.Enqueue(serialNumber & " " & str.Replace(ChrW(0), "."))
    End Sub

    ' Waits until count reports have come (each raises reportData and then reportString).
    Private Function Received(ByVal count As Integer) As String()
        ' With a five-second limit, a missing report makes the assertion fail instead of hanging
        ' the test.
        Dim until = DateTime.Now.AddSeconds(5)
        ' Each report adds two entries. On timeout the loop returns what has come so far, so
        ' Assert.Equal shows what is missing.
        While Reports.Count < 2 * count AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Return Reports.ToArray()
    End Function

    <Fact>
    Public Sub SearchDevices_ListsEachAttachedSerialOnce()
        Dim serials As New ArrayList
        Assert.Equal(2, Device.searchDevices(serials))
        Assert.Equal(New Object() {"A1", "B2"}, serials.ToArray())
        ' B2 is listed twice but counted once, and the list keeps the order in which serials were
        ' first seen. The list's earlier contents are replaced, not added to.
        Environment.SetEnvironmentVariable(StubSerials, "B2,A1,B2")
        Assert.Equal(2, Device.searchDevices(serials))
        Assert.Equal(New Object() {"B2", "A1"}, serials.ToArray())
        Environment.SetEnvironmentVariable(StubSerials, Nothing)
        Assert.Equal(0, Device.searchDevices(serials))
    End Sub

    <Fact>
    Public Sub CheckExist_IsTrueOnlyForAnAttachedSerial_ThatNoOtherProgramHolds()
        Environment.SetEnvironmentVariable(StubSerials, "A1,B2,D4")
        Environment.SetEnvironmentVariable(StubLocked, "D4")
        Assert.True(Open("A1").checkExist())
        Assert.True(Open("B2").checkExist())
        Assert.False(Open("C3").checkExist())
        ' D4 is attached but locked, so it fails just as C3 does, which is not attached.
        Assert.False(Open("D4").checkExist())
    End Sub

    <Fact>
    Public Sub WriteString_SendsSevenByteReportsPaddedWithZeros_ThatComeBackWithTheSerial()
        ' Ten characters make two reports, seven characters and then three followed by four zero
        ' bytes.
        Assert.True(Open("B2").writeString("0123456789"))
        Assert.Equal({"B2 30-31-32-33-34-35-36", "B2 0123456", "B2 37-38-39-00-00-00-00", "B2 789...."}, Received(2))
    End Sub

    <Fact>
    Public Sub EmptyWrites_SendNothing()
        Dim board = Open("A1")
        ' An empty string gives False and an empty byte array gives True, but neither sends a
        ' report: Received(1) sees only the "x" report.
        Assert.False(board.writeString(""))
        Assert.True(board.writeData(New Byte() {}))
        Assert.True(board.writeString("x"))
        Assert.Equal({"A1 78-00-00-00-00-00-00", "A1 x......"}, Received(1))
    End Sub

    <Fact>
    Public Sub Close_StopsTheEventsAndReleasesTheBoard()
        Dim board = Open("A1")
        Assert.True(board.writeString("x"))
        Received(1)
        board.Close()
        Assert.False(board.writeString("x"))
        Assert.True(Open("A1").writeString("y"))
        ' If the closed board still had A1 open for reading, it would also get the echo of "y" and
        ' add entries of its own.
        Assert.Equal({"A1 78-00-00-00-00-00-00", "A1 x......", "A1 79-00-00-00-00-00-00", "A1 y......"}, Received(2))
    End Sub

    <Fact>
    Public Sub FindTheHid_TakesTheSerialAsked_OrTheFirstBoardWhenEmpty()
        Dim hid As New HIDClass
        Assert.True(hid.OpenHID(Device.usbVid, Device.usbPid, "B2"))
        Assert.Equal("B2", hid.HID_GetSerialNumberString())
        hid.CloseHID()
        ' With no serial given, the first board found is taken, which is A1.
        Assert.True(hid.OpenHID(Device.usbVid, Device.usbPid))
        Assert.Equal("A1", hid.HID_GetSerialNumberString())
        hid.CloseHID()
    End Sub

    <Fact>
    Public Sub OutputReport_ClipsToTheReportLength_InputReport_GivesZeroOnTimeout()
        Dim hid As New HIDClass
        Dim report(7) As Byte
        Assert.True(hid.OpenHID(Device.usbVid, Device.usbPid, "A1"))
        ' Report id 5 with nine bytes is cut to the 8-byte report: the id followed by the first
        ' seven bytes.
        Assert.True(hid.HID_OutputReport(5, New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9}))
        Assert.Equal(8, hid.HID_InputReport(report, 200))
        Assert.Equal(New Byte() {5, 1, 2, 3, 4, 5, 6, 7}, report)
        ' No report is queued, so the read times out after 200 ms, returns 0 and leaves the buffer
        ' zeroed.
        Assert.Equal(0, hid.HID_InputReport(report, 200))
        Assert.Equal(New Byte(7) {}, report)
        ' The read that timed out is given up, so the next report comes to the next read.
        Assert.True(hid.HID_OutputReport(6, New Byte() {9, 8, 7, 6, 5, 4, 3}))
        Assert.Equal(8, hid.HID_InputReport(report, 200))
        Assert.Equal(New Byte() {6, 9, 8, 7, 6, 5, 4, 3}, report)
        hid.CloseHID()
    End Sub

End Class
