Imports System.IO.Ports
Imports System.Windows.Forms


Public Class MyRS232
    Inherits Form

    Private Structure Msg
        Public bytes() As Byte
        Public len As UShort
    End Structure

    Public Event DataSend(ByVal PortN As String, ByVal Msg As String)
    ''' <summary>
    ''' Handlers receive the shared receive buffer itself, which later bytes overwrite, so only the
    ''' first MsgLen bytes are valid and should be copied before returning.
    ''' </summary>
    Public Event NewDataReceived(ByVal MsgLen As UShort, ByVal Msg() As Byte)
    Public Event ComNotOpen()

    Public objForm As Object

    ''' <summary>
    ''' Indexes 0 to 1024 give 1025 slots, but the buffer is flushed when 1024 bytes are stored. The
    ''' array also serves as the lock shared by the receive handler and the timer.
    ''' </summary>
    Dim RSInMsg(1024) As Byte
    Dim RSInLen As UShort = 0
    Dim Delimiter(3) As Byte
    Dim Delimiterlen As UShort = 0
    Private WithEvents MySerialPort As New SerialPort
    Private WithEvents MyTimer As New Timers.Timer
    ''' <summary>
    ''' Timer interval in milliseconds. PortOpen reads it, so NUTau must be set before PortOpen to
    ''' take effect.
    ''' </summary>
    Dim Tau As Integer = 50

    Public WriteOnly Property EndDelimiter As Byte()
        Set(value As Byte())
            ' Only the first EndDelimiterLen bytes are matched; both properties must be set
            ' together.
            Delimiter = value
        End Set
    End Property

    Public WriteOnly Property EndDelimiterLen As UShort
        Set(value As UShort)
            Delimiterlen = value
        End Set
    End Property

    Public WriteOnly Property NUTau As Integer
        Set(value As Integer)
            Tau = value
        End Set
    End Property


    Public Sub PortOpen(ByVal PortName As String, ByVal BRset As Integer)
        Try
            With MySerialPort
                .PortName = PortName
                .BaudRate = BRset
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
                .Handshake = Handshake.None
                .RtsEnable = False

                .Encoding = System.Text.Encoding.UTF8

            End With

            MySerialPort.Open()

        Catch ex As Exception

            Throw
        End Try

        ' Reached only when Open succeeded. With AutoReset off, each Start gives a single Elapsed
        ' event.
        MyTimer.Interval = Tau
        MyTimer.AutoReset = False


    End Sub


    ''' <summary>
    ''' Runs on a serial-port worker thread and drains every available byte into the buffer. A
    ''' message is raised on a full buffer or a matched end delimiter. Stopping the timer first
    ''' prevents an idle flush mid-read, and restarting it afterward flushes a partial message after
    ''' Tau ms of silence.
    ''' </summary>
    Private Sub MySerialPortDataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles MySerialPort.DataReceived
        Dim bytes As Byte
        Try

            MyTimer.Stop()
            SyncLock RSInMsg
            Do
                bytes = CType(MySerialPort.ReadByte(), Byte)
                RSInMsg(RSInLen) = bytes
                RSInLen += 1
                If RSInLen = 1024 Then
                    RaiseEvent NewDataReceived(RSInLen, RSInMsg)
                    RSInLen = 0
                End If

                ' A delimiter length of 1 to 3 selects a case; 0 or more than 3 falls to Case
                ' Else, so only full buffers and the idle timer end a message.
                Select Case Delimiterlen - 1
                    Case 0
                        If RSInLen > 0 AndAlso bytes = Delimiter(0) Then
                            RaiseEvent NewDataReceived(RSInLen, RSInMsg)
                            RSInLen = 0
                        End If
                    Case 1
                        If bytes = Delimiter(1) Then
                            ' The byte just stored sits at RSInLen-1, so RSInLen-2 is the one
                            ' before it. With CR LF and "AB" CR LF, the LF matches, index 2 holds
                            ' CR, and 4 bytes including the delimiter are raised.
                            If RSInLen > 1 AndAlso RSInMsg(RSInLen - 2) = Delimiter(0) Then
                                RaiseEvent NewDataReceived(RSInLen, RSInMsg)
                                RSInLen = 0
                            End If
                        End If
                    Case 2
                        If bytes = Delimiter(2) Then
                            If RSInLen > 2 AndAlso RSInMsg(RSInLen - 2) = Delimiter(1) AndAlso RSInMsg(RSInLen - 3) = Delimiter(0) Then
                                RaiseEvent NewDataReceived(RSInLen, RSInMsg)
                                RSInLen = 0
                            End If
                        End If
                    Case Else
                End Select

            Loop While (MySerialPort.BytesToRead <> 0)
            End SyncLock
            MyTimer.Start()


        Catch ex As Exception
            ' ComNotOpen is raised only when the box is closed with OK.
            If MessageBox.Show("Can't read from " & MySerialPort.PortName) = Windows.Forms.DialogResult.OK Then
                RaiseEvent ComNotOpen()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Each character becomes one byte. Outside double quotes, "0x" plus two hex digits becomes a
    ''' single byte. The delimiter is appended under the rule below, and the bytes are written and
    ''' logged.
    ''' </summary>
    Public Sub SendMessage(ByVal MyText1 As String)
        Dim msgt(MyText1.Length + Delimiterlen) As Byte
        Dim i As UShort
        Dim j As UShort = 0
        Dim k As Short
        Dim strng As String
        Dim key As String = ""
        Dim inQuotes As Boolean

        If MyText1.Length > 0 Then
            inQuotes = False
            For i = 0 To MyText1.Length - 1

                If MyText1(i) = ControlChars.Quote Then
                    If inQuotes = False Then
                        inQuotes = True
                    Else
                        inQuotes = False
                    End If
                End If
                ' For "0x41", i moves to 2 and Mid, which is 1-based, reads "41" giving 65. i
                ' moves to 3 and Next makes it 4. Only lowercase x is recognised.
                If MyText1(i) = "0" AndAlso inQuotes = False AndAlso i < MyText1.Length - 1 AndAlso MyText1(i + 1) = "x" Then
                    i += 2
                    key = Mid(MyText1, i + 1, 2)
                    msgt(j) = Val("&H" + key)
                    i += 1
                Else
                    If MyText1(i) >= " " Then
                        msgt(j) = Asc(MyText1(i))
                    Else
                        msgt(j) = Convert.ToByte(MyText1(i))
                    End If
                End If
                j += 1
            Next
        End If

        ' Empty text sends the delimiter alone. "+++" gets none, and neither does text whose last
        ' byte is a control code of 31 or less. "AT" with CR LF sends 41 54 0D 0A.
        If (Delimiterlen > 0 AndAlso MyText1.Length = 0) Or (Delimiterlen > 0 AndAlso MyText1.Length > 0 AndAlso StrComp(MyText1, "+++") <> 0 AndAlso msgt(j - 1) > 31) Then
            For i = 0 To Delimiterlen - 1
                msgt(j) = Delimiter(i)
                j += 1
            Next
        End If
        strng = "Send: "

        ' objForm must hold a Form1, or the cast throws.
        If CType(objForm, Form1).RadioButtonHEX.Checked Then
            For k = 0 To j - 1
                strng += String.Format("{0,2:X2} ", msgt(k))
            Next
        Else
            strng += MyText1
        End If

        ' Nothing is written when no bytes were produced. The buffer holds one spare byte, and
        ' only j bytes are sent.
        If j > 0 Then
            If MySerialPort.IsOpen Then
                Try
                    MySerialPort.Write(msgt, 0, j)
                    RaiseEvent DataSend(MySerialPort.PortName, strng)
                Catch ex As Exception
                    Throw
                End Try
            Else
                If MessageBox.Show("Port " & MySerialPort.PortName & " closed!") = Windows.Forms.DialogResult.OK Then
                    RaiseEvent ComNotOpen()
                End If

            End If
        End If
    End Sub


    Public Sub PortClose()
        Try
            ' Close errors are swallowed so closing never throws.
            MySerialPort.Close()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub MyTimer_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyTimer.Elapsed
        ' Takes the same lock as the receive handler so an idle flush cannot interleave with bytes
        ' being stored.
        SyncLock RSInMsg
        If RSInLen > 0 Then
            RaiseEvent NewDataReceived(RSInLen, RSInMsg)
            RSInLen = 0
        End If
        End SyncLock
    End Sub


End Class
