' Windows API functions that HIDClass calls (kernel32, setupapi, hid.dll). Left out where HidStub is
' set (TorviMex.vbproj), which compiles the stand-in in stubs/HidStack instead.
Partial Module FileIOApiDeclarations
    ''' <summary>
    ''' When the open fails, the result is INVALID_HANDLE_VALUE, not an exception.
    ''' </summary>
    Public Declare Auto Function CreateFile Lib "kernel32" (ByVal lpFileName As String, ByVal dwDesiredAccess As EFileAccess, ByVal dwShareMode As EFileShare, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As ECreationDisposition, ByVal dwFlagsAndAttributes As EFileAttributes, ByVal hTemplateFile As IntPtr) As IntPtr
    ''' <summary>
    ''' On a handle opened with FILE_FLAG_OVERLAPPED, a read can return False while still pending.
    ''' The event in lpOverlapped.hEvent is signalled once the report is in lpBuffer, so the buffer
    ''' must stay alive until then.
    ''' </summary>
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef lpNumberOfBytesRead As Int32, ByRef lpOverlapped As OVERLAPPED) As Boolean
    ''' <summary>
    ''' For a HID device, the buffer is a whole output report whose first byte is the report id.
    ''' </summary>
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef lpNumberOfBytesWritten As Int32, ByVal lpOverlapped As IntPtr) As Boolean
    ''' <summary>
    ''' bManualReset decides whether a satisfied wait clears the event on its own or whether the
    ''' event stays set until it is reset.
    ''' </summary>
    Public Declare Auto Function CreateEvent Lib "kernel32" (ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
    ''' <summary>
    ''' Gives 0 when the object is signalled, &amp;H102 when dwMilliseconds pass first and -1 on
    ''' failure.
    ''' </summary>
    Public Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Int32) As Int32
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean
    ''' <summary>
    ''' Cancels the handle's pending I/O, so the buffer of a read that timed out is not filled
    ''' later.
    ''' </summary>
    Public Declare Function CancelIo Lib "kernel32" (ByVal hFile As IntPtr) As Boolean
End Module

Partial Module DeviceManagementApiDeclarations
    ''' <summary>
    ''' The set this returns must be freed with SetupDiDestroyDeviceInfoList.
    ''' </summary>
    Public Declare Auto Function SetupDiGetClassDevs Lib "setupapi.dll" (ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    ''' <summary>
    ''' Gives False once MemberIndex passes the last interface, so callers count up from 0 until it
    ''' does.
    ''' </summary>
    Public Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    ''' <summary>
    ''' Called twice: first with no buffer to learn RequiredSize, then with a buffer of that size,
    ''' where the path follows cbSize.
    ''' </summary>
    Public Declare Auto Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    Public Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean
End Module

Partial Module HidApiDeclarations
    ' The HidD_ functions return a one-byte BOOLEAN.
    Public Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As Guid)
    ''' <summary>
    ''' Fills in the vendor and product ids used to pick out the board.
    ''' </summary>
    Public Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean
    ''' <summary>
    ''' Buffer is the first byte of an array, so the string is written across the whole array;
    ''' BufferLength is in bytes.
    ''' </summary>
    Public Declare Function HidD_GetManufacturerString Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    Public Declare Function HidD_GetProductString Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    Public Declare Function HidD_GetSerialNumberString Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef Buffer As Byte, ByVal BufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    Public Declare Function HidD_GetPreparsedData Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    ''' <summary>
    ''' Returns an NTSTATUS-style code in which &amp;H110000 means success. The preparsed data must
    ''' then be freed with HidD_FreePreparsedData.
    ''' </summary>
    Public Declare Function HidP_GetCaps Lib "hid.dll" (ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    Public Declare Function HidD_FreePreparsedData Lib "hid.dll" (ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    ''' <summary>
    ''' Drops the input reports already buffered for the handle.
    ''' </summary>
    Public Declare Function HidD_FlushQueue Lib "hid.dll" (ByVal HidDeviceObject As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
End Module
