''' <summary>
''' Runs a background loop that raises ThreadDoLoop over and over while a running event stays set.
''' Start sets that event before starting the thread, and Close resets it, so the loop exits at its
''' next 100 ms wait and then sets evt_Exited.
''' </summary>
Class clsThreadComm

    Public Event ThreadDoLoop()

    '*** Members    
    Private m_Thread As Threading.Thread
    Private evt_Running As New Threading.ManualResetEvent(False)
    Private evt_Exited As New Threading.ManualResetEvent(False)

    Public Function Start() As Boolean
        m_Thread = New Threading.Thread(AddressOf ThreadProc)
        evt_Running.Set()
        m_Thread.Start()

        Return True
    End Function

    Public Sub Close()
        evt_Running.Reset()
    End Sub

    Private Sub ThreadProc()
        evt_Exited.Reset()

        While True
            If evt_Running.WaitOne(100) = False Then
                Exit While
            End If

            RaiseEvent ThreadDoLoop()
        End While

        evt_Exited.Set()
    End Sub

End Class
