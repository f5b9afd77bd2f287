''' <summary>
''' The main window: one MyRS232 and a place for each of its public members.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Its DataSend, ComNotOpen and NewDataReceived events are handled by the MyPort_ methods
    ''' below, which may run off the window's thread.
    ''' </summary>
    Friend WithEvents MyPort As New MyRS232
    Friend WithEvents ComboBoxPort As New ComboBox
    Friend WithEvents ComboBoxBaud As New ComboBox With {.Width = 80}
    Friend WithEvents ComboBoxDelimiter As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
    ''' <summary>
    ''' The silence timeout is in milliseconds, from 1 to 60000, and reaches MyPort only when Open
    ''' is clicked.
    ''' </summary>
    Friend WithEvents NumericUpDownTau As New NumericUpDown With {.Minimum = 1, .Maximum = 60000, .Value = 50, .Width = 60}
    Friend WithEvents ButtonOpen As New Button With {.Text = "Open"}
    Friend WithEvents ButtonClose As New Button With {.Text = "Close", .Enabled = False}
    Friend WithEvents RadioButtonText As New RadioButton With {.Text = "Text", .Checked = True, .AutoSize = True}
    Friend WithEvents RadioButtonHEX As New RadioButton With {.Text = "HEX", .AutoSize = True}
    Friend WithEvents TextBoxSend As New TextBox With {.Width = 300}
    Friend WithEvents ButtonSend As New Button With {.Text = "Send"}
    Friend WithEvents TextBoxLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}

    Public Sub New()
        Dim Bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}

        Text = "MySerial"
        ClientSize = New Size(600, 360)
        MyPort.objForm = Me
        ComboBoxPort.Items.AddRange(SerialPort.GetPortNames())
        If ComboBoxPort.Items.Count > 0 Then ComboBoxPort.SelectedIndex = 0
        ' The rates are stored as Integers, but ButtonOpen_Click passes the box's Text, so a rate
        ' typed into the box is passed as well.
        ComboBoxBaud.Items.AddRange({9600, 19200, 38400, 57600, 115200})
        ComboBoxBaud.SelectedIndex = 0
        ComboBoxDelimiter.Items.AddRange({"None", "CR", "LF", "CR+LF"})
        ComboBoxDelimiter.SelectedIndex = 0
        Bar.Controls.AddRange(New Control() {ComboBoxPort, ComboBoxBaud, ComboBoxDelimiter, NumericUpDownTau,
            New Label With {.Text = "ms", .AutoSize = True}, ButtonOpen, ButtonClose, RadioButtonText, RadioButtonHEX, TextBoxSend, ButtonSend})
        ' Docking takes the last-added control first, so Bar, added after TextBoxLog, claims the
        ' top edge and the log fills what is left.
        Controls.Add(TextBoxLog)
        Controls.Add(Bar)
    End Sub

    Private Sub ComboBoxDelimiter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxDelimiter.SelectedIndexChanged
        ' Indexed by the delimiter box's position, so the order must match the items added in New:
        ' 0 None gives an empty array, 3 CR+LF gives 13, 10. Setting SelectedIndex in New already
        ' runs this handler, so MyPort starts with no delimiter.
        Dim Delimiters()() As Byte = {New Byte() {}, New Byte() {13}, New Byte() {10}, New Byte() {13, 10}}

        MyPort.EndDelimiter = Delimiters(ComboBoxDelimiter.SelectedIndex)
        MyPort.EndDelimiterLen = Delimiters(ComboBoxDelimiter.SelectedIndex).Length
    End Sub

    Private Sub ButtonOpen_Click(sender As Object, e As EventArgs) Handles ButtonOpen.Click
        ' MyRS232 reads the silence timeout when the port opens.
        MyPort.NUTau = NumericUpDownTau.Value
        ' If PortOpen throws, for example an IOException for a missing device, ShowOpen is skipped
        ' and the buttons stay as they were.
        Try
            MyPort.PortOpen(ComboBoxPort.Text, ComboBoxBaud.Text)
            ShowOpen(True)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        MyPort.PortClose()
        ShowOpen(False)
    End Sub

    Private Sub ButtonSend_Click(sender As Object, e As EventArgs) Handles ButtonSend.Click
        MyPort.SendMessage(TextBoxSend.Text)
    End Sub

    Private Sub ShowOpen(ByVal IsOpen As Boolean)
        ButtonOpen.Enabled = Not IsOpen
        ButtonClose.Enabled = IsOpen
    End Sub

    Private Sub AddLine(ByVal Line As String)
        TextBoxLog.AppendText(Line & vbCrLf)
    End Sub

    ' MyRS232 raises its events on other threads too, so each is handed on to the window's thread.
    Private Sub MyPort_DataSend(ByVal PortN As String, ByVal Msg As String) Handles MyPort.DataSend
        ' BeginInvoke returns without waiting and needs the window's handle to exist; PortN is not
        ' used.
        BeginInvoke(New Action(Of String)(AddressOf AddLine), Msg)
    End Sub

    Private Sub MyPort_ComNotOpen() Handles MyPort.ComNotOpen
        ' The port is closed on the thread that raised the event; only the button update goes to
        ' the window's thread.
        MyPort.PortClose()
        BeginInvoke(New Action(Of Boolean)(AddressOf ShowOpen), False)
    End Sub

    Private Sub MyPort_NewDataReceived(ByVal MsgLen As UShort, ByVal Msg() As Byte) Handles MyPort.NewDataReceived
        ' Msg is MyRS232's own buffer, which later reads overwrite: copy the message at once.
        Dim Data(MsgLen - 1) As Byte

        ' MsgLen is a UShort, so MsgLen - 1 is an Integer: a zero length gives an empty array and
        ' logs just "Receive: ".
        Array.Copy(Msg, Data, MsgLen)
        BeginInvoke(New Action(Of Byte())(AddressOf ShowReceived), Data)
    End Sub

    Private Sub ShowReceived(ByVal Data() As Byte)
        Dim strng As String = "Receive: "

        ' The mode is read when the message is shown, not when it arrived, so toggling HEX also
        ' affects messages still queued.
        If RadioButtonHEX.Checked Then
            For Each DataByte As Byte In Data
                ' Each byte becomes two upper-case hex digits and a space: 13 gives "0D ", so the
                ' line ends with a space.
                strng += String.Format("{0,2:X2} ", DataByte)
            Next
        Else
            ' Each message is decoded as UTF-8 on its own, so a character split across two
            ' messages decodes as replacement characters.
            strng += System.Text.Encoding.UTF8.GetString(Data)
        End If
        AddLine(strng)
    End Sub
End Class
