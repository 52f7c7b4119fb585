' Lists the boards, opens each, sends it the line given on the command line and prints the reports
' that come back, then closes the boards.
Module Example

    Sub Main(ByVal args() As String)
        Dim serials As New ArrayList
        Dim boards As New ArrayList
        Console.WriteLine("{0} board(s)", Device.searchDevices(serials))
        For Each serial As String In serials
            Dim board As New Device(serial)
            AddHandler board.reportString, AddressOf PrintReport
            board.writeString(String.Join(" ", args))
            boards.Add(board)
        Next
        Threading.Thread.Sleep(1000)
        For Each board As Device In boards
            board.Close()
        Next
    End Sub

    Private Sub PrintReport(ByVal serialNumber As String, ByRef str As String)
        Console.WriteLine("{0}: {1}", serialNumber, str.TrimEnd(ChrW(0)))
    End Sub

End Module
