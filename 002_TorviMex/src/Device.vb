''****   USB-HID class
Public Class Device

    Public Const MAX_RETRY_COUNT As Integer = 50
    ''' <summary>
    ''' Payload bytes per output report; writeData cuts data into chunks of this size.
    ''' </summary>
    Public Const MAX_DATA_SIZE As Integer = 7

    Private m_Thread As clsThreadComm
    Private m_Task As clsThreadTask

    Public Const usbVid As String = "2156"
    Public Const usbPid As String = "0801"

    Private mSerialNumber As String
    Private usbIndex As Integer

    Public Const REPORT_ID_INPUTREPORT_A As Integer = &H14
    Public Const REPORT_ID_INPUTREPORT_B As Integer = &H17
    Public Const REPORT_ID_DATAREAD As Integer = &H28


    Private m_Device As HIDClass
    ''' <summary>
    ''' Bound to the task's monitor method and invoked by DeviceReceiveHander on each tick of the
    ''' poll thread.
    ''' </summary>
    Private m_InputHandler As dlInputDataMonitorHander
    Public evt_ReadData As System.Threading.ManualResetEvent
    Public readData As Byte()
    Public rwlock_Hid As System.Threading.ReaderWriterLock


    Public Event reportData(ByVal SerialNumber As String, ByRef Data() As Byte)
    Public Event reportString(ByVal SerialNumber As String, ByRef str As String)
    Friend Delegate Sub dlInputDataMonitorHander()

    Public Sub New(ByVal serialNumber As String)
        ' Opens the board with this serial number, as listed by searchDevices, and starts polling it.
        mSerialNumber = serialNumber
        m_Device = New HIDClass
        m_Device.OpenHID(usbVid, usbPid, serialNumber)
        m_Task = New clsThreadTask
        m_Task.setDevice(Me)
        m_InputHandler = AddressOf m_Task.InputDataMonitorHander
        m_Thread = New clsThreadComm
        ' Both handlers are attached before the thread starts, so the first tick already reads and
        ' passes reports on, and this object's events are raised on the poll thread.
        AddHandler m_Thread.ThreadDoLoop, AddressOf DeviceReceiveHander
        AddHandler m_Task.ReportDataReceived, AddressOf ReportDataReceived
        m_Thread.Start()
    End Sub

    Public Sub Close()
        ' Clearing the running event ends the poll loop at its next wait, within about 100 ms, and
        ' this call returns without waiting for that.
        m_Thread.Close()
        RemoveHandler m_Thread.ThreadDoLoop, AddressOf DeviceReceiveHander
        RemoveHandler m_Task.ReportDataReceived, AddressOf ReportDataReceived

        m_Device.CloseHID()
    End Sub

    Public Shared Function searchDevices(ByRef deviceSerialNumberList As ArrayList) As Integer
        ' Shared, so it needs no open device, and it searches with the same VID and PID that New
        ' opens.
        Return HIDClass.FindTheHidAll(usbVid, usbPid, deviceSerialNumberList)
    End Function

    Public Function checkDeviceOpen() As Boolean
        Return m_Device.CheckDeviceDetected(False)
    End Function

    Public Function checkExist() As Boolean
        Return checkDeviceOpen()
    End Function

    ''' <summary>
    ''' Sends data as consecutive 7-byte reports, so 17 bytes go out as 7, 7 and 3, the last
    ''' zero-padded to 7. The first failed report ends the loop with False after earlier chunks were
    ''' already sent, and an empty array sends nothing and returns True.
    ''' </summary>
    Public Function writeData(ByRef data() As Byte) As Boolean
        Dim remainderSize As Integer = data.Length
        Dim data_pos As Integer = 0
        Dim bytesToWrite As Integer = 0
        Dim buffer(MAX_DATA_SIZE - 1) As Byte
        Dim bRet As Boolean = True

        Do
            bytesToWrite = remainderSize
            If bytesToWrite > MAX_DATA_SIZE Then
                bytesToWrite = MAX_DATA_SIZE
            End If

            If bytesToWrite > 0 Then
                ' Clearing first keeps bytes of the previous chunk out of a short final chunk.
                Array.Clear(buffer, 0, buffer.Length)
                Array.Copy(data, data_pos, buffer, 0, bytesToWrite)
                If outputDataSinglePacket(buffer) = False Then
                    bRet = False
                    Exit Do
                End If

                data_pos += bytesToWrite
                remainderSize -= bytesToWrite
            End If
        Loop While remainderSize > 0

        Return bRet
    End Function

    Public Function writeString(ByRef str As String) As Boolean
        ' Rejects empty text, unlike writeData with an empty array, and characters outside ASCII
        ' are encoded as question marks.
        If str.Length = 0 Then Return False

        ''' Serialize the string to raw binary array
        Dim data = System.Text.Encoding.ASCII.GetBytes(str)
        Return writeData(data)
    End Function

    Private Sub DeviceReceiveHander()
        If Not IsNothing(m_InputHandler) Then
            m_InputHandler()
        End If
    End Sub

    Friend Function readInput(ByRef reportData() As Byte) As Boolean
        Dim bRet As Boolean = False
        If checkDeviceOpen() Then
            ' The buffer takes the device's input report length and all of it is copied, so
            ' reportData must be at least that long or Array.Copy throws; a read returning 0 or
            ' less leaves reportData untouched.
            Dim buffer(m_Device.GetInputLength - 1) As Byte
            If m_Device.HID_InputReport(buffer, 2000) > 0 Then
                Array.Copy(buffer, 0, reportData, 0, buffer.Length)
                bRet = True
            End If
        End If
        Return bRet
    End Function

    Friend Function outputReport(ByVal rid As Byte, ByRef data() As Byte) As Boolean
        Dim bRet As Boolean = False
        If m_Device.HID_OutputReport(rid, data) Then
            bRet = True
        End If
        Return bRet
    End Function

    Private Sub ReportDataReceived(ByVal reportId As Byte, ByRef reportData() As Byte)
        ' The report ID is already stripped here, and both events carry the same bytes, raw and as
        ' ASCII text.
        Dim strOut As String = System.Text.Encoding.ASCII.GetString(reportData)
        RaiseEvent reportData(mSerialNumber, reportData)
        RaiseEvent reportString(mSerialNumber, strOut)
    End Sub

    Private Function outputDataSinglePacket(ByRef data() As Byte) As Boolean
        ' Every chunk is sent with report ID 1.
        If outputReport(&H1, data) Then
            Return True
        End If

        Return False
    End Function

End Class
''****

'' Notes:
'' http://support.microsoft.com/kb/218882
