''' <summary>
''' xUnit tests that drive the running program's form and check what it does against a simulated
''' radio and robot on the serial port. Each test saves settings with RunningProgram.Saved, starts a
''' RunningProgram, clicks form controls through Ui, and then waits for the radio's log lines or the
''' form's LCD list. A Mark taken before an action limits WaitFor and LinesSince to lines logged
''' after that point. Every test in the "program" collection shares one Radio instance, which the
''' constructor lets settle before each test.
''' </summary>
<Collection("program")>
Public Class RadioTests

    ''' <summary>
    ''' The one radio shared by every test in the collection.
    ''' </summary>
    Private ReadOnly radio As Radio

    Public Sub New(ByVal radio As Radio)
        Me.radio = radio
        ' Waiting here keeps late traffic from an earlier test from landing after a later test's
        ' mark.
        radio.WaitUntilIdle()
    End Sub

    ''' <summary>
    ''' Saves port, MY "1234", the DL and any robot entries, then clicks Connect. The caption must
    ''' turn to "Disconnect" before this returns, so a refused connection fails here. The caller
    ''' disposes the returned program.
    ''' </summary>
    Private Shared Function Connected(ByVal dl As String, ParamArray robots As String()) As RunningProgram
        RunningProgram.Saved(Radio.Port, "1234", dl, robots)
        Dim p As New RunningProgram
        p.Ui(Sub() p.Form.Connect.PerformClick())
        Assert.Equal("Disconnect", p.Ui(Function() p.Form.Connect.Text))
        Return p
    End Function

    ''' <summary>
    ''' A second click on Connect stops the comm thread, and "*** Thread Canceled ***" in the LCD
    ''' shows it has ended. On failure the message lists the LCD lines joined by " | ".
    ''' </summary>
    Private Shared Sub Disconnect(ByVal p As RunningProgram)
        p.Ui(Sub() p.Form.Connect.PerformClick())
        Assert.True(RunningProgram.WaitUntil(Function() p.Lcd().Contains("*** Thread Canceled ***")), "the comm thread did not end: " & String.Join(" | ", p.Lcd()))
    End Sub

    <Fact>
    Public Sub ConnectServesTheRobotTheControlsAndDisconnectSaysNotReady()
        ' The mark is taken before connecting so the ready line and the first data line count.
        Dim mark = radio.Mark()
        Using p = Connected("1 - Rover")
            radio.WaitFor("^Rover: ready, remote MY 1234$", mark)
            ' A fresh connection reports neutral controls: every joystick at 128, both sliders and
            ' all buttons at 0.
            radio.WaitFor("^Rover: data buttons=0000 RJoyLR=128 RJoyUD=128 LJoyLR=128 LJoyUD=128 RSlider=0 LSlider=0$", mark)
            ' Pressing B3 is expected to turn up as buttons=0008, alongside RSlider=77 and
            ' LJoyUD=10.
            p.Mouse(p.Form.B3, True)
            p.Ui(Sub()
                     p.Form.RSlider.Value = 77
                     p.Form.LJoyUD.Value = 10
                 End Sub)
            ' The new mark skips data lines sent before the changes, which still carry the old
            ' values.
            mark = radio.Mark()
            radio.WaitFor("^Rover: data buttons=0008 RJoyLR=128 RJoyUD=128 LJoyLR=128 LJoyUD=10 RSlider=77 LSlider=0$", mark)
            Disconnect(p)
            radio.WaitFor("^Rover: not ready$", mark)
            Assert.Equal("Connect", p.Ui(Function() p.Form.Connect.Text))
        End Using
    End Sub

    <Fact>
    Public Sub RobotStringsValuesAndSoundsReachTheLcdList()
        Using p = Connected("1 - Rover")
            ' Noise ahead of the messages is expected to log the "Not XBee Packet Delim" exception
            ' on the LCD without stopping later messages.
            radio.Noise()
            radio.Say("str hello")
            radio.Say("from 7 from afar")
            radio.Say("val 258")
            radio.Say("sound 100 1000 50 2000")
            radio.Say("str after the sound")
            Assert.True(RunningProgram.WaitUntil(Function() p.Lcd().Contains("after the sound")), "the robot's string did not arrive")
            Dim lcd = p.Lcd()
            ' SkipWhile drops earlier LCD lines such as the thread start and the exception. The
            ' sound adds no line, and "from 7" shows as "7: from afar".
            Assert.Equal({"hello", "7: from afar", "258", "after the sound"}, lcd.SkipWhile(Function(l) l <> "hello").ToArray())
            Assert.Contains(lcd, Function(l) l.StartsWith("Check and Transmite exception: System.ApplicationException: Not XBee Packet Delim"))
            Disconnect(p)
        End Using
    End Sub

    <Fact>
    Public Sub NewDataNoticeIsSentOnceAfterAChangeWhileTheRobotAsksForIt()
        Using p = Connected("1 - Rover")
            radio.WaitFor("^Rover: data ", radio.Mark())
            radio.Say("new on")
            ' The pause gives "new on" time to be handled before the slider moves, since nothing
            ' else waits for it.
            Thread.Sleep(700)
            Dim mark = radio.Mark()
            p.Ui(Sub()
                     p.Form.RSlider.Value = 5
                     p.Form.RSlider.Value = 6
                 End Sub)
            ' data is the index of the first line with RSlider=6.
            Dim data = radio.WaitFor("RSlider=6 ", mark)
            ' data - mark is the number of lines from the mark up to that data line. Two slider
            ' changes must yield exactly one notice among them.
            Assert.Equal(1, radio.LinesSince(mark).Take(data - mark).Count(Function(l) l = "Rover: new data waiting"))
            radio.Say("new off")
            Thread.Sleep(700)
            mark = radio.Mark()
            p.Ui(Sub() p.Form.RSlider.Value = 7)
            data = radio.WaitFor("RSlider=7 ", mark)
            ' With "new off", no notice may come before the data line carrying RSlider=7.
            Assert.DoesNotContain("Rover: new data waiting", radio.LinesSince(mark).Take(data - mark))
            Disconnect(p)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectTurnsOnApiModeOfARadioInCommandMode()
        ' The radio starts in command mode, so data lines arrive only if Connect switches it to
        ' API mode.
        radio.Configure(apiMode:=False)
        Using p = Connected("1 - Rover")
            radio.WaitFor("^Rover: data ", radio.Mark())
            Disconnect(p)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWithoutAnXBeeMyStaysDisconnected()
        ' With an empty MY, Connect is refused: its caption stays "Connect" and no comm thread
        ' starts.
        RunningProgram.Saved(Radio.Port, "", "1 - Rover")
        Using p As New RunningProgram
            p.Ui(Sub() p.Form.Connect.PerformClick())
            Assert.Equal("Connect", p.Ui(Function() p.Form.Connect.Text))
            Assert.DoesNotContain("*** Thread Start ***", p.Lcd())
        End Using
    End Sub

    <Fact>
    Public Sub DiscoverAddsRobotsReportsDuplicatesAndUpdatesRenamedOnes()
        ' Robot 1 is saved under an old name but keeps its address, and Walker is saved exactly as
        ' the radio will report it.
        Dim s = RunningProgram.Saved(Radio.Port, "1234", "", "1 - Old name (13A200 40A1B2C3) ", "2 - Walker (13A200 40A1B2C4) ")
        Dim rover = "1 - Rover (13A200 40A1B2C3) ", walker = "2 - Walker (13A200 40A1B2C4) ", crawler = "3 - Crawler (13A200 40A1B2C5) "
        Using p As New RunningProgram
            p.Ui(Sub() p.Form.Discover.PerformClick())
            ' Same address with a new name is updated, an identical entry is a duplicate, and an
            ' unknown address is added. The trailing space belongs to each entry's format.
            Assert.Equal({"Start Robot Search", "Item Updated: " & rover, "Duplicate Found: " & walker, "Found: " & crawler, "Robot Search - Completed"},
                         p.Lcd())
            Assert.Equal({rover, walker, crawler}, p.Ui(Function() p.Form.XBeeDL.Items.Cast(Of String).ToArray()))
            ' The saved settings' list must match the combo box, so discovery changes the stored
            ' list too.
            Assert.Equal({rover, walker, crawler}, s.RobotList.Cast(Of String).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TestSscReadsMyAndDlAndTalksToTheServoController()
        Dim mark = radio.Mark()
        RunningProgram.Saved(Radio.Port, "1234", "FFFF - every robot")
        Using p As New RunningProgram
            p.Ui(Sub() p.Form.TestSSC.PerformClick())
            Dim lcd = p.Lcd()
            ' The last four LCD lines are the two OK replies around MY and DL. With "FFFF - every
            ' robot" the DL reads back as FFFF.
            Assert.Equal({"OK", "1234", "FFFF", "OK"}, lcd.Skip(lcd.Length - 4).ToArray())
            p.Ui(Sub()
                     p.Form.XBeeDL.Text = "1 - Rover"
                     p.Form.TestSSC.PerformClick()
                 End Sub)
            lcd = p.Lcd()
            Assert.Equal({"OK", "1234", "1", "OK"}, lcd.Skip(lcd.Length - 4).ToArray())
            ' Choosing "1 - Rover" makes the robot ready for this MY before it enters SSC mode, as
            ' the comparison below checks.
            Dim ready = radio.WaitFor("^Rover: ready, remote MY 1234$", mark)
            Dim ssc = radio.WaitFor("^Rover: SSC mode$", mark)
            Assert.True(ssc > ready)
            Assert.True(RunningProgram.WaitUntil(Function() radio.LinesSince(ssc).Count(Function(l) l = "Rover: to servo controller: VER") = 10), "VER did not reach the servo controller ten times")
        End Using
    End Sub

    <Fact>
    Public Sub VisionLinkDrivesTheRightJoystickWhileTheRobotIsServed()
        ' Deleting the socket path means the existence check only passes once the program creates
        ' it again.
        IO.File.Delete("/tmp/rrpipe")
        Dim mark = radio.Mark()
        RunningProgram.Saved(Radio.Port, "1234", "1 - Rover")
        Using p As New RunningProgram
            p.Ui(Sub() p.Form.Connect_pipe.PerformClick())
            Assert.True(RunningProgram.WaitUntil(Function() IO.File.Exists("/tmp/rrpipe")), "the pipe was not created")
            ' The arguments give a 32 by 24 image, centre of gravity 8 and 3, and 40 frames.
            Dim client = Process.Start(New ProcessStartInfo("mono", RunningProgram.Built("VisionClient") & " 32 24 8 3 40") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading standard output before waiting keeps a full output buffer from stalling the
            ' client.
            Dim reading = client.StandardOutput.ReadToEndAsync()
            Dim finished = client.WaitForExit(30000)
            ' A timed-out client is killed so no process outlives the test.
            If Not finished Then client.Kill()
            Assert.True(finished, "the vision client did not finish: " & reading.Result)
            Dim output = reading.Result.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' 81 is two lines for each of the 40 frames plus the final quit line.
            Assert.Equal(81, output.Length)
            Assert.All(Enumerable.Range(1, 40), Sub(i)
                                                    ' 2304 bytes is 32 × 24 × 3.
                                                    Assert.Equal("frame " & i & ": image 2304 bytes, red and blue swapped: yes", output(2 * i - 2))
                                                    Assert.Equal("frame " & i & ": count = " & i, output(2 * i - 1))
                                                End Sub)
            Assert.Equal("quit, answered -1", output.Last())
            ' COG_X 8 of 32 makes 64 of 255, COG_Y 3 of 24 makes 32: the bytes are 128 - (cog - 128) / 2.
            Dim served = radio.WaitFor("^Rover: data buttons=0000 RJoyLR=160 RJoyUD=176 ", mark)
            ' After the client quits, the robot must be reported not ready.
            radio.WaitFor("^Rover: not ready$", served)
            Assert.True(RunningProgram.WaitUntil(Function() p.Lcd().Contains("*** VBPipe closed ***")), "the pipe worker did not end")
            ' The form shows the last joystick bytes and returns both buttons to their enabled
            ' idle state.
            Assert.Equal({"160", "176", "Connect", "True", "True"}, p.Ui(Function() {p.Form.CogX.Text, p.Form.CogY.Text, p.Form.Connect.Text, p.Form.Connect.Enabled.ToString, p.Form.Connect_pipe.Enabled.ToString}))

            ' Conn-RoboRelm pressed again while frames come in ends the link.
            p.Ui(Sub() p.Form.Connect_pipe.PerformClick())
            Assert.True(RunningProgram.WaitUntil(Function() IO.File.Exists("/tmp/rrpipe")), "the pipe was not created again")
            ' 1000 frames keeps the client sending when the button is pressed again.
            client = Process.Start(New ProcessStartInfo("mono", RunningProgram.Built("VisionClient") & " 32 24 8 3 1000") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Assert.StartsWith("frame 1: ", client.StandardOutput.ReadLine())
            p.Ui(Sub() p.Form.Connect_pipe.PerformClick())
            ' The second close message and a re-enabled pipe button together show the worker
            ' stopped.
            Assert.True(RunningProgram.WaitUntil(Function() p.Lcd().Count(Function(l) l = "*** VBPipe closed ***") = 2 AndAlso p.Ui(Function() p.Form.Connect_pipe.Enabled)), "the pipe worker was not stopped")
            Assert.True(client.WaitForExit(10000), "the vision client was not let go")

            ' Image data that disagrees with its size: the vision program is told, the link ends, the program goes on.
            p.Ui(Sub() p.Form.Connect_pipe.PerformClick())
            Assert.True(RunningProgram.WaitUntil(Function() IO.File.Exists("/tmp/rrpipe")), "the pipe was not created again")
            ' 32 × 24 would need more bytes than the 100 that are sent.
            Assert.Equal("error: Error - length of data and dimensions of image" & vbCrLf & "           disagree! (width:32 height:24 len:100)" & vbCrLf, SendImageOfWrongSize())
            Dim box As Form = Nothing
            Assert.True(RunningProgram.WaitUntil(Function()
                                                     ' Any open form other than the main one is taken as
                                                     ' the error box.
                                                     box = p.Ui(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot p.Form))
                                                     Return box IsNot Nothing
                                                 End Function), "the error was not shown")
            ' The link is expected to close only after the box is closed, giving the third close
            ' message.
            p.Ui(Sub() box.Close())
            Assert.True(RunningProgram.WaitUntil(Function() p.Lcd().Count(Function(l) l = "*** VBPipe closed ***") = 3), "the pipe was not closed")
            Assert.True(RunningProgram.WaitUntil(Function() p.Ui(Function() p.Form.Connect.Enabled AndAlso p.Form.Connect_pipe.Enabled)), "the buttons were not enabled again")
        End Using
    End Sub

    ' A vision program's frame whose image is shorter than its width and height say; returns what comes back first.
    Private Shared Function SendImageOfWrongSize() As String
        ' A Unix domain stream socket reaches the pipe through Mono.Unix's UnixEndPoint.
        Dim sock As New Net.Sockets.Socket(Net.Sockets.AddressFamily.Unix, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Unspecified)
        sock.Connect(New Mono.Unix.UnixEndPoint("/tmp/rrpipe"))
        ' The NetworkStream owns the socket and closes it with the reader and writer.
        Using pipe As New Net.Sockets.NetworkStream(sock, True), reader As New IO.BinaryReader(pipe), writer As New IO.BinaryWriter(pipe)
            ' Each field is sent as an Int32 name length, the ASCII name, an Int32 value length
            ' and the value bytes. Width {32, 0} is 32 read as a little-endian 16-bit value.
            For Each v In {Tuple.Create("width", New Byte() {32, 0}), Tuple.Create("height", New Byte() {24, 0}), Tuple.Create("image", New Byte(99) {})}
                writer.Write(v.Item1.Length)
                writer.Write(Text.Encoding.ASCII.GetBytes(v.Item1))
                writer.Write(v.Item2.Length)
                writer.Write(v.Item2)
            Next
            ' The reply uses the same framing, and the result joins name and value as "name:
            ' value".
            Dim name = Text.Encoding.ASCII.GetString(reader.ReadBytes(reader.ReadInt32()))
            Return name & ": " & Text.Encoding.ASCII.GetString(reader.ReadBytes(reader.ReadInt32()))
        End Using
    End Function
End Class
