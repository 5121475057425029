<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The program as it starts: its application framework (My.MyApplication), which creates Form1
' as the main form, on a thread of its own; the test works the form on that thread. Mono posts
' a background worker's reports to the first thread that made a control, so every program in
' a test run starts on that one thread, one after the other, as a user starts it again.
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Form As Form1
    Private Shared ReadOnly starts As New Concurrent.BlockingCollection(Of Boolean)
    Private Shared ReadOnly ended As New AutoResetEvent(False)
    Private Shared running As Boolean

    Shared Sub New()
        ' As under a debugger on Windows, a control touched from a thread other than its own throws.
        Control.CheckForIllegalCrossThreadCalls = True
        ' A program that ends the whole process, as End does, fails the test run instead of ending it quietly.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If running Then Environment.FailFast("the program ended the test process")
        Dim t As New Thread(Sub()
                                For Each start In starts.GetConsumingEnumerable()
                                    running = True
                                    Call New XBEE_PC_DIY_Remote.My.MyApplication().Run(New String() {})
                                    running = False
                                    ended.Set()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub

    Public Sub New()
        starts.Add(True)
        Form = OpenedForm()
    End Sub

    ' Runs on the program's thread, as one of its own messages.
    Public Function Ui(Of T)(ByVal f As Func(Of T)) As T
        Return DirectCast(Form.Invoke(f), T)
    End Function

    Public Sub Ui(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ' A mouse button going down or up on a control, as the mouse sends it.
    Public Sub Mouse(ByVal c As Control, ByVal down As Boolean, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Dim method = GetType(Control).GetMethod(If(down, "OnMouseDown", "OnMouseUp"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Ui(Sub() method.Invoke(c, New Object() {New MouseEventArgs(button, 1, 4, 4, 0)}))
    End Sub

    Public Function Lcd() As String()
        Return Ui(Function() Form.LCDLB.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray())
    End Function

    ' Closes the window; a radio connection still open ends first, as it does with the program's process.
    Public Sub Dispose() Implements IDisposable.Dispose
        Ui(Sub() Form.CommThread.CancelAsync())
        WaitUntil(Function() Not Ui(Function() Form.CommThread.IsBusy))
        Ui(Sub() Form.Close())
        Assert.True(ended.WaitOne(10000), "the program did not end")
    End Sub

    ' The main form once the program has loaded it (Form1_Load ends by making XBSW).
    Public Shared Function OpenedForm() As Form1
        Dim f As Form1 = Nothing
        Assert.True(WaitUntil(Function()
                                  f = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                                  Return f IsNot Nothing AndAlso f.IsHandleCreated AndAlso f.XBSW IsNot Nothing
                              End Function), "the main form did not open")
        Return f
    End Function

    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 10000) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do Until condition()
            If clock.ElapsedMilliseconds > milliseconds Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ' The saved settings that the next start reads.
    Friend Shared Function Saved(ByVal port As String, ByVal xbeeMy As String, ByVal xbeeDL As String, ByVal ParamArray robots As String()) As XBEE_PC_DIY_Remote.My.MySettings
        Dim s = XBEE_PC_DIY_Remote.My.MySettings.Default
        s.Commport = port
        s.AtMY = xbeeMy
        s.AtDL = xbeeDL
        s.RobotList = New Specialized.StringCollection()
        s.RobotList.AddRange(robots)
        Return s
    End Function

    ' A program or stand-in built beside this project: stubs/NAME/bin/CONFIG/net48/NAME.exe.
    Public Shared Function Built(ByVal name As String) As String
        Dim here As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        Return IO.Path.Combine(here.Parent.Parent.Parent.Parent.FullName, "stubs", name, "bin", here.Parent.Name, "net48", name & ".exe")
    End Function
End Class

'' The program's own start, its Main, in a fresh application domain as a new process runs it.
Public Class FreshStart
    Inherits MarshalByRefObject

    Public Shared Function Create() As FreshStart
        Dim domain = AppDomain.CreateDomain("start", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Return DirectCast(domain.CreateInstanceAndUnwrap(GetType(FreshStart).Assembly.FullName, GetType(FreshStart).FullName), FreshStart)
    End Function

    ' Returns what the window shows as it opens (port, XBee My, Destination Low, robot list and
    ' width); then, when asked, chooses the port, types XBee My, discovers the robots, deletes the
    ' second, types a Destination Low and widens the window; and closes it.
    Public Function Run(ByVal change As Boolean) As String
        Dim main As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(GetType(Form1).Assembly.Location))
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        Dim f As Form1 = RunningProgram.OpenedForm()
        Dim seen = DirectCast(f.Invoke(Function() String.Join(" | ", {f.ComLB.Text, f.XBeeMy.Text, f.XBeeDL.Text, String.Join(", ", f.XBeeDL.Items.Cast(Of String)), f.Width.ToString})), String)
        f.Invoke(Sub()
                     If change Then
                         f.ComLB.SelectedIndex = f.ComLB.Items.IndexOf(Radio.Port)
                         f.XBeeMy.Text = "BEEF"
                         f.Discover.PerformClick()
                         f.XBeeDL.SelectedIndex = 1
                         f.XBDLCM_DeleteItem.PerformClick()
                         f.XBeeDL.Text = "3 - Crawler"
                         f.Width = 900
                     End If
                     f.Close()
                 End Sub)
        Assert.True(main.Join(10000), "the program did not end")
        Return seen
    End Function
End Class
