' Stand-in for Windows' HID stack (kernel32, setupapi, hid.dll) and for the boards, for machines that
' have neither: where HidStub is set, TorviMex.vbproj compiles this file in place of
' src/ApiDeclarations.Windows.vb. Same modules and signatures, only the functions HIDClass calls.
' Boards: VID 2156, PID 0801, 8-byte input and output reports (report id + 7 data bytes), one for each
' serial number in TORVIMEX_STUB_SERIALS (e.g. "A1,B2"; unset: no board). A board answers each
' output report with the same report as an input report, queued for every handle open for reading.
' A board in TORVIMEX_STUB_LOCKED is held by another program: opens for reading or writing fail.
Friend NotInheritable Class HidStack

    ' An open handle to a board, with its input reports and its pending overlapped read.
    Friend Class Port
        Public Path As String
        Public Serial As String
        Public Reads As Boolean
        Public Queue As New Queue(Of Byte())
        Public Buffer As Byte()
        Public Done As Threading.EventWaitHandle
    End Class

    Friend Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Table As New Dictionary(Of IntPtr, Object)
    Private Shared LastHandle As Integer = &H100

    Friend Shared Function Paths() As String()
        Dim list = If(Environment.GetEnvironmentVariable("TORVIMEX_STUB_SERIALS"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To list.Length - 1
            list(i) = "\\?\hid#vid_2156&pid_0801#" & i & "#" & list(i)
        Next
        Return list
    End Function

    Friend Shared Function Add(ByVal item As Object) As IntPtr
        SyncLock Gate
            LastHandle += 4
            Table.Add(New IntPtr(LastHandle), item)
            Return New IntPtr(LastHandle)
        End SyncLock
    End Function

    Friend Shared Function Find(ByVal handle As IntPtr) As Object
        Dim item As Object = Nothing
        SyncLock Gate
            Table.TryGetValue(handle, item)
        End SyncLock
        Return item
    End Function

    Friend Shared Function Remove(ByVal handle As IntPtr) As Boolean
        SyncLock Gate
            Return Table.Remove(handle)
        End SyncLock
    End Function

    ' Gives a copy of the report to each handle of the board open for reading.
    Friend Shared Sub Echo(ByVal path As String, ByVal report() As Byte, ByVal length As Integer)
        SyncLock Gate
            For Each port In Table.Values.OfType(Of Port)()
                If port.Path = path AndAlso port.Reads Then
                    Dim copy(length - 1) As Byte
                    Array.Copy(report, copy, length)
                    port.Queue.Enqueue(copy)
                    Deliver(port)
                End If
            Next
        End SyncLock
    End Sub

    ' Under Gate: puts the oldest report into the pending read's buffer and sets its event.
    Friend Shared Sub Deliver(ByVal port As Port)
        If port.Buffer Is Nothing OrElse port.Queue.Count = 0 Then Return
        Dim report = port.Queue.Dequeue()
        Array.Copy(report, port.Buffer, Math.Min(report.Length, port.Buffer.Length))
        port.Buffer = Nothing
        port.Done.Set()
    End Sub

    ' Writes the text as zero-terminated UTF-16 into the caller's buffer, which starts at buffer.
    Friend Shared Function PutString(ByVal text As String, ByRef buffer As Byte, ByVal length As Int32) As Boolean
        Dim bytes = System.Text.Encoding.Unicode.GetBytes(text & ChrW(0))
        If bytes.Length > length Then Return False
        memcpy(buffer, bytes, New IntPtr(bytes.Length))
        Return True
    End Function

    ' Only the buffer's first byte is passed, so the copy goes through native code.
    Private Declare Sub memcpy Lib "libc" (ByRef dest As Byte, ByVal src() As Byte, ByVal count As IntPtr)

End Class

Partial Module FileIOApiDeclarations

    ' A path that is no attached board, or a read or write open of a locked one, gives INVALID_HANDLE_VALUE.
    Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As EFileAccess, ByVal dwShareMode As EFileShare, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As ECreationDisposition, ByVal dwFlagsAndAttributes As EFileAttributes, ByVal hTemplateFile As IntPtr) As IntPtr
        If Array.IndexOf(HidStack.Paths(), lpFileName) < 0 Then Return INVALID_HANDLE_VALUE
        Dim serial = lpFileName.Substring(lpFileName.LastIndexOf("#"c) + 1)
        If dwDesiredAccess <> 0 AndAlso If(Environment.GetEnvironmentVariable("TORVIMEX_STUB_LOCKED"), "").Split(","c).Contains(serial) Then Return INVALID_HANDLE_VALUE
        Return HidStack.Add(New HidStack.Port With {.Path = lpFileName, .Serial = serial, .Reads = (dwDesiredAccess And EFileAccess.GENERIC_READ) <> 0})
    End Function

    ' Overlapped: resets the event, which is set once a report has landed in lpBuffer.
    Public Function ReadFile(ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef lpNumberOfBytesRead As Int32, ByRef lpOverlapped As OVERLAPPED) As Boolean
        Dim port = TryCast(HidStack.Find(hFile), HidStack.Port)
        Dim done = TryCast(HidStack.Find(lpOverlapped.hEvent), Threading.EventWaitHandle)
        If port Is Nothing OrElse done Is Nothing Then Return False
        SyncLock HidStack.Gate
            done.Reset()
            port.Buffer = lpBuffer
            port.Done = done
            HidStack.Deliver(port)
            Return port.Buffer Is Nothing
        End SyncLock
    End Function

    Public Function WriteFile(ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef lpNumberOfBytesWritten As Int32, ByVal lpOverlapped As IntPtr) As Boolean
        Dim port = TryCast(HidStack.Find(hFile), HidStack.Port)
        If port Is Nothing Then Return False
        HidStack.Echo(port.Path, lpBuffer, nNumberOfBytesToWrite)
        lpNumberOfBytesWritten = nNumberOfBytesToWrite
        Return True
    End Function

    Public Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
        Return HidStack.Add(New Threading.EventWaitHandle(bInitialState, If(bManualReset, Threading.EventResetMode.ManualReset, Threading.EventResetMode.AutoReset)))
    End Function

    Public Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Int32) As Int32
        Dim done = TryCast(HidStack.Find(hHandle), Threading.WaitHandle)
        If done Is Nothing Then Return -1 ' WAIT_FAILED
        If done.WaitOne(dwMilliseconds) Then Return 0
        Return &H102 ' WAIT_TIMEOUT; a read waited on stays pending
    End Function

    Public Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        Return HidStack.Remove(hObject)
    End Function

    ' Drops the handle's pending read, so the next report waits for the next read.
    Public Function CancelIo(ByVal hFile As IntPtr) As Boolean
        Dim port = TryCast(HidStack.Find(hFile), HidStack.Port)
        If port Is Nothing Then Return False
        SyncLock HidStack.Gate
            port.Buffer = Nothing
        End SyncLock
        Return True
    End Function

