' The radio and robot stand-in (stubs/RadioRobot) on a pseudo-terminal pair made by socat,
' linked at a serial port name that the program lists; what the robot prints is kept.
Public Class Radio
    Implements IDisposable

    Public Const Port As String = "/dev/ttyUSB8"
    Private Const FarEnd As String = "/tmp/xbee-test-robot"
    Private ReadOnly socat, robot As Process
    Private ReadOnly lines As New List(Of String)

    Public Sub New()
        socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0,link=" & FarEnd) With {.UseShellExecute = False})
        Assert.True(RunningProgram.WaitUntil(Function() IO.File.Exists(Port) AndAlso IO.File.Exists(FarEnd)), "socat made no serial line")
        robot = New Process With {.StartInfo = New ProcessStartInfo("mono", RunningProgram.Built("RadioRobot") & " " & FarEnd) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
        AddHandler robot.OutputDataReceived, Sub(sender, e)
                                                 If e.Data IsNot Nothing Then SyncLock lines : lines.Add(e.Data) : End SyncLock
                                             End Sub
        robot.Start()
        robot.BeginOutputReadLine()
        WaitFor("radio and robot on", 0)
        Configure(apiMode:=True)
    End Sub

    ' Sets the radio's API mode through its command mode, as a terminal program on the port does.
    Public Sub Configure(ByVal apiMode As Boolean)
        Using port As New IO.Ports.SerialPort(Radio.Port, 38400) With {.NewLine = vbCr, .ReadTimeout = 2000}
            port.Open()
            port.Write("+++")
            Thread.Sleep(50)
            port.Write("ATAP " & If(apiMode, 1, 0) & vbCr & "ATCN" & vbCr)
            Assert.Equal({"OK", "OK", "OK"}, {port.ReadLine(), port.ReadLine(), port.ReadLine()})
        End Using
    End Sub

    Public Function Mark() As Integer
        SyncLock lines
            Return lines.Count
        End SyncLock
    End Function

    Public Function LinesSince(ByVal mark As Integer) As String()
        SyncLock lines
            Return lines.Skip(mark).ToArray()
        End SyncLock
    End Function

    ' Types a line at the robot stand-in's standard input.
    Public Sub Say(ByVal command As String)
        robot.StandardInput.WriteLine(command)
        robot.StandardInput.Flush()
    End Sub

    ' A stray byte on the serial line, as noise puts it there.
    Public Sub Noise()
        Using line As New IO.FileStream(FarEnd, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
            line.WriteByte(&H55)
        End Using
    End Sub

    ' Waits for a line the robot prints after the mark that matches the pattern; returns its index.
    Public Function WaitFor(ByVal pattern As String, ByVal mark As Integer, Optional ByVal milliseconds As Integer = 8000) As Integer
        Dim found As Integer = -1
        RunningProgram.WaitUntil(Function()
                                     Dim seen = LinesSince(mark)
                                     found = Array.FindIndex(seen, Function(l) Text.RegularExpressions.Regex.IsMatch(l, pattern))
                                     Return found >= 0
                                 End Function, milliseconds)
        Assert.True(found >= 0, "the robot printed no line like """ & pattern & """, but:" & vbLf & String.Join(vbLf, LinesSince(mark)))
        Return mark + found
    End Function

    ' Waits until no robot is asking for data (a robot told ready asks until told not ready or left silent).
    Public Sub WaitUntilIdle()
        Dim last = LinesSince(0).LastOrDefault(Function(l) l.Contains(": ready") OrElse l.Contains("not ready") OrElse l.Contains("remote silent"))
        If last IsNot Nothing AndAlso last.Contains(": ready") Then WaitFor("remote silent", Mark(), 10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        robot.Kill()
        socat.Kill()
        IO.File.Delete(Port)
        IO.File.Delete(FarEnd)
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Radio)
End Class
