Imports TorviMex.FileIOApiDeclarations
Imports TorviMex.DeviceManagementApiDeclarations
Imports TorviMex.HidApiDeclarations


''' <summary>
''' Holds at most one opened board at a time: HIDHandle for queries, an overlapped ReadHandle and a
''' synchronous WriteHandle.
''' </summary>
Class HIDClass

    Private DeviceNotificationHandle As IntPtr = IntPtr.Zero
    Private PrarentWndHandle As IntPtr = IntPtr.Zero
    Private HIDHandle As IntPtr
    Private HIDUsage As String
    Private MyDevicePathName As String
    ''' <summary>
    ''' Reused for every read. An hEvent of zero means the event must be created before the next
    ''' ReadFile.
    ''' </summary>
    Private InputReport_Overlapped As OVERLAPPED
    Private ReadHandle As IntPtr
    Private WriteHandle As IntPtr
    Private MyVendorID As UInt16
    Private MyProductID As UInt16
    ''' <summary>
    ''' Empty means any serial number matches.
    ''' </summary>
    Private MySerialNumber As String = ""
    Private Capabilities As HIDP_CAPS
    Private DeviceAttributes As HIDD_ATTRIBUTES
    Private DeviceDetected As Boolean = False
    ''' <summary>
    ''' The buffers start at 2 bytes, and FindTheHid resizes them to the device's report lengths.
    ''' </summary>
    Private OutputBuffer(1) As Byte
    Private InputBuffer(1) As Byte
    Private FeatureReportBuffer(1) As Byte

    Protected Overrides Sub Finalize()
        CloseHID()
    End Sub



    Public Function OpenHID(ByVal strMyVendorID As String, ByVal strMyproductID As String, Optional ByVal strSerialNumber As String = "") As Boolean
        Dim iMyvendorId, iMyProductId As Long
        ' CLng parses the text as hexadecimal, e.g. "2341" becomes &H2341 (9025). Text that is not
        ' hex throws to the caller, since there is no Try here.
        iMyvendorId = CLng("&H" & strMyVendorID)
        iMyProductId = CLng("&H" & strMyproductID)
        MySerialNumber = strSerialNumber
        ' Masking keeps the low 16 bits so the UInt16 assignment cannot overflow, e.g. "12345"
        ' becomes &H2345.
        MyVendorID = iMyvendorId And &HFFFF
        MyProductID = iMyProductId And &HFFFF
        CloseAllHandles()
        Return FindTheHid(MySerialNumber)
    End Function


    ''' <summary>
    ''' Buffers shrink back to 2 bytes, and FindTheHid sizes them again on the next detection.
    ''' Exceptions are swallowed.
    ''' </summary>
    Public Sub CloseHID()
        Try
            CloseAllHandles()

            ReDim OutputBuffer(1)
            ReDim InputBuffer(1)
            ReDim FeatureReportBuffer(1)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Zero until a device is found. HID report lengths count the report ID byte, so the data
    ''' capacity is one byte less.
    ''' </summary>
    Public Function GetOutputLength() As Integer
        ' how big should the output buffer be?
        Return Capabilities.OutputReportByteLength
    End Function

    Public Function GetInputLength() As Integer
        ' how big should the input buffer be?
        Return Capabilities.InputReportByteLength
    End Function

    Public Function GetFeatureLength() As Integer
        ' how big should the feature report buffer be?
        Return Capabilities.FeatureReportByteLength
    End Function

    Public Function HID_GetManufacturerString() As String
        Dim DataBuffer(256) As Byte
        Dim ManufacturerString As String = ""

        ' The text ends at its terminating NUL, as in the serial-number function.
        If HidD_GetManufacturerString(HIDHandle, DataBuffer(0), UBound(DataBuffer)) Then
            ManufacturerString = System.Text.Encoding.Unicode.GetString(DataBuffer).Split(ChrW(0))(0)

        End If
        Return ManufacturerString
    End Function

    Public Function HID_GetProductString() As String
        Dim DataBuffer(256) As Byte
        Dim ProductString As String = ""

        If HidD_GetProductString(HIDHandle, DataBuffer(0), UBound(DataBuffer)) Then
            ProductString = System.Text.Encoding.Unicode.GetString(DataBuffer).Split(ChrW(0))(0)

        End If
        Return ProductString
    End Function

    Public Function HID_GetSerialNumberString() As String
        Return HID_GetSerialNumberString(Me.HIDHandle)
    End Function

    ''' <summary>
    ''' Shared so FindTheHidAll can query handles it opened itself. Returns an empty string when the
    ''' query fails or the serial is empty.
    ''' </summary>
    Public Shared Function HID_GetSerialNumberString(ByVal HidDeviceObject As IntPtr) As String
        Dim DataBuffer(256) As Byte
        Dim SerialNumberString As String = ""

        If HidD_GetSerialNumberString(HidDeviceObject, DataBuffer(0), UBound(DataBuffer)) Then
            Dim CharBuffer As UInt32
            Dim CharCount As Int32 = 0
            ' Counts UTF-16 code units up to the first zero. For example, bytes 41 00 31 00 00 00
            ' give CharCount 2, so 4 bytes are decoded as "A1".
            For j As Integer = 0 To DataBuffer.Length - 1 Step 2
                CharBuffer = BitConverter.ToUInt16(DataBuffer, j)
                If (CharBuffer > 0) Then CharCount += 1 Else Exit For
            Next
            If (CharCount > 0) Then SerialNumberString = System.Text.Encoding.Unicode.GetString(DataBuffer, 0, CharCount * 2)

        End If
        Return SerialNumberString
    End Function
    ''' <summary>
    ''' Rescans only when nothing is detected or force is True. A rescan reuses the serial number
    ''' given to the last OpenHID. Returns False only after all handles are closed.
    ''' </summary>
    Public Function CheckDeviceDetected(Optional ByVal force As Boolean = False) As Boolean

        If Not DeviceDetected OrElse force Then
            ' First things first.  Free ALL our handles before looking again.
            CloseAllHandles()
            FindTheHid(MySerialNumber)
        End If


        If Not DeviceDetected Then
            CloseAllHandles()
            ' device was NOT detected.
            ' Windows may return the same handle it gave out previously when
            ' the device is reattached, which would create ghost handles that
            ' already got freed.  So just force an exit with false and handles all freed
            Return False
        End If

        Return True
    End Function


    Public Function HID_InputReport(ByRef RecvBuffer() As Byte, Optional ByVal pTimeOut As Integer = 2000) As Integer
        'Timeout is functional use it!
        'With it the app that uses it becomes more reliable, it won't
        'freeze if the buffer it's expecting doesn't show up
        'while it's waiting to receive it.

        Dim NumberOfBytesRead As Int32
        Dim Result As Int32
        Dim Success As Boolean = False

        ' This runs outside the Try, so a RecvBuffer of Nothing throws to the caller. On a timeout
        ' or failure the caller's buffer is left all zeros.
        Array.Clear(RecvBuffer, 0, RecvBuffer.Length)

        Try
            '  Set up the overlapped structure for overlapped I/O.
            '  The overlapped structure is used with ReadFile, 
            '  allowing the thread to continue execution while the read is pending.
            '  Use the overlapped structure with readfile to wait for data.

            '  hEvent must be a unique event object for I/O.
            '  Check if an event object already exists.

            If InputReport_Overlapped.hEvent = IntPtr.Zero Then
                ' The event is created once and reused. CloseAllHandles closes it and zeroes
                ' hEvent, so the first read after a reopen creates a fresh one.
                PrepareForOverlappedInputReport()
            End If

            ' Read from the device.
            Result = ReadFile(ReadHandle, InputBuffer, Capabilities.InputReportByteLength, NumberOfBytesRead, InputReport_Overlapped)
            ' The return value of ReadFile is not checked; the event alone decides the outcome.
            ' pTimeOut is in milliseconds, so the default 2000 waits 2 seconds.
            Result = WaitForSingleObject(InputReport_Overlapped.hEvent, pTimeOut)
            Select Case Result
                Case 0
                    ' WAIT_OBJECT_0: the overlapped structure's event has been signaled.
                    '    we have successfully got a buffer passback
                    Success = True
                Case &H102
                    ' WAIT_TIMEOUT: the timer expired without a report, so the read is cancelled
                    ' (the next one reuses its buffer and event);
                    ' fall through and return 0 so the caller can decide what to do
                    CancelIo(ReadHandle)
                Case Else
                    ' the board went away and didn't send back the read buffer,
                    ' so free our handles
                    CloseAllHandles()
                    DeviceDetected = False
            End Select

            If Success Then
                ' How big is the buffer we're supposed to return?
                Dim lngBytesReturned As Integer
                ' ReadFile puts the report ID in byte 0, so RecvBuffer(0) receives it and the data
                ' starts at byte 1. The copy uses the smaller of the two lengths, e.g. a 64-byte
                ' RecvBuffer against a 65-byte report copies 64 bytes and drops the last one.
                lngBytesReturned = RecvBuffer.Length
                If lngBytesReturned > Capabilities.InputReportByteLength Then lngBytesReturned = Capabilities.InputReportByteLength

                Array.Copy(InputBuffer, 0, RecvBuffer, 0, lngBytesReturned)

                Return lngBytesReturned  'Number of bytes successfully received

            End If
        Catch ex As Exception
        End Try

        'failure
        Return 0
    End Function

    Public Function HID_OutputReport(ByVal rid As Byte, ByRef SendBuffer() As Byte) As Boolean
        Dim lngBytesReturned As Integer
        Dim Success As Boolean = False
        Dim PacketOverlapped As OVERLAPPED = Nothing

        Try

            ' Ensure we don't over-fill the output buffer
            ' (byte 0 holds the Report ID).
            lngBytesReturned = SendBuffer.Length
            ' The output report length counts the report ID byte, so at most length - 1 data bytes
            ' fit. With a 65-byte report, a 100-byte SendBuffer sends its first 64 bytes. Before a
            ' device is found the length is 0 and the limit becomes -1, so Array.Copy throws and
            ' the Catch returns False.
            If lngBytesReturned > Capabilities.OutputReportByteLength - 1 Then lngBytesReturned = Capabilities.OutputReportByteLength - 1

            ' Send output report to the device.

            Array.Copy(SendBuffer, 0, OutputBuffer, 1, lngBytesReturned)
            OutputBuffer(0) = rid

            lngBytesReturned = 0 'reuse variable for num of byte written

            ' Windows HID writes take the full report length whatever SendBuffer held. The write
            ' handle is not overlapped and no OVERLAPPED is passed, so this call blocks until the
            ' driver accepts the report.
            Success = WriteFile(WriteHandle, OutputBuffer, Capabilities.OutputReportByteLength, lngBytesReturned, Nothing)

            ' A failed write closes every handle, including the read handle and its event.
            ' CheckDeviceDetected then rescans on its next call.
            If Not Success Then
                CloseAllHandles() ' whatever broke, we lost our handles, so free our open handles
                DeviceDetected = False
            End If
        Catch ex As Exception

        End Try
        Return Success
    End Function
    ''' <summary>
    ''' Each handle is zeroed after closing, so a second call does nothing. DeviceDetected is
    ''' cleared first, so CheckDeviceDetected rescans on its next call.
    ''' </summary>
    Public Sub CloseAllHandles()
        'free our native win API handles
        'so lets leave the same way we entered with none
        DeviceDetected = False
        If Me.HIDHandle <> IntPtr.Zero Then
            Try
                CloseHandle(HIDHandle)
            Catch ex As Exception
            End Try
            HIDHandle = IntPtr.Zero
        End If

        If Me.ReadHandle <> IntPtr.Zero Then
            Try
                CloseHandle(ReadHandle)
            Catch ex As Exception
            End Try
            ReadHandle = IntPtr.Zero
        End If

        If Me.WriteHandle <> IntPtr.Zero Then
            Try
                CloseHandle(WriteHandle)
            Catch ex As Exception
            End Try
            WriteHandle = IntPtr.Zero
        End If

        If InputReport_Overlapped.hEvent <> IntPtr.Zero Then
            Try
                CloseHandle(InputReport_Overlapped.hEvent)
            Catch ex As Exception
            End Try
            InputReport_Overlapped.hEvent = IntPtr.Zero
        End If
    End Sub
    Private Function AsciiStrToUnicode(ByVal strAsc As String) As String
        Dim bytAscBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strAsc)
        Return System.Text.Encoding.Unicode.GetString(bytAscBytes)
    End Function

    ''' <summary>
    ''' DeviceDetected is cleared first, so an exception, which HandleException swallows, leaves a
    ''' False result. On success HIDHandle, ReadHandle and WriteHandle stay open and the report
    ''' buffers are resized.
    ''' </summary>
    Public Function FindTheHid(Optional ByVal strSerialNumber As String = "") As Boolean

        Try


            Dim DetailDataBuffer() As String
            ReDim DetailDataBuffer(127)
            Dim HIDInfo As Boolean
            Dim hidGuid As System.Guid '"{4d1e55b2-f16f-11cf-88cb-001111000030}"
            hidGuid = System.Guid.Empty
            Dim MyDeviceDetected As Boolean = False

            DeviceDetected = False
            ' Get the GUID for all system HIDs from the system.

            HidD_GetHidGuid(hidGuid)


            Dim i As Integer

            MyDeviceDetected = FindDeviceFromGuid(hidGuid, DetailDataBuffer)

            If MyDeviceDetected Then
                i = 0
                Do

                    '  ------------------------------------------------------------------------------------------------
                    '  EXAMINE EACH HID TO FILTER BY SERIAL_NUMBER ( If nothing is passed then it is undifferentiated )
                    '  THIS IS VERY IMPORTANT BECAUSE IF YOU HAVE MORE THEN ONE OF THE SAME PRODUCT WITH DIFFERENT SERIAL NUMBERS
                    '  THEN YOU WILL GET THE FIRST PRODUCT FOUND AND THAT WILL PROBABLY BE WRONG.
                    '  ------------------------------------------------------------------------------------------------
                    ' Obtain a handle to the device object.
                    ' The returned handle is not overlapped, so access is synchronous (non-overlapped).

                    HIDHandle = CreateFile(DetailDataBuffer(i), 0,
                                           EFileShare.FILE_SHARE_READ Or EFileShare.FILE_SHARE_WRITE,
                                           System.IntPtr.Zero, ECreationDisposition.OPEN_EXISTING, 0, System.IntPtr.Zero)

                    If HIDHandle <> System.IntPtr.Zero Then
                        ' Size must be set before HidD_GetAttributes fills the structure. The
                        ' handle was opened with zero access, which is enough for attribute and
                        ' string queries and also works on devices that refuse read or write
                        ' opens.
                        DeviceAttributes.Size = Runtime.InteropServices.Marshal.SizeOf(DeviceAttributes)
                        ' Loads the HIDD_ATTRIBUTES structure with the vendor ID, product ID, and product version number
                        HIDInfo = HidD_GetAttributes(HIDHandle, DeviceAttributes)

                        If HIDInfo Then
                            ' First, we want to make sure this VID and PID match
                            If ((DeviceAttributes.VendorID = MyVendorID) And (DeviceAttributes.ProductID = MyProductID)) Then


                                '  JOB HERE IS TO FIND THE SERIAL NUMBER.  IF IT MATCHES WHAT WE ARE LOOKING FOR THEN DO NOT CLOSE AND CONTINUE BELOW
                                Dim MyDeviceHasSerialNumber As Boolean = False
                                Dim MyDevicesActualSerialNumber As String
                                ' An empty strSerialNumber skips the serial query and accepts the
                                ' first device whose VID and PID match.
                                If strSerialNumber.Length > 0 Then
                                    ' now only do serial number if we have passed in something to look for
                                    MyDevicesActualSerialNumber = Me.HID_GetSerialNumberString()
                                    ' HID_GetSerialNumberString() reads Me.HIDHandle. That is why
                                    ' the candidate handle is stored in the field, not a local,
                                    ' before this check.
                                    If strSerialNumber = MyDevicesActualSerialNumber Then
                                        MyDeviceHasSerialNumber = True
                                    End If
                                Else
                                    MyDeviceHasSerialNumber = True
                                End If


                                If MyDeviceHasSerialNumber Then
                                    ' Both the Vendor ID and Product ID match.
                                    MyDevicePathName = DetailDataBuffer(i) ' save the DevicePathName for OpenHandle
                                    DeviceDetected = True
                                Else
                                    DeviceDetected = False
                                    ' The serial number doesn't match.
                                    HIDInfo = CloseHandle(HIDHandle)
                                End If

                            Else
                                DeviceDetected = False
                                ' The Vendor ID and Product ID don't match.
                                HIDInfo = CloseHandle(HIDHandle)
                            End If

                        Else
                            DeviceDetected = False
                            ' There was a problem in retrieving the information.
                            HIDInfo = CloseHandle(HIDHandle)
                        End If
                    End If
                    ' A handle closed above is forgotten, so no later close can reach a reused value.
                    If Not DeviceDetected Then HIDHandle = System.IntPtr.Zero

                    ' Keep looking until we find the device or there are no devices left to examine.
                    i = i + 1
                Loop Until ((DeviceDetected = True) Or (i = UBound(DetailDataBuffer) + 1))


            End If

            If DeviceDetected Then
                'We found it, do some things with it.
                'Learn about the device and 
                'store attributes that are consistently used
                Capabilities = GetDeviceCapabilities(HIDHandle)
                HIDUsage = GetHIDUsage(Capabilities)
                ' The read handle is overlapped because HID_InputReport waits on an event with a
                ' timeout. The write handle below is synchronous.
                ReadHandle = CreateFile(MyDevicePathName, EFileAccess.GENERIC_READ, EFileShare.FILE_SHARE_READ Or EFileShare.FILE_SHARE_WRITE, System.IntPtr.Zero, ECreationDisposition.OPEN_EXISTING, EFileAttributes.FILE_FLAG_OVERLAPPED, System.IntPtr.Zero)

                ' A device that refuses the open (held exclusively, for example) gives INVALID_HANDLE_VALUE.
                If ReadHandle = System.IntPtr.Zero OrElse ReadHandle = INVALID_HANDLE_VALUE Then
                    DeviceDetected = False
                Else
                    WriteHandle = CreateFile(MyDevicePathName, EFileAccess.GENERIC_WRITE, EFileShare.FILE_SHARE_READ Or EFileShare.FILE_SHARE_WRITE, System.IntPtr.Zero, ECreationDisposition.OPEN_EXISTING, 0, System.IntPtr.Zero)
                    If WriteHandle = INVALID_HANDLE_VALUE Then DeviceDetected = False

                    ' Discards input reports already queued for the read handle, so the first
                    ' HID_InputReport returns a report that arrived after opening.
                    FlushQueue()

                End If

                ' Buffers are sized to exactly the report lengths, e.g. a length of 65 gives
                ' indices 0 to 64. A feature length of 0 gives ReDim(-1), which is an empty array.
                If DeviceDetected Then

                    'Set the Size of the Output Report Buffer
                    If (Not UBound(OutputBuffer) + 1 = Capabilities.OutputReportByteLength) Then ReDim OutputBuffer(Capabilities.OutputReportByteLength - 1)

                    'Set the size of the Input Report Buffer
                    If (Not UBound(InputBuffer) + 1 = Capabilities.InputReportByteLength) Then ReDim InputBuffer(Capabilities.InputReportByteLength - 1)

                    'Set the size of the Feature Report Buffer
                    If Not (UBound(FeatureReportBuffer) + 1 = Capabilities.FeatureReportByteLength) Then ReDim FeatureReportBuffer(Capabilities.FeatureReportByteLength - 1)

                End If

            End If

            FindTheHid = DeviceDetected
        Catch ex As Exception
            HandleException(ex)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Shared and independent of instance state: each matching device is opened, its serial read,
    ''' and its handle closed. A serial is listed once however many boards report it, and boards
    ''' without a serial add a single empty string. A deviceList of Nothing or non-hex IDs throw to
    ''' the caller, because those steps run before the Try.
    ''' </summary>
    Public Shared Function FindTheHidAll(ByVal strMyVendorID As String, ByVal strMyproductID As String, ByRef deviceList As ArrayList) As Int32

        ' Finds all units with the given vendor id and product id and lists their
        ' serial numbers.  This is done to find more then one unit at a time.
        ' For a single unit use FindTheHid Above

        Dim iMyvendorId, iMyProductId As Long
        iMyvendorId = CLng("&H" & strMyVendorID)
        iMyProductId = CLng("&H" & strMyproductID)

        Dim VID As UInt16 = iMyvendorId And &HFFFF
        Dim PID As UInt16 = iMyProductId And &HFFFF

        '  Makes sure the arraylist is empty before it is populated
        deviceList.Clear()

        Try


            Dim DetailDataBuffer() As String
            ReDim DetailDataBuffer(127)
            Dim HIDAttributes As HIDD_ATTRIBUTES
            Dim HIDInfo As Boolean
            Dim hidGuid As System.Guid '"{4d1e55b2-f16f-11cf-88cb-001111000030}"
            hidGuid = System.Guid.Empty
            Dim MyDeviceDetected As Boolean = False
            Dim HIDHandle As IntPtr
            Dim MySerialNumber As String
            Dim Ok As Boolean


            Dim i As Integer

            ' Get the GUID for all system HIDs from the system.

            HidD_GetHidGuid(hidGuid)



            MyDeviceDetected = FindDeviceFromGuid(hidGuid, DetailDataBuffer)

            If MyDeviceDetected Then
                i = 0
                Do

                    ' Obtain a handle to the device object.
                    ' The returned handle is not overlapped, so access is synchronous (non-overlapped).

                    HIDHandle = CreateFile(DetailDataBuffer(i), 0,
                                           EFileShare.FILE_SHARE_READ Or EFileShare.FILE_SHARE_WRITE,
                                           System.IntPtr.Zero, ECreationDisposition.OPEN_EXISTING, 0, System.IntPtr.Zero)

                    If HIDHandle <> System.IntPtr.Zero Then
                        HIDAttributes.Size = Runtime.InteropServices.Marshal.SizeOf(HIDAttributes)
                        ' Loads the HIDD_ATTRIBUTES structure with the vendor ID, product ID, and product version number
                        Ok = HidD_GetAttributes(HIDHandle, HIDAttributes)

                        If Ok Then
                            ' First, we want to make sure this VID and PID match
                            If ((HIDAttributes.VendorID = VID) And (HIDAttributes.ProductID = PID)) Then


                                '  Add the serial number of this unit to the list if it isn't there yet
                                MySerialNumber = HID_GetSerialNumberString(HIDHandle)
                                Dim MyDeviceHasSerialNumber As Boolean = False
                                For Each SerNo As String In deviceList
                                    If SerNo = MySerialNumber Then
                                        MyDeviceHasSerialNumber = True
                                        Exit For
                                    End If
                                Next
                                If Not MyDeviceHasSerialNumber Then deviceList.Add(MySerialNumber)

                                ' The handle is closed for every device, matching or not, so no
                                ' handle stays open after this call.
                                Ok = CloseHandle(HIDHandle)

                            Else
                                Ok = CloseHandle(HIDHandle)
                            End If

                        Else

                            Ok = CloseHandle(HIDHandle)
                        End If
                    End If

                    ' Keep looking until there are no devices left to examine.
                    i = i + 1
                Loop Until (i = UBound(DetailDataBuffer) + 1)

            End If


        Catch ex As Exception
            HandleException(ex)

        End Try
        Return deviceList.Count

    End Function

    Friend Function GetDeviceCapabilities(ByVal deviceHandle As IntPtr) As HIDP_CAPS
        ' ***
        ' API function: HidD_GetPreparsedData

        ' Retrieves a pointer to a top-level collection's preparsed data.

        ' Parameters:
        ' deviceHandle:  handle to a device.  Obtain the handle by calling
        '   CreateFile.
        ' PreparsedData:  Pointer to a pointer.

        ' Returns:
        ' True on success, False on failure.
        ' ***

        'Note: MSDN indicates that HidD_GetPreparsedData
        'supports overlapped I/O.  This appears to be the case in Windows XP
        'but not with Win98SE.

        ' ***
        ' API function: HidP_GetCaps

        ' Find out a device's capabilities.
        ' For standard devices such as joysticks, you can find out the specific
        ' capabilities of the device.
        ' For a custom device where the software knows what the device is capable of,
        ' this call may be unneeded.

        ' Parameters:
        ' PreparsedData:  pointer to the PreparsedData structure returned from
        '   HidD_GetPreparsedData.
        ' Capabilities:  pointer to a HIDP_CAPS structure.
        ' ***

        Dim PreparsedData As IntPtr = Nothing
        Dim bResult As Boolean
        Dim lResult As Int32
        Try

            ' ***
            ' Use the handle returned by CreateFile.
            ' ***

            bResult = HidD_GetPreparsedData(deviceHandle, PreparsedData)
            ' ***
            ' API function: HidP_GetCaps
            ' ***

            ' ***
            ' Use the pointer to the preparsed data that's returned by HidD_GetPreparsedData.
            ' ***

            lResult = HidP_GetCaps(PreparsedData, Capabilities)

            ' ***
            ' API function: HidD_FreePreparsedData
            ' ***

            ' ***
            ' Free the preparsed data so it isn't left behind in memory.
            ' ***

            If lResult <> 0 Then bResult = HidD_FreePreparsedData(PreparsedData)

        Catch ex As Exception
            HandleException(ex)
        End Try
        Return Capabilities

    End Function
    Friend Function GetHIDUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        ' The function returns a short string representing the "usage" of the device.
        ' "Usage" is a defined value in the USB standard that allows the system to

        ' provide automatic setup and configuration of PCs and operating systems and
        ' single-purpose devices.

        Dim Usage As Integer
        Dim HIDUsage As String = ""

        Try

            ' Packs the usage page and usage into one number. Page 1 with usage 2 gives &H102
            ' (mouse), and page 1 with usage 6 gives &H106 (keyboard). Any other pair returns an
            ' empty string.
            Usage = MyCapabilities.UsagePage * 256 + MyCapabilities.Usage
            If Usage = &H102 Then
                HIDUsage = "mouse"
            End If
            If Usage = &H106 Then
                HIDUsage = "keyboard"
            End If

        Catch ex As Exception
            HandleException(ex)
        End Try

        Return HIDUsage

    End Function


    ''' <summary>
    ''' The event is auto-reset and created signaled. ReadFile resets it to nonsignaled when a read
    ''' begins, so the wait in HID_InputReport still waits for that read to complete.
    ''' </summary>
    Public Sub PrepareForOverlappedInputReport()

        ' ***
        ' API function: CreateEvent

        ' Creates an event object.

        ' Returns: a handle to the event object

        ' ***

        ' ***
        ' API function:  WaitForSingleObject (not called in this procedure)

        ' used with overlapped ReadFiles

        ' Returns when one of the following occurs:
        ' -- The read operation is complete and data is available.
        ' -- The timeout period has elapsed.

        ' Requires a handle to the event object created with CreateEvent,
        ' and a timeout value.


        Try
            ' ***
            ' Create an event object
            ' use a single overlapped structure for ReadFile
            ' ***


            InputReport_Overlapped.hEvent = CreateEvent(System.IntPtr.Zero, False, True, "")

            InputReport_Overlapped.Offset = 0
            InputReport_Overlapped.OffsetHigh = 0
            InputReport_Overlapped.Internal = 0
            InputReport_Overlapped.InternalHigh = 0

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Returns True if at least one interface was enumerated. Paths are written from index 0 in
    ''' enumeration order. DIGCF_PRESENT limits the list to devices attached now.
    ''' </summary>
    Private Shared Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        Dim hDevInfo As IntPtr
        Dim DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim BufferSize As Int32
        Dim Result As Boolean
        Dim exitLoop As Boolean
        Dim DeviceInterfaceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA
        Dim MemberIndex As Int32
        Dim TempDevicePathName As String
        Dim BufferCount As Integer
        Dim CopyBuffer As IntPtr
        Dim AddressNodeName As IntPtr

        FindDeviceFromGuid = False

        Try

            ' ***
            ' API function: SetupDiGetClassDevs
            ' Returns a handle to a device information set for all installed devices.
            ' Requires:
            '	the class GUID returned by HidD_GetHidGuid
            '	NULL to select all devices
            '	NULL for a parent window
            '	DIGCF_PRESENT to return only devices that are currently present in a system.
            ' and
            '	DIGCF_DEVICEINTERFACE for  access GUID.
            ' ***

            hDevInfo = SetupDiGetClassDevs(myGuid, System.IntPtr.Zero,
                System.IntPtr.Zero,
                &H2 Or &H10) ' DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE

            FindDeviceFromGuid = False
            MemberIndex = 0

            ' ***
            ' API function: SetupDiEnumDeviceInterfaces
            ' On return, DeviceInterfaceData contains the handle to a
            ' SP_DEVICE_INTERFACE_DATA structure for a detected device.
            ' Requires:
            '	The DeviceInfoSet returned in SetupDiGetClassDevs.
            '	The HidGuid returned in HidD_GetHidGuid.
            '	An index to specify a device.
            ' ***

            'On API failure, the return value is false and GetLastError()
            ' returns ERROR_NO_MORE_ITEMS when all the devices have been enumerated.

            Do
                DeviceInterfaceData.cbSize = Runtime.InteropServices.Marshal.SizeOf(DeviceInterfaceData)

                Result = SetupDiEnumDeviceInterfaces(hDevInfo, 0,
                    myGuid, MemberIndex, DeviceInterfaceData)

                'Is there another device to examine?
                If Result = False Then
                    exitLoop = True
                Else
                    ' Yes, get the device interface detail data

                    '
                    ' API function: SetupDiGetDeviceInterfaceDetail
                    ' Gets an SP_DEVICE_INTERFACE_DETAIL_DATA structure
                    ' containing information about a device.
                    ' To get the structure, call this function twice.
                    ' The first time, get the length of the detail data structure.
                    ' Allocate memory for the structure and call the function again,
                    ' this time passing it the pointer to the DeviceDetailData structure.

                    ' Errors: ERROR_INSUFFICIENT_BUFFER, ERROR_INVALID_USER_BUFFER

                    DeviceInterfaceDetailData = Nothing

                    ' First Call checks against Guid and stores the Struct Size of NEXT call
                    Result = SetupDiGetDeviceInterfaceDetail(hDevInfo, DeviceInterfaceData,
                        System.IntPtr.Zero, 0,
                        BufferSize, System.IntPtr.Zero)

                    DeviceInterfaceDetailData.cbSize = Runtime.InteropServices.Marshal.SizeOf(DeviceInterfaceDetailData)

                    ' Allocate memory for the SP_DEVICE_INTERFACE_DETAIL_DATA structure using
                    ' the returned buffer size.
                    CopyBuffer = Runtime.InteropServices.Marshal.AllocHGlobal(BufferSize)

                    ' Store cbSize in the first bytes of the array.  The number of bytes varies
                    If IntPtr.Size = 8 Then
                        ' cbSize must hold the native size of SP_DEVICE_INTERFACE_DETAIL_DATA, not
                        ' the buffer size. That is 8 on 64-bit because of padding, and 4 plus one
                        ' character on 32-bit, e.g. 4 + 2 = 6 for Unicode. Any other value makes
                        ' the second call fail.
                        BufferCount = 8
                    Else
                        BufferCount = 4 + System.Runtime.InteropServices.Marshal.SystemDefaultCharSize
                    End If

                    Runtime.InteropServices.Marshal.WriteInt32(CopyBuffer, BufferCount)

                    'Call SetupDiGetDeviceInterfaceDetail again.
                    'This time, pass a ptr to the DeviceInterfaceDetailData structure
                    'and the returned required buffer size.
                    Result = SetupDiGetDeviceInterfaceDetail(hDevInfo, DeviceInterfaceData,
                        CopyBuffer, BufferSize,
                        BufferSize, System.IntPtr.Zero)

                    ' The device path name follows cbSize
                    AddressNodeName = New IntPtr(CopyBuffer.ToInt64() + 4)
                    ' The device path begins right after the 4-byte cbSize DWORD on both 32-bit
                    ' and 64-bit builds, so the offset is always 4 even though the cbSize value
                    ' differs. PtrToStringAuto copies the text into a managed string, which is why
                    ' the unmanaged buffer can be freed below.
                    TempDevicePathName = Runtime.InteropServices.Marshal.PtrToStringAuto(AddressNodeName)

                    ' The array holds 128 paths. A 129th interface throws here, and the Catch
                    ' returns whatever flag was set so far.
                    devicePathName(MemberIndex) = TempDevicePathName

                    Runtime.InteropServices.Marshal.FreeHGlobal(CopyBuffer)

                    FindDeviceFromGuid = True

                End If

                ' Keep looking until there are no devices left to examine.
                MemberIndex = MemberIndex + 1
            Loop Until exitLoop = True
            ' Trims the array after enumeration. With three interfaces, indices 0 to 2 are filled
            ' and index 3 ends the loop, leaving MemberIndex at 4. The array becomes 0 to 3 and
            ' its last slot stays Nothing. Callers loop to UBound + 1.
            ReDim Preserve devicePathName(MemberIndex - 1)


            ' **************************************************
            ' API function: SetupDiDestroyDeviceInfoList

            ' Frees the memory reserved for the DeviceInfoSet returned by SetupDiGetClassDevs.
            ' Requires only the DeviceInfoSet.
            ' **************************************************
            SetupDiDestroyDeviceInfoList(hDevInfo)

            Return FindDeviceFromGuid

        Catch ex As Exception
            HandleException(ex)
            Return FindDeviceFromGuid
        End Try

    End Function

    Friend Function FlushQueue() As Boolean
        Try
            ' ***
            ' API Function: HidD_FlushQueue
            ' Purpose: removes any Input Reports waiting in the buffer.
            ' Parameters: a handle to a device.
            ' Returns: True on success, False on failure.
            ' ***

            Return HidD_FlushQueue(ReadHandle)

        Catch ex As Exception
            HandleException(ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Has no effect: every exception routed here is discarded. Callers see failures only as False,
    ''' 0 or an empty result.
    ''' </summary>
    Public Shared Sub HandleException(ByVal ex As Exception)

        Try
        Finally

        End Try
    End Sub

End Class