End Module

Partial Module DeviceManagementApiDeclarations

    ' The set holds the paths of the boards attached now.
    Public Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
        Return HidStack.Add(HidStack.Paths())
    End Function

    ' Reserved keeps the board's index for SetupDiGetDeviceInterfaceDetail.
    Public Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
        If MemberIndex >= DirectCast(HidStack.Find(DeviceInfoSet), String()).Length Then Return False
        DeviceInterfaceData.InterfaceClassGuid = InterfaceClassGuid
        DeviceInterfaceData.Reserved = New IntPtr(MemberIndex)
        Return True
    End Function

    ' Without a buffer big enough only the size is given. The path goes after the 4-byte cbSize as
    ' zero-terminated 1-byte characters, as Marshal.SystemDefaultCharSize is 1 under Mono.
    Public Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
        Dim path = System.Text.Encoding.UTF8.GetBytes(DirectCast(HidStack.Find(DeviceInfoSet), String())(DeviceInterfaceData.Reserved.ToInt32()) & ChrW(0))
        RequiredSize = 4 + path.Length
        If DeviceInterfaceDetailDataSize < RequiredSize Then Return False
        Marshal.Copy(path, 0, DeviceInterfaceDetailData + 4, path.Length)
        Return True
    End Function

    Public Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
        Return HidStack.Remove(DeviceInfoSet)
    End Function

End Module

Partial Module HidApiDeclarations

    Public Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
        HidGuid = New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")
    End Sub

    Public Function HidD_GetAttributes(ByVal HidDeviceObject As IntPtr, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        If Not TypeOf HidStack.Find(HidDeviceObject) Is HidStack.Port Then Return False
        Attributes.VendorID = &H2156
        Attributes.ProductID = &H801
        Attributes.VersionNumber = &H100
        Return True
    End Function

    Public Function HidD_GetManufacturerString(ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As Boolean
        Return TypeOf HidStack.Find(HidDeviceObject) Is HidStack.Port AndAlso HidStack.PutString("Stand-in maker", Buffer, BufferLength)
    End Function

    Public Function HidD_GetProductString(ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As Boolean
        Return TypeOf HidStack.Find(HidDeviceObject) Is HidStack.Port AndAlso HidStack.PutString("Stand-in HID board", Buffer, BufferLength)
    End Function

    Public Function HidD_GetSerialNumberString(ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As Boolean
        Dim port = TryCast(HidStack.Find(HidDeviceObject), HidStack.Port)
        Return port IsNot Nothing AndAlso HidStack.PutString(port.Serial, Buffer, BufferLength)
    End Function

    ' The board's handle stands for its preparsed data.
    Public Function HidD_GetPreparsedData(ByVal HidDeviceObject As IntPtr, ByRef PreparsedData As IntPtr) As Boolean
        PreparsedData = HidDeviceObject
        Return TypeOf HidStack.Find(HidDeviceObject) Is HidStack.Port
    End Function

    Public Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
        Capabilities = New HIDP_CAPS With {.UsagePage = &HFF00, .Usage = 1, .InputReportByteLength = 8, .OutputReportByteLength = 8}
        Return &H110000 ' HIDP_STATUS_SUCCESS
    End Function

    Public Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
        Return True
    End Function

    Public Function HidD_FlushQueue(ByVal HidDeviceObject As IntPtr) As Boolean
        Dim port = TryCast(HidStack.Find(HidDeviceObject), HidStack.Port)
        If port Is Nothing Then Return False
        SyncLock HidStack.Gate
            port.Queue.Clear()
        End SyncLock
        Return True
    End Function

End Module
