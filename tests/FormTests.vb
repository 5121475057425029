''' <summary>
''' Tests that drive the real Form1 through RunningProgram. Most tests first write the saved
''' settings with RunningProgram.Saved, then start the program, which reads them at start, and then
''' work its controls on the program's own thread through Ui and Mouse. Checks read back the form's
''' controls, DataPacket, the LCD list and the same MySettings object that Saved returned. All tests
''' share one Radio fixture through the "program" collection. The last test runs Main twice in fresh
''' application domains, so that what the first start saved is what the second start shows.
''' </summary>
<Collection("program")>
Public Class FormTests

    ''' <summary>
    ''' This is the single Radio instance that the "program" collection fixture creates for all its
    ''' tests and hands to this constructor.
    ''' </summary>
    Private ReadOnly radio As Radio

    Public Sub New(ByVal radio As Radio)
        Me.radio = radio
    End Sub

    Private Shared ReadOnly Rover As String = "1 - Rover (13A200 40A1B2C3) "
    Private Shared ReadOnly Walker As String = "2 - Walker (13A200 40A1B2C4) "
    Private Shared ReadOnly Crawler As String = "3 - Crawler (13A200 40A1B2C5) "

    Private Shared Function ActionsEnabled(ByVal p As RunningProgram) As Boolean()
        Return p.Ui(Function() {p.Form.TestSSC.Enabled, p.Form.Connect.Enabled, p.Form.Connect_pipe.Enabled, p.Form.Discover.Enabled})
    End Function

    <Fact>
    Public Sub StartRestoresTheSavedSettings()
        ' Saved returns MySettings.Default, so MainFormSize is set on the same settings object
        ' that the next start reads.
        RunningProgram.Saved(Radio.Port, "1234", "2 - Walker", Rover, Walker).MainFormSize = New Size(900, 420)
        Using p As New RunningProgram
            ' Radio.Port is the link that socat made, so the port list has to include it for the
            ' saved port to be chosen.
            Assert.Contains(Radio.Port, p.Ui(Function() p.Form.ComLB.Items.Cast(Of String).ToArray()))
            Assert.Equal(Radio.Port, p.Ui(Function() p.Form.ComLB.Text))
            Assert.Equal("1234", p.Ui(Function() p.Form.XBeeMy.Text))
            Assert.Equal("2 - Walker", p.Ui(Function() p.Form.XBeeDL.Text))
            Assert.Equal({Rover, Walker}, p.Ui(Function() p.Form.XBeeDL.Items.Cast(Of String).ToArray()))
            Assert.Equal(New Size(900, 420), p.Ui(Function() p.Form.Size))
            Assert.Equal({True, True, True, True}, ActionsEnabled(p))
        End Using
        ' A saved port that is not listed leaves no port selected, and all four actions stay
        ' disabled.
        RunningProgram.Saved("no such port", "1234", "")
        Using p As New RunningProgram
            Assert.Equal(-1, p.Ui(Function() p.Form.ComLB.SelectedIndex))
            Assert.Equal({False, False, False, False}, ActionsEnabled(p))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAPortEnablesTheActionsAndSavesIt()
        Dim s = RunningProgram.Saved("no such port", "1234", "")
        Using p As New RunningProgram
            p.Ui(Sub() p.Form.ComLB.SelectedIndex = p.Form.ComLB.Items.IndexOf(Radio.Port))
            Assert.Equal({True, True, True, True}, ActionsEnabled(p))
            ' s is the in-memory settings object, so this checks that choosing the port stored it
            ' without the program restarting.
            Assert.Equal(Radio.Port, s.Commport)
        End Using
    End Sub

    <Fact>
    Public Sub ControlsSetTheirBitsAndBytes()
        RunningProgram.Saved(Radio.Port, "1234", "")
        Using p As New RunningProgram
            Dim f = p.Form
            For i As Integer = 0 To 15
                ' Hex(i) gives the names B0 to BF, and Single fails unless exactly one control has
                ' that name.
                Dim button = f.Controls.Find("B" & Hex(i), True).Single()
                p.Mouse(button, True)
                ' Button i sets bit i of the 16-bit word formed as BTNHI*256+BTNLOW; for B9, 1<<9
                ' = 512 means BTNHI = 2 and BTNLOW = 0.
                Assert.Equal(1 << i, f.DataPacket(Form1.PKT_BTNHI) * 256 + f.DataPacket(Form1.PKT_BTNLOW))
                p.Mouse(button, False)
                Assert.Equal(0, f.DataPacket(Form1.PKT_BTNHI) * 256 + f.DataPacket(Form1.PKT_BTNLOW))
            Next
            ' Values are set inside Ui because touching a control from the test thread throws.
            p.Ui(Sub()
                     f.LJoyUD.Value = 200
                     f.LJoyLR.Value = 10
                     f.RJoyUD.Value = 255
                     f.RJoyLR.Value = 0
                     f.RSlider.Value = 77
                     f.LSlider.Value = 33
                 End Sub)
            Assert.Equal(New Byte() {200, 10, 255, 0, 77, 33}, {f.DataPacket(Form1.PKT_LJOYUD), f.DataPacket(Form1.PKT_LJOYLR), f.DataPacket(Form1.PKT_RJOYUD), f.DataPacket(Form1.PKT_RJOYLR), f.DataPacket(Form1.PKT_RSLIDER), f.DataPacket(Form1.PKT_LSLIDER)})
            ' The joystick labels show value-128 (200→72, 10→-118, 255→127, 0→-128), while the
            ' slider labels show the raw value.
            Assert.Equal({"72", "-118", "127", "-128", "77", "33"}, p.Ui(Function() {f.LJoyUDVal.Text, f.LJoyLRVal.Text, f.RJoyUDVal.Text, f.RJoyLRVal.Text, f.RSliderVal.Text, f.LSliderVal.Text}))
            p.Ui(Sub()
                     f.LJoyCenter.PerformClick()
                     f.RJoyCenter.PerformClick()
                 End Sub)
            Assert.Equal(New Byte() {128, 128, 128, 128}, {f.DataPacket(Form1.PKT_LJOYUD), f.DataPacket(Form1.PKT_LJOYLR), f.DataPacket(Form1.PKT_RJOYUD), f.DataPacket(Form1.PKT_RJOYLR)})
            Assert.Equal({"0", "0", "0", "0"}, p.Ui(Function() {f.LJoyUDVal.Text, f.LJoyLRVal.Text, f.RJoyUDVal.Text, f.RJoyLRVal.Text}))
        End Using
    End Sub

    <Fact>
    Public Sub RobotListMenuDeletesAnEntryAndClearsTheList()
        Dim s = RunningProgram.Saved(Radio.Port, "1234", "", Rover, Walker, Crawler)
        Using p As New RunningProgram
            Dim f = p.Form
            p.Mouse(f.XBeeDL, True, MouseButtons.Right)
            Assert.Same(f.XBeeDLContextMenu, p.Ui(Function() f.XBeeDL.ContextMenuStrip))
            ' Deleting with no entry selected removes nothing, so the saved list keeps all 3
            ' entries.
            p.Ui(Sub() f.XBDLCM_DeleteItem.PerformClick())
            Assert.Equal(3, s.RobotList.Count)
            p.Ui(Sub()
                     ' Index 1 is Walker, which leaves Rover and Crawler both on screen and in the
                     ' settings.
                     f.XBeeDL.SelectedIndex = 1
                     f.XBDLCM_DeleteItem.PerformClick()
                 End Sub)
            Assert.Equal({Rover, Crawler}, p.Ui(Function() f.XBeeDL.Items.Cast(Of String).ToArray()))
            Assert.Equal({Rover, Crawler}, s.RobotList.Cast(Of String).ToArray())
            p.Ui(Sub() f.XBDLCM_Clear.PerformClick())
            Assert.Equal(0, p.Ui(Function() f.XBeeDL.Items.Count))
            Assert.Equal(0, s.RobotList.Count)
            Assert.Equal("", p.Ui(Function() f.XBeeDL.Text))
        End Using
    End Sub

    <Fact>
    Public Sub LcdMenuSelectsAllCopiesAndClears()
        RunningProgram.Saved(Radio.Port, "1234", "")
        Using p As New RunningProgram
            Dim f = p.Form
            p.Ui(Sub()
                     f.LCDLB.Items.AddRange({"first line", "second line"})
                     Clipboard.SetText("before")
                 End Sub)
            p.Mouse(f.LCDLB, True, MouseButtons.Right)
            Assert.Same(f.PMTerminal, p.Ui(Function() f.LCDLB.ContextMenuStrip))
            ' With no line selected, copying leaves the clipboard as it was.
            p.Ui(Sub() f.LBTerminalCopytoClipBoard.PerformClick())
            Assert.Equal("before", p.Ui(Function() Clipboard.GetText()))
            p.Ui(Sub()
                     f.LBTerminalSelectAll.PerformClick()
                     f.LBTerminalCopytoClipBoard.PerformClick()
                 End Sub)
            ' Each copied line ends in CRLF, including the last one.
            Assert.Equal("first line" & vbCrLf & "second line" & vbCrLf, p.Ui(Function() Clipboard.GetText()))
            p.Ui(Sub() f.LBTerminalClear.PerformClick())
            Assert.Empty(p.Lcd())
        End Using
    End Sub

    <Fact>
    Public Sub SettingsChangedInARunComeBackAtTheNextStart()
        radio.WaitUntilIdle()
        FreshStart.Create().Run(True)
        ' In the first run the port is chosen, BEEF is typed, three robots are discovered and the
        ' second (Walker) is deleted, which leaves Rover and Crawler. Then 3 - Crawler is typed
        ' and the width is set to 900. The second run must show all of this.
        Assert.Equal(Radio.Port & " | BEEF | 3 - Crawler | " & Rover & ", " & Crawler & " | 900", FreshStart.Create().Run(False))
    End Sub
End Class
