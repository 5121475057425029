' Stand-in for the vision program (a host program that these machines lack): a client of
' the pipe \\.\pipe\rrpipe that Form1.VBPipe_DoWork serves, here the Unix-domain socket
' /tmp/rrpipe of stubs/kernel32.c. It speaks the protocol as VBPipe_DoWork, ProcessVariable,
' ReturnBytesVariable and ReturnIntVariable read and write it: 4-byte little-endian lengths,
' name, data; a 0 length ends a frame; -1 quits. It prints what comes back.
' Usage: VisionClient.exe WIDTH HEIGHT COG_X COG_Y FRAMES [socket path]
Module VisionClient

    Sub Main(ByVal args As String())
        If args.Length < 5 Then
            Console.WriteLine("usage: VisionClient.exe WIDTH HEIGHT COG_X COG_Y FRAMES [socket path]")
            Environment.Exit(2)
        End If
        Dim width As Integer = CInt(args(0)), height As Integer = CInt(args(1))
        Dim ascii As Text.Encoding = Text.Encoding.ASCII
        Dim image(width * height * 3 - 1) As Byte
        For i As Integer = 0 To image.Length - 1
            image(i) = CByte(i Mod 251)
        Next
        Dim sock As New Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified)
        sock.Connect(New Mono.Unix.UnixEndPoint(If(args.Length > 5, args(5), "/tmp/rrpipe")))
        Try
            Using pipe As New NetworkStream(sock, True)
                For frame As Integer = 1 To CInt(args(4))
                    SendVariable(pipe, "width", {CByte(width And &HFF), CByte(width >> 8)})
                    SendVariable(pipe, "height", {CByte(height And &HFF), CByte(height >> 8)})
                    SendVariable(pipe, "image", image)
                    SendVariable(pipe, "COG_X", ascii.GetBytes(args(2)))
                    SendVariable(pipe, "COG_Y", ascii.GetBytes(args(3)))
                    SendVariable(pipe, "BLOB_COUNT", ascii.GetBytes("1"))
                    WriteInt(pipe, 0)
                    Dim nameLength As Integer = ReadInt(pipe)
                    Do While nameLength > 0
                        Dim name As String = ascii.GetString(ReadBytes(pipe, nameLength))
                        Dim data As Byte() = ReadBytes(pipe, ReadInt(pipe))
                        If name = "image" Then
                            Console.WriteLine("frame " & frame & ": image " & data.Length & " bytes, red and blue swapped: " & If(Swapped(image, data), "yes", "no"))
                        Else
                            Console.WriteLine("frame " & frame & ": " & name & " = " & ascii.GetString(data))
                        End If
                        nameLength = ReadInt(pipe)
                    Loop
                    Threading.Thread.Sleep(100)
                Next
                WriteInt(pipe, -1)
                Console.WriteLine("quit, answered " & ReadInt(pipe))
            End Using
        Catch ex As IO.IOException
            Console.WriteLine("the pipe closed: " & ex.Message)
        End Try
    End Sub

    Private Function Swapped(ByVal sent As Byte(), ByVal back As Byte()) As Boolean
        If back.Length <> sent.Length Then Return False
        For i As Integer = 0 To sent.Length - 3 Step 3
            If back(i) <> sent(i + 2) OrElse back(i + 1) <> sent(i + 1) OrElse back(i + 2) <> sent(i) Then Return False
        Next
        Return True
    End Function

    Private Sub SendVariable(ByVal pipe As NetworkStream, ByVal name As String, ByVal data As Byte())
        WriteInt(pipe, name.Length)
        pipe.Write(Text.Encoding.ASCII.GetBytes(name), 0, name.Length)
        WriteInt(pipe, data.Length)
        pipe.Write(data, 0, data.Length)
    End Sub

    Private Sub WriteInt(ByVal pipe As NetworkStream, ByVal value As Integer)
        pipe.Write(BitConverter.GetBytes(value), 0, 4)
    End Sub

    Private Function ReadInt(ByVal pipe As NetworkStream) As Integer
        Return BitConverter.ToInt32(ReadBytes(pipe, 4), 0)
    End Function

    Private Function ReadBytes(ByVal pipe As NetworkStream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        Do While got < count
            Dim n As Integer = pipe.Read(data, got, count - got)
            If n <= 0 Then Throw New IO.EndOfStreamException("the pipe closed")
            got += n
        Loop
        Return data
    End Function
End Module
