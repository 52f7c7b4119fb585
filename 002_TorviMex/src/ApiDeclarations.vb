' Structures, enums and constants of the Windows API that HIDClass uses. They are compiled in every
' build; the functions are in ApiDeclarations.Windows.vb, or in the HidStack stand-in where HidStub
' is set.
Partial Module FileIOApiDeclarations

    ' What CreateFile gives when the open fails.
    Public ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>
    ''' This structure is passed by reference, so the order and size of its fields must match the
    ''' native layout. hEvent carries the event that signals completion.
    ''' </summary>
    Public Structure OVERLAPPED
        Public Internal As IntPtr
        Public InternalHigh As IntPtr
        Public Offset As Int32
        Public OffsetHigh As Int32
        Public hEvent As IntPtr
    End Structure

    Public Enum EFileAccess
        ''' <summary>
        ''' As an Integer this value is negative, but its bit pattern is the one the API expects.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
    End Enum

    Public Enum EFileShare
        FILE_SHARE_READ = &H1
        FILE_SHARE_WRITE = &H2
    End Enum

    Public Enum ECreationDisposition
        ''' <summary>
        ''' The open fails if the path does not exist; it creates nothing.
        ''' </summary>
        OPEN_EXISTING = 3
    End Enum

    Public Enum EFileAttributes
        ''' <summary>
        ''' Reads on the handle return at once and finish later through the OVERLAPPED event.
        ''' </summary>
        FILE_FLAG_OVERLAPPED = &H40000000
    End Enum

End Module

Partial Module DeviceManagementApiDeclarations

    ''' <summary>
    ''' cbSize must be set to the structure's size before the enumeration call.
    ''' </summary>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' In native memory the path follows cbSize directly, at offset 4.
    ''' </summary>
    Public Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Public cbSize As Int32
        Public DevicePath As String
    End Structure

End Module

Partial Module HidApiDeclarations

    ''' <summary>
    ''' Size must be set to the structure's size before HidD_GetAttributes.
    ''' </summary>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    Public Structure HIDP_CAPS
        Public Usage As UInt16
        Public UsagePage As UInt16
        Public InputReportByteLength As UInt16
        Public OutputReportByteLength As UInt16
        Public FeatureReportByteLength As UInt16
        ''' <summary>
        ''' The 17 reserved words keep the counts that follow at their native offsets. The report
        ''' lengths above include the report-id byte, so the tests' 8 means an id plus seven data
        ''' bytes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As UInt16
        Public NumberLinkCollectionNodes As UInt16
        Public NumberInputButtonCaps As UInt16
        Public NumberInputValueCaps As UInt16
        Public NumberInputDataIndices As UInt16
        Public NumberOutputButtonCaps As UInt16
        Public NumberOutputValueCaps As UInt16
        Public NumberOutputDataIndices As UInt16
        Public NumberFeatureButtonCaps As UInt16
        Public NumberFeatureValueCaps As UInt16
        Public NumberFeatureDataIndices As UInt16
    End Structure

End Module
