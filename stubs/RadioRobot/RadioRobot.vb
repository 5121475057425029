' Stand-in for the XBee radio on the serial port and the robot behind it (devices that
' these machines lack). It sits on the far end of a pseudo-terminal pair made by socat and
' answers with the frames and packet types that Form1 (src/Form1.vb) builds and reads:
' the radio in command mode (+++, AT lines) and in API mode (frames 0x08/0x88, 0x01/0x89,
' 0x80/0x81), and the robot, which prints every packet it gets, decoded.
' Usage: RadioRobot.exe [pty path]; robot commands on standard input (see Usage below).
Module RadioRobot

    Private Const Usage As String = "robot commands: req | req64 | new on | new off | str TEXT | from ADDR TEXT | val N | sound MS HZ [MS HZ ...] | quit"

    ' A node the radio can reach: its address, serial number and name. Each one plays a robot.
    Private Class Node
        Public MY As UInt16, SH As UInt32, SL As UInt32, NI As String
        Public Ready As Boolean, LastHeard As Stopwatch = Stopwatch.StartNew()
        Sub New(ByVal my As UInt16, ByVal sh As UInt32, ByVal sl As UInt32, ByVal ni As String)
            Me.MY = my : Me.SH = sh : Me.SL = sl : Me.NI = ni
        End Sub
    End Class

    Private ReadOnly nodes As Node() = {New Node(&H1, &H13A200UI, &H40A1B2C3UI, "Rover"),
                                        New Node(&H2, &H13A200UI, &H40A1B2C4UI, "Walker"),
                                        New Node(&H3, &H13A200UI, &H40A1B2C5UI, "Crawler")}
    Private robot As Node = nodes(0)
    Private sscMode As Boolean
    Private portIn, portOut As IO.FileStream
    Private ReadOnly sendLock As New Object
    Private apiMode, commandMode As Boolean
    ' The radio's registers as the AT commands show them: hex numbers, NI as text.
    Private ReadOnly registers As New Dictionary(Of String, String) From {
        {"MY", "0"}, {"DL", "0"}, {"NI", " "}, {"AP", "0"}, {"GT", "3E8"}, {"BD", "3"}}

    Sub Main(ByVal args As String())
        Dim path As String = If(args.Length > 0, args(0), "/tmp/xbee-robot")
        portIn = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
        portOut = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
        Call New Threading.Thread(AddressOf ReadRadio) With {.IsBackground = True}.Start()
        Call New Threading.Thread(AddressOf AskForData) With {.IsBackground = True}.Start()
        Console.WriteLine("radio and robot on " & path)
        Console.WriteLine(Usage)
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Try
                RobotCommand(line.Trim())
            Catch ex As Exception
                Console.WriteLine(Usage)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    ' The radio's serial side: command mode lines, API frames, and "+++" after a pause.
    Private Sub ReadRadio()
        Dim text As New Text.StringBuilder
        Dim quiet As Stopwatch = Stopwatch.StartNew()
        Do
            Dim b As Integer = portIn.ReadByte()
            If b < 0 Then Return
            ' A real XBee needs a guard time of silence, set by GT, both before and after "+++".
            ' Here a pause of just over 50 ms before it is enough, none is needed after, and GT is
            ' never read.
            If quiet.ElapsedMilliseconds > 50 AndAlso Not commandMode Then text.Clear()
            quiet.Restart()
            If commandMode Then
                If b = 13 Then
                    AtLine(text.ToString())
                    text.Clear()
                Else
                    text.Append(ChrW(b))
                End If
            ElseIf apiMode AndAlso b = &H7E AndAlso text.Length = 0 Then
                ApiFrame()
            Else
                text.Append(ChrW(b))
                If text.ToString() = "+++" Then
                    ' Here command mode lasts until ATCN, while a real XBee also leaves it by
                    ' itself after the CT timeout.
                    commandMode = True
                    text.Clear()
                    Reply("OK")
                ElseIf b = 13 Then
                    SerialLine(text.ToString().TrimEnd(ChrW(13)))
                    text.Clear()
                End If
            End If
        Loop
    End Sub

    Private Sub AtLine(ByVal line As String)
        If line.Length < 4 OrElse Not line.ToUpperInvariant().StartsWith("AT") Then
            Reply("ERROR")
            Return
        End If
        Dim cmd As String = line.Substring(2, 2).ToUpperInvariant()
        Dim param As String = line.Substring(4).Trim()
        Try
            If cmd = "CN" Then
                commandMode = False
                Reply("OK")
            ElseIf param = "" Then
                Reply(If(registers.ContainsKey(cmd), registers(cmd), "ERROR"))
            Else
                ' A new BD value is only stored and the line keeps its speed, unlike a real XBee,
                ' which changes its serial rate.
                SetRegister(cmd, If(cmd = "NI", param, Hex(Convert.ToUInt32(param, 16))))
                Reply("OK")
            End If
        Catch ex As FormatException
            Reply("ERROR")
        End Try
    End Sub

    Private Sub ApiFrame()
        Dim length As Integer = portIn.ReadByte() * 256 + portIn.ReadByte()
        Dim data(length - 1) As Byte
        Dim sum As Integer = 0
        For i As Integer = 0 To length - 1
            data(i) = CByte(portIn.ReadByte())
            sum += data(i)
        Next
        If ((sum + portIn.ReadByte()) And &HFF) <> &HFF Then
            Console.WriteLine("radio: frame with a bad checksum dropped")
        ElseIf data(0) = &H8 Then
            AtFrame(data)
        ElseIf data(0) = &H1 Then
            TransmitFrame(data)
        Else
            Console.WriteLine("radio: frame type " & Hex(data(0)) & " not handled")
        End If
    End Sub

    ' AP turns API mode on or off as it is set.
    Private Sub SetRegister(ByVal cmd As String, ByVal value As String)
        registers(cmd) = value
        ' AP 2 is handled like AP 1, without the byte escaping that a real XBee uses in that mode.
        If cmd = "AP" Then apiMode = value <> "0"
    End Sub

    ' AT command frame: 0x08, frame id, command, parameter; answered by 0x88 frames.
    Private Sub AtFrame(ByVal data As Byte())
        Dim cmd As String = Chr(data(2)) & Chr(data(3))
        Dim head As Byte() = {&H88, data(1), data(2), data(3), 0}
        If cmd = "ND" Then
            For Each n As Node In nodes
                ' The byte 0x28 is fixed for every node, where a real radio reports the signal
                ' strength it measured.
                SendFrame(head.Concat(BigEndian(n.MY, 2)).Concat(BigEndian(n.SH, 4)).Concat(BigEndian(n.SL, 4)) _
                    .Concat({CByte(&H28)}).Concat(Text.Encoding.ASCII.GetBytes(n.NI)).Concat({CByte(0)}).ToArray())
            Next
            SendFrame(head)
        ElseIf data.Length > 4 Then
            SetRegister(cmd, Hex(data.Skip(4).Aggregate(0UL, Function(v, b) v * 256UL + b)))
            SendFrame(head)
        ElseIf registers.ContainsKey(cmd) Then
            SendFrame(head.Concat(BigEndian(Convert.ToUInt32(registers(cmd), 16), 2)).ToArray())
        Else
            head(4) = 2
            SendFrame(head)
        End If
    End Sub

    ' Transmit frame: 0x01, frame id, destination, options, payload; 0x89 status back.
    Private Sub TransmitFrame(ByVal data As Byte())
        ' Only 16-bit destinations are read. A broadcast to FFFF matches no node and gets status
        ' 1, while a real radio delivers it to every node.
        Dim dest As Integer = data(2) * 256 + data(3)
        Dim target As Node = nodes.FirstOrDefault(Function(n) n.MY = dest)
        If data(1) <> 0 Then SendFrame({&H89, data(1), CByte(If(target Is Nothing, 1, 0))})
        If target IsNot Nothing Then RobotReceives(target, data.Skip(5).ToArray())
    End Sub

    Private Sub RobotReceives(ByVal n As Node, ByVal p As Byte())
        robot = n
        n.LastHeard.Restart()
        Dim who As String = n.NI & ": "
        Select Case p(0)
            Case Form1.XBEE_TRANS_READY
                n.Ready = True
                Console.WriteLine(who & "ready, remote MY " & Hex(p(1) * 256 + p(2)))
            Case Form1.XBEE_TRANS_NOTREADY
                n.Ready = False
                Console.WriteLine(who & "not ready")
            Case Form1.XBEE_TRANS_DATA
                Dim d As Byte() = p.Skip(1).ToArray()
                Console.WriteLine(who & "data buttons=" & Hex(d(Form1.PKT_BTNHI) * 256 + d(Form1.PKT_BTNLOW)).PadLeft(4, "0"c) &
                    " RJoyLR=" & d(Form1.PKT_RJOYLR) & " RJoyUD=" & d(Form1.PKT_RJOYUD) &
                    " LJoyLR=" & d(Form1.PKT_LJOYLR) & " LJoyUD=" & d(Form1.PKT_LJOYUD) &
                    " RSlider=" & d(Form1.PKT_RSLIDER) & " LSlider=" & d(Form1.PKT_LSLIDER))
            Case Form1.XBEE_TRANS_NEW
                Console.WriteLine(who & "new data waiting")
            Case Form1.XBEE_TRANS_SSC_MODE
                sscMode = True
                Console.WriteLine(who & "SSC mode")
            Case Else
                Console.WriteLine(who & "packet type " & p(0))
        End Select
    End Sub

    ' Bytes outside frames and command mode go out as they are, as a line to the robot.
    Private Sub SerialLine(ByVal line As String)
        Console.WriteLine(robot.NI & If(sscMode, ": to servo controller: ", ": serial line: ") & line)
    End Sub

    ' A ready robot asks for data at a steady pace, until its remote falls silent.
    Private Sub AskForData()
        Do
            Threading.Thread.Sleep(500)
            For Each n As Node In nodes
                If n.Ready AndAlso n.LastHeard.ElapsedMilliseconds > 5000 Then
                    n.Ready = False
                    Console.WriteLine(n.NI & ": remote silent, waiting for ready")
                End If
                If n.Ready Then FromRobot(n.MY, False, {CByte(Form1.XBEE_RECV_REQ_DATA)})
            Next
        Loop
    End Sub

    Private Sub RobotCommand(ByVal line As String)
        Dim words As String() = line.Split({" "c}, 2)
        Dim rest As String = If(words.Length > 1, words(1), "")
        Select Case words(0)
            Case "req" : FromRobot(robot.MY, False, {CByte(Form1.XBEE_RECV_REQ_DATA)})
            Case "req64" : FromRobot(robot.MY, True, {CByte(Form1.XBEE_RECV_REQ_DATA)})
            Case "new" : FromRobot(robot.MY, False, {CByte(If(rest = "off", Form1.XBEE_RECV_REQ_NEW_OFF, Form1.XBEE_RECV_REQ_NEW))})
            Case "str" : FromRobot(robot.MY, False, DisplayString(rest))
            Case "from"
                Dim parts As String() = rest.Split({" "c}, 2)
                FromRobot(Convert.ToUInt16(parts(0), 16), False, DisplayString(parts(1)))
            Case "val" : FromRobot(robot.MY, False, {CByte(Form1.XBEE_RECV_DISP_VAL)}.Concat(BigEndian(CUInt(rest), 2)).ToArray())
            Case "sound"
                Dim v As Integer() = rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToArray()
                FromRobot(robot.MY, False, {CByte(Form1.XBEE_PLAY_SOUND)}.Concat(
                    v.Select(Function(x, i) CByte(If(i Mod 2 = 0, x \ 10, x \ 25)))).ToArray())
            Case Else : Console.WriteLine(Usage)
        End Select
    End Sub

    ' A robot's packet as the radio hands it on: a 0x81 (16-bit source) or 0x80 (64-bit) frame.
    Private Sub FromRobot(ByVal source As UInt16, ByVal wide As Boolean, ByVal payload As Byte())
        If Not apiMode Then
            Send(payload)
        ElseIf wide Then
            ' The 64-bit source is the last robot addressed, whatever source is passed, and the
            ' strength byte is fixed, unlike a real radio.
            SendFrame({CByte(&H80)}.Concat(BigEndian(robot.SH, 4)).Concat(BigEndian(robot.SL, 4)).Concat({CByte(&H28), CByte(0)}).Concat(payload).ToArray())
        Else
            SendFrame({CByte(&H81)}.Concat(BigEndian(source, 2)).Concat({CByte(&H28), CByte(0)}).Concat(payload).ToArray())
        End If
    End Sub

    Private Function DisplayString(ByVal text As String) As Byte()
        Return {CByte(Form1.XBEE_RECV_DISP_STR)}.Concat(System.Text.Encoding.ASCII.GetBytes(text)).ToArray()
    End Function

    Private Function BigEndian(ByVal value As ULong, ByVal count As Integer) As Byte()
        Return Enumerable.Range(0, count).Select(Function(i) CByte((value >> (8 * (count - 1 - i))) And &HFF)).ToArray()
    End Function

    Private Sub SendFrame(ByVal data As Byte())
        Dim sum As Integer = data.Sum(Function(b) CInt(b))
        Send({CByte(&H7E), CByte(data.Length >> 8), CByte(data.Length And &HFF)}.Concat(data).Concat({CByte(&HFF - (sum And &HFF))}).ToArray())
    End Sub

    Private Sub Reply(ByVal s As String)
        Send(Text.Encoding.ASCII.GetBytes(s & vbCr))
    End Sub

    Private Sub Send(ByVal bytes As Byte())
        SyncLock sendLock
            portOut.Write(bytes, 0, bytes.Length)
            portOut.Flush()
        End SyncLock
    End Sub
End Module
