<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs on the virtual cable of stubs/virtual-port.sh, under Xvfb: see the README.
Public Class MySerialTests
    ''' <summary>
    ''' This is the end the program opens; Device opens the other end, ttyMySerial1, of the same
    ''' virtual cable.
    ''' </summary>
    Private Const ProgramEnd As String = "/tmp/ttyMySerial0"

    Private Function Device() As IO.Ports.SerialPort
        ' A ReadTimeout of 3000 ms makes ReadByte throw rather than hang when nothing arrives.
        Dim Dev As New IO.Ports.SerialPort("/tmp/ttyMySerial1", 9600) With {.ReadTimeout = 3000}

        Dev.Open()
        Dev.DiscardInBuffer()
        Return Dev
    End Function

    Private Function Opened() As Form1
        Dim F As New Form1

        ' The form is shown first: PerformClick acts only on a button that can be selected, and
        ' BeginInvoke needs the window's handle.
        F.Show()
        F.ComboBoxPort.Text = ProgramEnd
        F.ComboBoxDelimiter.SelectedIndex = 3
        F.ButtonOpen.PerformClick()
        Return F
    End Function

    Private Sub WaitFor(ByVal Done As Func(Of Boolean))
        Dim Until As Date = Now.AddSeconds(3)

        ' The test runs on the window's thread, so DoEvents must pump messages for the BeginInvoke
        ' calls to run; after 3 s the final Assert fails.
        Do Until Done() OrElse Now > Until
            Application.DoEvents()
        Loop
        Assert.True(Done())
    End Sub

    <Fact>
    Public Sub WindowOpensSendsAndCloses()
        Using Dev = Device(), F = Opened()
            F.RadioButtonHEX.Checked = True
            F.TextBoxSend.Text = "AT"
            F.ButtonSend.PerformClick()
            Assert.Equal({&H41, &H54, 13, 10}, {Dev.ReadByte(), Dev.ReadByte(), Dev.ReadByte(), Dev.ReadByte()})
            WaitFor(Function() F.TextBoxLog.Text.Contains("Send: 41 54 0D 0A"))
            F.ButtonClose.PerformClick()
            Assert.True(F.ButtonOpen.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub WindowShowsReceivedMessages()
        Using Dev = Device(), F = Opened()
            Dev.Write("HI" & vbCrLf & "OK")
            WaitFor(Function() F.TextBoxLog.Text.Contains("Receive: OK"))
            ' HI ends at the CR+LF delimiter; OK has none and is logged only after the 50 ms
            ' default silence timeout, so HI must come first.
            Assert.InRange(F.TextBoxLog.Text.IndexOf("Receive: HI" & vbCrLf), 0, F.TextBoxLog.Text.IndexOf("Receive: OK") - 1)
            F.RadioButtonHEX.Checked = True
            Dev.Write("HI" & vbCrLf)
            ' HEX is set after opening, yet it applies at once, since ShowReceived reads the
            ' button for each message.
            WaitFor(Function() F.TextBoxLog.Text.Contains("Receive: 48 49 0D 0A"))
            F.ButtonClose.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub SendEscapesHexOutsideQuotesAndAppendsDelimiterAfterPrintableText()
        Dim Lines As New List(Of String)

        Using Dev = Device(), F = Opened()
            AddHandler F.MyPort.DataSend, Sub(PortN As String, Msg As String) Lines.Add(Msg)
            ' Sent reads the last line straight after SendMessage returns, so these checks need
            ' DataSend raised before it returns.
            Dim Sent = Function(Text As String)
                           F.MyPort.SendMessage(Text)
                           Return Lines.Last()
                       End Function
            F.RadioButtonHEX.Checked = True
            ' Outside quotes 0x0D becomes byte 13, and text ending in such a byte gets no
            ' delimiter.
            Assert.Equal("Send: 41 42 0D ", Sent("AB0x0D"))
            ' Inside quotes 0x41 is kept as four characters and the CR+LF delimiter is added.
            Assert.Equal("Send: 22 30 78 34 31 22 0D 0A ", Sent("""0x41"""))
            Assert.Equal("Send: 0D 0A ", Sent(""))
            Assert.Equal("Send: 2B 2B 2B ", Sent("+++"))
            Assert.Equal("Send: 41 09 ", Sent("A" & vbTab))
            F.RadioButtonHEX.Checked = False
            Assert.Equal("Send: AT", Sent("AT"))
            Assert.Equal("Send: " & New String("A"c, 1100), Sent(New String("A"c, 1100)))
            F.ButtonClose.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub PortOpenThrowsForMissingPort()
        Assert.ThrowsAny(Of IO.IOException)(Sub() Call New MyRS232().PortOpen("/tmp/ttyMySerialNone", 9600))
    End Sub

    Private Function Receive(ByVal Delimiter() As Byte, ByVal Tau As Integer, ByVal Pause As Integer, ByVal ParamArray Chunks() As String) As String()
        Dim Got As New Collections.Concurrent.ConcurrentQueue(Of String)
        Dim Port As New MyRS232 With {.EndDelimiter = Delimiter, .EndDelimiterLen = Delimiter.Length, .NUTau = Tau}

        ' Events arrive on other threads, hence the concurrent queue, and the text is decoded at
        ' once because Msg is reused.
        AddHandler Port.NewDataReceived, Sub(MsgLen As UShort, Msg() As Byte) Got.Enqueue(Text.Encoding.ASCII.GetString(Msg, 0, MsgLen))
        Using Dev = Device()
            Port.PortOpen(ProgramEnd, 9600)
            For Each Chunk In Chunks
                Dev.Write(Chunk)
                Threading.Thread.Sleep(Pause)
            Next
            Threading.Thread.Sleep(300)
            Port.PortClose()
        End Using
        Return Got.ToArray()
    End Function

    <Fact>
    Public Sub ReceiveEndsMessagesAtDelimiterFullBufferOrSilence()
        Assert.Equal({"A" & vbLf, "B" & vbLf}, Receive({10}, 5000, 300, "A" & vbLf & "B" & vbLf))
        ' A lone CR does not end a CR+LF message, even when the LF arrives in a later chunk 300 ms
        ' on.
        Assert.Equal({"A" & vbCr & "B" & vbCrLf}, Receive({13, 10}, 5000, 300, "A" & vbCr & "B" & vbCr, vbLf))
        ' The 2 after X starts a partial match that fails; the message ends only at the full 1, 2,
        ' 3.
        Assert.Equal({"X" & Chr(2) & Chr(1) & Chr(2) & Chr(3)}, Receive({1, 2, 3}, 5000, 300, "X" & Chr(2), Chr(1) & Chr(2) & Chr(3)))
        ' With no delimiter and a 5 s timeout, 1025 bytes yield one full 1024-byte message; the
        ' last byte is not reported before the port closes.
        Assert.Equal({New String("a"c, 1024)}, Receive({}, 5000, 300, New String("a"c, 1025)))
        ' With no delimiter the LF is plain data; each chunk is ended by the 50 ms silence, since
        ' the pause is 300 ms.
        Assert.Equal({"A" & vbLf & "B", "C"}, Receive({}, 50, 300, "A" & vbLf & "B", "C"))
        ' Bytes that arrive while the silence timer flushes are neither lost nor repeated.
        Dim Chunks = Enumerable.Range(0, 1000).Select(Function(i) ChrW(65 + i Mod 26).ToString()).ToArray()
        Assert.Equal(String.Concat(Chunks), String.Concat(Receive({}, 5, 1, Chunks)))
    End Sub
End Class
