''' <summary>
''' Reads one input report per poll tick from its Device, splits off byte 0 as the report ID and
''' raises ReportDataReceived with the rest. Until setDevice is called each tick does nothing, and
''' it sleeps 10 ms after a report and 200 ms after a failed read.
''' </summary>
Class clsThreadTask

    Private m_Device As Device
    Public Event ReportDataReceived(ByVal reportId As Byte, ByRef reportData As Byte())
    Dim inputBuffer(7) As Byte

    Public Sub New()
        m_Device = Nothing
    End Sub

    Public Sub setDevice(ByRef device As Device)
        m_Device = device
    End Sub

    Public Sub InputDataMonitorHander()
        If Not IsNothing(m_Device) Then
            If m_Device.readInput(inputBuffer) Then
                Dim report_id = inputBuffer(0)
                ' With the 8-byte inputBuffer, report_data holds bytes 1 to 7.
                Dim report_data(inputBuffer.Length - 2) As Byte
                Array.Copy(inputBuffer, 1, report_data, 0, report_data.Length)

                RaiseEvent ReportDataReceived(report_id, report_data)
                Threading.Thread.Sleep(10)
            Else
                Threading.Thread.Sleep(200)
            End If
        End If
    End Sub

End Class
