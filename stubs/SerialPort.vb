''' <summary>
''' Stand-in for what Mono's SerialPort lacks: it never raises DataReceived. This port, compiled
''' only off Windows, leaves all else to Mono's and raises the event from a thread that watches
''' BytesToRead while the port is open.
''' </summary>
Friend Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Shadows Event DataReceived As SerialDataReceivedEventHandler

    Public Shadows Sub Open()
        MyBase.Open()
        Dim Watcher As New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
        Watcher.Start()
    End Sub

    Private Sub Watch()
        Try
            Do While IsOpen
                If BytesToRead > 0 Then RaiseEvent DataReceived(Me, Nothing)
                Threading.Thread.Sleep(5)
            Loop
        Catch ex As Exception
            ' The port closed while it was read.
        End Try
    End Sub
End Class
