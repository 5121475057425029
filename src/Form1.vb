Imports System
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.Win32.SafeHandles
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Form that turns on-screen buttons, joysticks and sliders into an 8-byte control packet for a
''' remote reached through an XBee radio on a serial port, and can also take the right joystick
''' values from a local named-pipe client. CommThread or VBPipe runs the radio loop on a worker
''' thread, and both call CheckAndTransmitDataPacket to answer the remote from DataPacket while UI
''' handlers update it under mut. FConnectToComm must succeed first, because it sets XBeeCommport
''' and XBeeCurDL and tries to put the radio into API mode.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Set under mut whenever a control changes DataPacket, and cleared when
    ''' CheckAndTransmitDataPacket sends the packet. Together with the next two flags it decides
    ''' whether an XBEE_TRANS_NEW notice goes out.
    ''' </summary>
    Public fDataHasChanged As Boolean
    ''' <summary>
    ''' Keeps the XBEE_TRANS_NEW notice to one per batch of changes; it is cleared again when data
    ''' is sent or a ready packet goes out.
    ''' </summary>
    Public fNewPacketMsgSent As Boolean
    ''' <summary>
    ''' Switched on and off by the remote with XBEE_RECV_REQ_NEW and XBEE_RECV_REQ_NEW_OFF; while it
    ''' is off, changes wait until the remote asks for data.
    ''' </summary>
    Public fNewPacketMsgMode As Boolean
    Public XBeeCommport As String
    ''' <summary>
    ''' Destination written high byte first into bytes 5 and 6 of every frame SendXBeePacket builds;
    ''' parsed from the leading hex digits of the DL box, or 0 when they don't parse.
    ''' </summary>
    Public XBeeCurDL As UInt16
    ''' <summary>
    ''' Sequence byte, bumped by SendXBeePacket before each frame; it wraps from 255 to 1, so 0 is
    ''' never sent.
    ''' </summary>
    Public bAPISeqNum As Byte
    ''' <summary>
    ''' Time since the last data request or ready packet; past 2000 ms, CheckAndTransmitDataPacket
    ''' sends a fresh ready packet.
    ''' </summary>
    Public XBSW As Stopwatch
    Public PacketHdr(4) As Byte
    Public Const DATA_PACKET_SIZE As Integer = 8
    Public Const XBEE_API_PH_SIZE As Integer = 1
    Public Const XBEE_ATRESP_DATA_OFFSET As Integer = 5
    ''' <summary>
    ''' Control values sent to the remote at the PKT_ positions; a data frame carries only the first
    ''' DATA_PACKET_SIZE bytes, indices 0 to 7. UI handlers and worker threads both touch it, so
    ''' writes are made under mut.
    ''' </summary>
    Public DataPacket(DATA_PACKET_SIZE) As Byte
    Public ButtonsState(2) As Byte
    ''' <summary>
    ''' Byte positions in DataPacket: two bitmask bytes for the sixteen buttons, then the joystick
    ''' axes and sliders.
    ''' </summary>
    Public Const PKT_BTNLOW As Integer = 0
    Public Const PKT_BTNHI As Integer = 1
    Public Const PKT_RJOYLR As Integer = 2
    Public Const PKT_RJOYUD As Integer = 3
    Public Const PKT_LJOYLR As Integer = 4
    Public Const PKT_LJOYUD As Integer = 5
    Public Const PKT_RSLIDER As Integer = 6
    Public Const PKT_LSLIDER As Integer = 7
    Public Const PKT_RPOT As Integer = 8
    Public Const PKT_LPOT As Integer = 9
    ' Transmitter packet types
    Public Const XBEE_TRANS_READY As Integer = 1 ' let's user know we are ready to transmitwhatever data you have
    Public Const XBEE_TRANS_NOTREADY As Integer = 2 ' let's user know we are going away xxx
    Public Const XBEE_TRANS_DATA As Integer = 3 ' Transmit current data. No response expected
    Public Const XBEE_TRANS_NEW As Integer = 4 ' I have new packet to transmit.
    ''' <summary>
    ''' A transmit type goes into byte 8 of each outgoing frame, the first byte after
    ''' SendXBeePacket's fixed header.
    ''' </summary>
    Public Const XBEE_TRANS_SSC_MODE As Integer = 5
    Public Const XBEE_REQ_SN_NI As Integer = 6
    ' Receiver Packet Types
    Public Const XBEE_RECV_REQ_DATA As Integer = &H80 ' Remote is asking DIY to send current data.
    Public Const XBEE_RECV_REQ_NEW As Integer = &H81 'Remote is asking DIY if new data is available
    ''' <summary>
    ''' Receive types are matched against pRx(pOffset), the first byte after the offset that
    ''' CheckAndTransmitDataPacket chooses from the frame's first byte.
    ''' </summary>
    Public Const XBEE_RECV_REQ_NEW_OFF As Integer = &H82
    Public Const XBEE_RECV_NEW_THRESH As Integer = &H83 ' New output <BCD value (1 byte)><BCD Low button thresh (1 bytes)><BCD high button thresh (1 byte)>
    Public Const XBEE_RECV_DISP_VAL As Integer = &H84 'This byte specifies a 2-byte value (high byte first) to be placed on the LCD Display
    Public Const XBEE_RECV_DISP_STR As Integer = &H85 'This byte specifies a string to be placed on the LCD Display
    Public Const XBEE_PLAY_SOUND As Integer = &H86
    Public Const XBEE_SSC_MODE_EXITED As Integer = &H87
    ''' <summary>
    ''' APISetLValue also compares this value with the first byte of an AT reply.
    ''' </summary>
    Public Const XBEE_SEND_SN_NI_DATA As Integer = &H88

    Public Const FILE_ATTRIBUTE_NORMAL As Integer = 128
    Public Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    ''' <summary>
    ''' Equals &amp;H80000000, held in a signed 32-bit Integer.
    ''' </summary>
    Public Const FILE_FLAG_WRITE_THROUGH As Integer = -2147483648
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    Public Const ERROR_OPERATION_ABORTED As Long = 995
    Public Const ERROR_IO_INCOMPLETE As Long = 996
    Public Const ERROR_IO_PENDING As Long = 997
    ''' <summary>
    ''' ConnectNamedPipe fails with this code when a client connected before the call; VBPipe_DoWork
    ''' counts that as a connection.
    ''' </summary>
    Public Const ERROR_PIPE_CONNECTED As Long = 535

    'mode types
    Public Const PIPE_ACCESS_DUPLEX As Integer = &H3

    'read types
    Public Const PIPE_READMODE_MESSAGE As Integer = &H2

    'wait types
    Public Const PIPE_TYPE_MESSAGE As Integer = &H4

    'wait types
    Public Const PIPE_WAIT As Integer = &H0 'Yes i know this is 0 in hex too, but must specify.

    Public Const FILE_BEGIN As Integer = 0 'Move the pointer relative to the beginning of the file.
    Public Const FILE_CURRENT As Integer = 1  'Moves from the current file pointer.
    Public Const FILE_END As Integer = 2  'Moves from the end-of-file marker.

    Public Const INVALID_HANDLE_VALUE As Integer = -1

    Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As Integer
    Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer
    Public Const GMEM_FIXED As Integer = &H0
    Public Const GMEM_ZEROINIT As Integer = &H40
    Public Const GPTR As Integer = (GMEM_FIXED Or GMEM_ZEROINIT)
    Public Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = 20
    Public Const SECURITY_DESCRIPTOR_REVISION As Integer = 1

    ''' <summary>
    ''' Every field is a 32-bit Integer, which matches the structure's layout in a 32-bit process.
    ''' The pipe reads pass a zero-filled instance.
    ''' </summary>
    Public Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    ''' <summary>
    ''' Three 32-bit Integers, so Len(sa) in VBPipe_DoWork gives 12.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure
    ' This is the function that creates a named pipe to which
    ' clients can send messages
    ' lpName = user defined pipe name, of the form "\\.\pipe\pipename"
    ' dwOpenMode = see wrapper function below
    ' dwPipeMode = see wrapper function below
    ' nMaxInstances = maximum number of instances that can be created
    ' nOutBufferSize = number of bytes to reserve for the output buffer
    ' nInBufferSize = number of bytes to reserve for the input buffer
    ' nDefaultTimeOut = default time-out value in milliseconds (client)
    ' lpSecurityAttributes = security descriptor
    Declare Function CreateNamedPipe Lib "kernel32" Alias _
    "CreateNamedPipeA" (ByVal lpName As String, _
    ByVal dwOpenMode As Integer, _
    ByVal dwPipeMode As Integer, _
    ByVal nMaxInstances As Integer, _
    ByVal nOutBufferSize As Integer, _
    ByVal nInBufferSize As Integer, _
    ByVal nDefaultTimeOut As Integer, _
    ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) _
    As Integer


    ' Called to create a new security descriptor
    Declare Function InitializeSecurityDescriptor Lib _
    "advapi32.dll" (ByVal pSecurityDescriptor As Integer, _
    ByVal dwRevision As Integer) As Integer

    ' Called to set the access control list of the descriptor
    Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" _
    (ByVal pSecurityDescriptor As Integer, _
    ByVal bDaclPresent As Integer, ByVal pDacl As Integer, _
    ByVal bDaclDefaulted As Integer) As Integer

    ' Called to wait for a client to connect.
    Declare Function ConnectNamedPipe Lib "kernel32" _
    (ByVal hNamedPipe As Integer, _
    ByRef lpOverlapped As OVERLAPPED) As Integer

    ' Called to disconnect from a client
    Declare Function DisconnectNamedPipe Lib "kernel32" _
    (ByVal hNamedPipe As Integer) As Integer

    ' Called to write data back to the client
    Declare Function WriteFile Lib "kernel32" _
    (ByVal hFile As Integer, _
    ByVal lpBuffer() As Byte, _
    ByVal nNumberOfBytesToWrite As Integer, _
    ByRef lpNumberOfBytesWritten As Integer, _
    ByRef lpOverlapped As OVERLAPPED) As Integer

    ' Called to read data that the client sent across
    Declare Function ReadFile Lib "kernel32" _
    (ByVal hFile As Integer, _
    ByRef lpBuffer As Byte, _
    ByVal nNumberOfBytesToRead As Integer, _
    ByRef lpNumberOfBytesRead As Integer, _
    ByRef lpOverlapped As OVERLAPPED) As Integer

    ' Called before disconnecting from the client
    ' to flush the pipe of remaining data
    Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile _
    As Integer) As Integer

    ' Called to release the handle of the
    ' named pipe when terminating. Also used by clients
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject _
    As Integer) As Integer

    ' Used to initialize lpOverlapped.offset so the pipe
    ' will always read beginning at zero.
    Declare Function SetFilePointer Lib "kernel32" (ByVal hFile _
    As Integer, ByVal lDistanceToMove As Integer, _
    ByVal lpDistanceToMoveHigh _
    As Integer, ByVal dwMoveMethod As Integer) As Integer

    ' A message handler callback of some sort
    Declare Function CreateThread Lib "kernel32" _
    (ByVal lpSecurityAttributes As Integer, ByVal dwStackSize As Integer, ByVal _
     lpStartAddress As Integer, ByVal lpParameter As Integer, ByVal dwCreationFlags _
     As Integer, ByVal lpThreadId As Integer) As Integer

    ' initializes hEvent of the OVERLAPPED structure
    ' we pass to the pipe functions.
    ' This is the function that creates a named event
    Declare Function CreateEvent Lib "kernel32" _
    Alias "CreateEventA" (ByVal lpEventAttributes As Integer, _
     ByVal bManualReset As Integer, _
     ByVal bInitialState As Integer, _
     ByVal lpName As String) As Integer


    ' Used to wait for the hEvent member of the overlapped
    ' structure to be set when an i/o event is completed;
    Declare Function WaitForMultipleObjects Lib "kernel32" _
    (ByVal nCount As Integer, ByVal lpHandles As Integer, _
    ByVal bWaitAll As Integer, ByVal dwMilliseconds As Integer) _
    As Integer

    Private Const QS_KEY As Long = &H1
    Private Const QS_MOUSEMOVE As Long = &H2
    Private Const QS_MOUSEBUTTON As Long = &H4
    Private Const QS_POSTMESSAGE As Long = &H8
    Private Const QS_TIMER As Long = &H10
    Private Const QS_PAINT As Long = &H20
    Private Const QS_SENDMESSAGE As Long = &H40
    Private Const QS_HOTKEY As Long = &H80
    Private Const QS_ALLINPUT As Long = (QS_SENDMESSAGE Or QS_PAINT Or _
            QS_TIMER Or QS_POSTMESSAGE Or QS_MOUSEBUTTON _
            Or QS_MOUSEMOVE Or QS_HOTKEY Or QS_KEY)

    Public Const INFINITE As Long = -1&

    Declare Function MsgWaitForMultipleObjects Lib "user32" (ByVal _
             nCount As Integer, ByVal pHandles As Integer, ByVal _
             fWaitAll As Integer, ByVal dwMilliseconds As Integer, _
             ByVal dwWakeMask As Integer) As Integer

    ''' <summary>
    ''' Security attributes for the pipe; VBPipe_DoWork fills them with a zero descriptor pointer so
    ''' the pipe gets default security.
    ''' </summary>
    Dim pSD As Integer
    Dim sa As SECURITY_ATTRIBUTES
    ''' <summary>
    ''' Server end of the named pipe. VBPipe_DoWork creates it and closes it in its Finally block,
    ''' and the read and write helpers receive it as an argument.
    ''' </summary>
    Dim hPipe As Integer
    Const szPipeName = "\\.\pipe\rrpipe"
    Const PIPE_BUFFER_SIZE = 4096
    ''' <summary>
    ''' Size limit for pipe data: a value shorter than this is read into VBPipe_DoWork's data
    ''' buffer, and a longer one stays in the pipe for ProcessVariable to read or discard.
    ''' </summary>
    Private Const DATA_BUFFER = 1024
    ''' <summary>
    ''' Longer variable names are cut to MAX_VARNAME_SIZE - 1 bytes and the rest is drained from the
    ''' pipe.
    ''' </summary>
    Private Const MAX_VARNAME_SIZE = 64
    ''' <summary>
    ''' Image state shared across one pipe frame: ProcessVariable fills these fields, Process swaps
    ''' the colour bytes, and VBPipe_DoWork returns the pixels and imageCount to the client.
    ''' </summary>
    Private imageName As String
    Private imageCount As Integer
    Private imageWidth As Integer
    Private imageHeight As Integer
    Private imagePixels() As Byte
    ''' <summary>
    ''' True while VBPipe_DoWork runs; it stops the right joystick handlers from overwriting the
    ''' COG-driven bytes in DataPacket.
    ''' </summary>
    Public RunningWithPipe As Boolean
    Public gbl_hStopEvent As Integer
    ''' <summary>
    ''' Holds other pipe variables shorter than DATA_BUFFER, as strings keyed by name.
    ''' </summary>
    Private variables As New Hashtable

    ''' <summary>
    ''' Shared mutex around DataPacket and fDataHasChanged. UI handlers take it for each change, and
    ''' CheckAndTransmitDataPacket holds it while it copies the packet to the port.
    ''' </summary>
    Private Shared mut As New Threading.Mutex
    ''' <summary>
    ''' Splits an Integer into four bytes, least significant first, which is the order the pipe
    ''' client expects; for example &amp;H12345678 gives &amp;H78, &amp;H56, &amp;H34, &amp;H12.
    ''' </summary>
    Private Function intToByte(ByVal i As Integer)
        Dim arr(0 To 3) As Byte
        arr(0) = i And &HFF
        arr(1) = ((i >> 8) And &HFF)
        arr(2) = ((i >> 16) And &HFF)
        arr(3) = ((i >> 24) And &HFF)
        Return arr
    End Function

    ''' <summary>
    ''' Saves the window size; Form1_Load restores it from the same setting.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        My.Settings.MainFormSize = Me.Size
    End Sub

    ''' <summary>
    ''' Fills the port list and the robot list from settings. If the saved port is no longer
    ''' present, the connect, test and discover buttons start disabled until
    ''' ComLB_SelectedIndexChanged enables them.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Size = My.Settings.MainFormSize
        For Each s As String In My.Computer.Ports.SerialPortNames
            ComLB.Items.Add(s)
        Next
        ' FindString returns -1 when no port name starts with the saved text, and that leaves
        ' nothing selected.
        ComLB.SelectedIndex = ComLB.FindString(My.Settings.Commport)
        If ComLB.SelectedIndex = -1 Then
            TestSSC.Enabled = False
            Connect.Enabled = False
            Connect_pipe.Enabled = False
            Discover.Enabled = False
        End If
        XBeeMy.Text = My.Settings.AtMY
        Dim i As Int16
        ' XBeeDL items are added in RobotList order, and Discover_Click relies on that when it
        ' updates both at the same index.
        For i = 0 To My.Settings.RobotList.Count - 1
            Dim sDL As String = My.Settings.RobotList(i)
            XBeeDL.Items.Add(sDL)
            Debug.Print(sDL)
        Next

        XBeeDL.Text = My.Settings.AtDL
        ButtonsState(PKT_BTNLOW) = 0
        ButtonsState(PKT_BTNHI) = 0
        fDataHasChanged = False
        fNewPacketMsgSent = False
        fNewPacketMsgMode = False
        RSliderVal.Text = RSlider.Value
        LSliderVal.Text = LSlider.Value
        XBSW = New Stopwatch
        RunningWithPipe = False
    End Sub

    ' Receive one XBee API packet
    Private Function APIRecvPacket(ByVal com1 As IO.Ports.SerialPort) As Object
        ' Reads one API frame: a 3-byte header holding the &H7E delimiter and a big-endian length,
        ' then the payload, then a checksum byte. It returns the payload array when the checksum
        ' matches, and a one-element array on a bad delimiter, a checksum mismatch, a timeout or
        ' an exception, so callers test Count.
        Dim bChkSum As Byte
        Dim bNull As Byte()
        Dim pHdr(3) As Byte
        Dim cbRead As Byte
        Dim wLen As UInt16
        Dim pRx As Byte()
        Dim j As UInt16
        Dim p_chksum As UInt16
        Try
            cbRead = 0
            Do
                ' SerialPort.Read may return fewer bytes than asked for, so the loop keeps reading
                ' at the next offset until all three header bytes have arrived.
                cbRead = cbRead + com1.Read(pHdr, cbRead, 3 - cbRead)
            Loop Until cbRead = 3
            ' A first byte other than &H7E means the stream is not at a frame start; the header is
            ' dropped and the caller gets the one-element array.
            If pHdr(0) <> &H7E Then
                ReDim bNull(0)
                Return bNull
            End If
            ' Length is big-endian: header bytes &H00 and &H0E give 14 payload bytes.
            wLen = (pHdr(1) << 8) + pHdr(2)
            ' ReDim sets the upper bound, so pRx has wLen + 1 elements and the last one stays
            ' zero; Count is therefore one more than the payload length.
            ReDim pRx(wLen)
            cbRead = 0
            Do
                cbRead = cbRead + com1.Read(pRx, cbRead, wLen - cbRead)
            Loop Until cbRead = wLen
            bChkSum = com1.ReadByte
            p_chksum = 0
            For j = 0 To wLen - 1
                p_chksum = p_chksum + pRx(j)
            Next
            ' The sum covers only the payload. If the bytes add up to &H1A3, the low byte &HA3
            ' gives a checksum of &HFF - &HA3 = &H5C.
            p_chksum = &HFF - (p_chksum And &HFF)
            If bChkSum = p_chksum Then
                Return pRx
            End If
            Debug.Print("API Recv Packet checksum error: " + bChkSum.ToString + " <> " + p_chksum.ToString)
        Catch exTimeout As TimeoutException
        Catch ex As Exception
            Debug.Print("API Recv Packet exception: " + ex.ToString)
        End Try
        ' Reached on a checksum mismatch or a caught exception; a single element is below every
        ' Count threshold the callers test.
        ReDim bNull(0)
        Return bNull
    End Function

    ' Set an XBee register through an API AT command and check the response
    Private Function APISetLValue(ByVal com1 As IO.Ports.SerialPort, ByVal sName As String, ByVal lval As ULong) As Object
        ' Builds a 12-byte AT frame: delimiter, length 8, two fixed header bytes, the
        ' two-character register name, then the value as four big-endian bytes. It then waits up
        ' to 100 ms for a reply frame. sName must have at least two ASCII characters, and only the
        ' first two are sent.
        Dim bName As Byte()
        Dim pTX(12) As Byte
        Dim i As Byte
        Dim encoding As New System.Text.ASCIIEncoding
        bName = encoding.GetBytes(sName)
        pTX(0) = &H7E
        pTX(1) = 0                       'Length MSB
        pTX(2) = 8                       'Length LSB
        pTX(3) = 8
        pTX(4) = &H2A
        pTX(5) = bName(0)
        pTX(6) = bName(1)
        ' The value is sent big-endian in bytes 7 to 10; for example &H1234 gives 00 00 12 34. Any
        ' bits above 32 are lost when a shifted value is stored into a Byte.
        pTX(7) = lval >> 24
        pTX(8) = (lval >> 16) And &HFF
        pTX(9) = (lval >> 8) And &HFF
        pTX(10) = lval And &HFF
        Dim p_chksum As UInt16 = 0
        Dim bResp As Byte()
        ' pTX has 13 elements, so the loop runs from index 3 to 11. pTX(11) is still zero at this
        ' point, so the sum covers the eight bytes 3 to 10 that the length field counts.
        For i = 3 To pTX.Count - 2
            p_chksum = p_chksum + pTX(i)
        Next
        pTX(11) = &HFF - (p_chksum And &HFF)
        com1.Write(pTX, 0, 12)
        com1.BaseStream.Flush()
        Try
            ' Sets a short read timeout so a radio in transparent mode leads to a timeout and a
            ' False result rather than a long wait; FConnectToComm then falls back to AT command
            ' mode.
            com1.ReadTimeout = 100
            bResp = APIRecvPacket(com1)
            If bResp.Count >= 5 Then
                ' The register is accepted only when the reply echoes this frame's &H2A byte and
                ' both name bytes, and byte 4 is zero.
                If bResp(0) = XBEE_SEND_SN_NI_DATA And bResp(1) = pTX(4) And bResp(2) = bName(0) And bResp(3) = bName(1) And bResp(4) = 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            Debug.Print("API Set LValue: (" + sName + ") " + ex.ToString)
        End Try
        Return False
    End Function

    ' Send an XBee API AT command without parameters
    Private Sub APISendCmd(ByVal com1 As IO.Ports.SerialPort, ByVal sName As String)
        ' Sends an 8-byte AT frame with length 4 and no value, and does not wait for a reply;
        ' Discover_Click reads the responses itself.
        Dim bName As Byte()
        Dim pTX(8) As Byte
        Dim i As Byte
        Dim encoding As New System.Text.ASCIIEncoding
        bName = encoding.GetBytes(sName)
        pTX(0) = &H7E
        pTX(1) = 0                       'Length MSB
        pTX(2) = 4                       'Length LSB
        pTX(3) = 8
        pTX(4) = &H27
        pTX(5) = bName(0)
        pTX(6) = bName(1)
        Dim p_chksum As UInt16 = 0
        ' As in APISetLValue, the loop reaches pTX(7) while it is still zero, so only bytes 3 to 6
        ' count.
        For i = 3 To pTX.Count - 2
            p_chksum = p_chksum + pTX(i)
        Next
        pTX(7) = &HFF - (p_chksum And &HFF)
        com1.Write(pTX, 0, 8)
        com1.BaseStream.Flush()
    End Sub

    ''' <summary>
    ''' Returns True once the radio answers. It first tries API mode at 38400 baud, then AT command
    ''' mode at 38400, then AT command mode at 9600, where it reprograms the radio and switches it
    ''' to API mode. Each attempt opens and closes its own port, so the caller reopens the port
    ''' afterwards; XBeeCommport and XBeeCurDL are set here for later use.
    ''' </summary>
    Private Function FConnectToComm() As Object
        Dim fConnected As Boolean
        Dim s As String
        Try
            fConnected = False
            Try
                ' Only the leading hex digits of the DL text count, so a Discover entry such as
                ' "1234 - Bot (1 2) " gives &H1234; an unparsable value falls back to 0.
                XBeeCurDL = UInt16.Parse(ExtractXbeeDL(XBeeDL.Text), System.Globalization.NumberStyles.HexNumber)
            Catch ex As Exception
                XBeeCurDL = 0
                Debug.Print("Cur DL not set: " + ex.ToString)
            End Try
            Debug.Print("Try connect at 38400")
            XBeeCommport = ComLB.Items(ComLB.SelectedIndex)
            ' First attempt: the radio is assumed to be at 38400 and in API mode already, so
            ' setting MY and DL by API frames acts as the test.
            Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
                com1.Handshake = Handshake.None
                Threading.Thread.Sleep(20)
                ClearInputBuffer(com1)
                ' VB's And does not short-circuit, so DL is set even when setting MY fails; both
                ' must succeed for API mode to be accepted.
                If APISetLValue(com1, "MY", Convert.ToUInt64(XBeeMy.Text, 16)) And APISetLValue(com1, "DL", XBeeCurDL) Then
                    Debug.Print("XBee is in API mode")
                    fConnected = True
                Else
                    ' Second attempt: "+++" asks a transparent-mode radio for command mode, and
                    ' the AT lines set MY and DL, turn on API mode and leave command mode. Any
                    ' reply line within 50 ms counts as connected.
                    ClearInputBuffer(com1)
                    com1.NewLine = Chr(13)
                    com1.Write("+++")
                    com1.BaseStream.Flush()
                    Threading.Thread.Sleep(20)
                    com1.Write("ATMY " + XBeeMy.Text + vbCr)
                    com1.Write("ATDL " + ExtractXbeeDL(XBeeDL.Text) + Chr(13))
                    com1.Write("ATAP 1" + vbCr)
                    com1.Write("ATCN" + vbCr)
                    com1.BaseStream.Flush()
                    com1.ReadTimeout = 50
                    Try
                        s = com1.ReadLine
                        If s.Length > 0 Then
                            fConnected = True
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End Using
            ' Last attempt, at 9600 baud. The two-second sleeps give a silent gap on each side of
            ' "+++" so the radio enters command mode, and every reply line is echoed to LCDLB.
            If Not fConnected Then
                Debug.Print("Try connect at 9600")
                Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 9600, Parity.None)
                    com1.Handshake = Handshake.None
                    Threading.Thread.Sleep(2000)
                    com1.NewLine = Chr(13)
                    com1.Write("+++")
                    com1.BaseStream.Flush()
                    Threading.Thread.Sleep(2000)
                    com1.Write("atni  PC DIY Remote" + vbCr)
                    com1.Write("ATGT 3" + vbCr)
                    com1.Write("ATMY " + XBeeMy.Text + vbCr)
                    com1.Write("ATDL " + ExtractXbeeDL(XBeeDL.Text) + Chr(13))
                    com1.Write("ATBD 5" + vbCr)
                    com1.BaseStream.Flush()
                    Threading.Thread.Sleep(50)
                    com1.ReadTimeout = 200
                    Try
                        Do
                            s = com1.ReadLine
                            If s.Length <= 0 Then
                                Exit Do
                            End If
                            LCDLB.Items.Add(s)
                            fConnected = True
                        Loop
                    Catch ex As Exception
                    End Try
                    LCDLB.TopIndex = LCDLB.Items.Count - 1
                    com1.Write("ATCN" + vbCr)
                    com1.BaseStream.Flush()
                    ' Only the local port object changes here; the radio takes its new rate from
                    ' the ATBD command, and the next block reopens the port at 38400.
                    com1.BaudRate = 38400
                End Using
                ' After the 9600 setup the radio is put into API mode at 38400, so the next
                ' connection takes the first path.
                If fConnected Then
                    Debug.Print("Try converting to API mode")
                    Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
                        com1.Handshake = Handshake.None
                        Threading.Thread.Sleep(20)
                        com1.NewLine = Chr(13)
                        com1.Write("+++")
                        com1.BaseStream.Flush()
                        Threading.Thread.Sleep(20)
                        com1.Write("ATAP 1" + vbCr)
                        com1.Write("ATCN" + vbCr)
                        com1.BaseStream.Flush()
                        ClearInputBuffer(com1)
                    End Using
                End If
            End If
            ' False here means none of the three attempts got a reply.
            Return fConnected
        Catch ex As Exception
            ' Any exception, such as no port selected or a port that won't open, beeps and reports
            ' failure without changing the UI.
            Beep()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Radio loop for the plain connection. It opens the port at 38400 and polls
    ''' CheckAndTransmitDataPacket without pausing until cancelled, then tells the remote it is
    ''' going away. Progress 0 and 99 mark start and end for CommThread_ProgressChanged.
    ''' </summary>
    Private Sub CommThread_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CommThread.DoWork
        CommThread.ReportProgress(0)
        XBSW.Start()
        Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
            com1.Handshake = Handshake.None
            com1.DtrEnable = False
            com1.NewLine = Chr(13)

            ' The Connect button's disconnect branch calls CancelAsync, which ends this loop after
            ' the current pass.
            Do While Not CommThread.CancellationPending
                CheckAndTransmitDataPacket(com1)
            Loop
            ' Sent before the Using block closes the port, so the remote learns the link is going
            ' down.
            XBeeTransNotReady(com1)
        End Using
        CommThread.ReportProgress(99)

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so it can touch LCDLB directly; values below 10 mark start and values
    ''' above 90 mark end.
    ''' </summary>
    Private Sub CommThread_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles CommThread.ProgressChanged
        If e.ProgressPercentage < 10 Then
            Me.LCDLB.Items.Add("*** Thread Start ***")
            LCDLB.TopIndex = LCDLB.Items.Count - 1
        ElseIf e.ProgressPercentage > 90 Then
            Me.LCDLB.Items.Add("*** Thread Canceled ***")
            LCDLB.TopIndex = LCDLB.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' The button text holds the connection state. Connecting seeds DataPacket from the controls,
    ''' since the change handlers only fire on later changes, then starts CommThread and disables
    ''' the pipe and test buttons so two loops can't share the port.
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect.Click
        If Connect.Text = "Connect" Then
            If FConnectToComm() Then
                Connect.Text = "Disconnect"

                DataPacket(PKT_BTNLOW) = 0
                DataPacket(PKT_BTNHI) = 0

                DataPacket(PKT_LJOYUD) = LJoyUD.Value
                DataPacket(PKT_LJOYLR) = LJoyLR.Value
                DataPacket(PKT_RJOYUD) = RJoyUD.Value
                DataPacket(PKT_RJOYLR) = RJoyLR.Value
                DataPacket(PKT_LSLIDER) = LSlider.Value
                DataPacket(PKT_RSLIDER) = RSlider.Value
                CommThread.RunWorkerAsync()
                TestSSC.Enabled = False
                Connect_pipe.Enabled = False

            End If
        Else
            ' CancelAsync only sets a flag, so the worker keeps the port until its loop notices
            ' it.
            Connect.Text = "Connect"
            CommThread.CancelAsync()
            TestSSC.Enabled = True
            Connect_pipe.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Buttons B0 to B7 map to bits 0 to 7 of the low button byte, and B8 to BF to bits 0 to 7 of
    ''' the high byte. MouseDown sets the bit and MouseUp clears it, so a bit stays set only while
    ''' its button is held. For example, holding B2 and BA gives low byte &amp;H04 and high byte
    ''' &amp;H04.
    ''' </summary>
    Private Sub B0_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B0.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H1)

        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B0_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B0.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H1)
        fDataHasChanged = True
        mut.ReleaseMutex()

    End Sub

    Private Sub B1_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B1.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H2)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B1.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H2)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B2_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B2.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H4)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B2.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H4)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B3_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B3.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H8)
        fDataHasChanged = True
        mut.ReleaseMutex()

    End Sub

    Private Sub B3_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B3.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H8)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B4_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B4.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H10)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B4_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B4.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H10)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B5_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B5.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H20)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B5_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B5.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H20)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B6_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B6.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H40)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B6_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B6.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H40)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B7_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B7.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And Not (&H80)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B7_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B7.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or (&H80)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B8_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B8.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H1)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B8_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B8.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H1)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B9_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles B9.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H2)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B9_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B9.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H2)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BA_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BA.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H4)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BA.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H4)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BB_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BB.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H8)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BB.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H8)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BC_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BC.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H10)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BC.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H10)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BD_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BD.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H20)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BD.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H20)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BE_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BE.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H40)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BE_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BE.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H40)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BF_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles BF.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And Not (&H80)
        fDataHasChanged = True
        mut.ReleaseMutex()

    End Sub

    Private Sub BF_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BF.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or (&H80)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' The scroll value is sent as is, and the label shows it relative to &amp;H80: &amp;HA0 shows
    ''' 32, &amp;H60 shows -32.
    ''' </summary>
    Private Sub LJOYUD_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyUD.ValueChanged
        mut.WaitOne()
        LJoyUDVal.Text = (LJoyUD.Value - &H80).ToString
        DataPacket(PKT_LJOYUD) = LJoyUD.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub LJoyLR_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyLR.ValueChanged
        mut.WaitOne()
        LJoyLRVal.Text = (LJoyLR.Value - &H80).ToString
        DataPacket(PKT_LJOYLR) = LJoyLR.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub RJOYUD_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyUD.ValueChanged
        mut.WaitOne()
        RJoyUDVal.Text = (RJoyUD.Value - &H80).ToString
        ' While the pipe worker runs, ProcessVariable writes the right-joystick bytes from COG_X
        ' and COG_Y, so moving the controls only updates the labels.
        If Not RunningWithPipe Then
            DataPacket(PKT_RJOYUD) = RJoyUD.Value
        End If
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub RJOYLR_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyLR.ValueChanged
        mut.WaitOne()
        RJoyLRVal.Text = (RJoyLR.Value - &H80).ToString
        If Not RunningWithPipe Then
            DataPacket(PKT_RJOYLR) = RJoyLR.Value
        End If
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' The slider value goes into DataPacket as a byte, so the slider's range must fit 0 to 255.
    ''' </summary>
    Private Sub LSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LSlider.ValueChanged
        mut.WaitOne()
        LSliderVal.Text = LSlider.Value
        DataPacket(PKT_LSLIDER) = LSlider.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub RSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RSlider.ValueChanged
        mut.WaitOne()
        RSliderVal.Text = RSlider.Value
        DataPacket(PKT_RSLIDER) = RSlider.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Setting the values to &amp;H80 fires the ValueChanged handlers, and those update DataPacket
    ''' under mut; nothing changes when both axes are already centred.
    ''' </summary>
    Private Sub RJoyCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyCenter.Click
        If RJoyUD.Value <> &H80 Or RJoyLR.Value <> &H80 Then
            RJoyUD.Value = &H80
            RJoyLR.Value = &H80
            fDataHasChanged = True
        End If
    End Sub

    Private Sub LJoyCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyCenter.Click
        If LJoyUD.Value <> &H80 Or LJoyLR.Value <> &H80 Then
            LJoyUD.Value = &H80
            LJoyLR.Value = &H80
            fDataHasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Discards pending input, then reads single bytes until a read returns nothing or 100 ms pass
    ''' without data and the TimeoutException ends the loop. ReadTimeout is left at 100 ms
    ''' afterwards.
    ''' </summary>
    Sub ClearInputBuffer(ByRef com1 As IO.Ports.SerialPort)
        Dim cnt As Byte
        Dim cb As [Byte]()
        ReDim cb(1)
        com1.DiscardInBuffer()
        cnt = 1
        com1.ReadTimeout = 100
        Try
            Do While cnt > 0
                cnt = com1.Read(cb, 0, 1)
            Loop
        Catch e As Exception
        End Try
    End Sub
    ' Send the XBee packet
    Sub SendXBeePacket(ByRef com1 As IO.Ports.SerialPort, ByVal bPHType As Byte, ByVal cbExtra As Byte, ByRef pbextra As Byte())
        ' Builds and sends one frame: delimiter, length, a fixed byte 1, sequence number, the
        ' 16-bit destination XBeeCurDL, a zero byte, the packet type, then cbExtra bytes from
        ' pbextra and a checksum. pbextra must hold at least cbExtra bytes.
        Dim pTX As Byte()
        ' ReDim sets the upper bound, so the array has cbExtra + 11 elements, and only cbExtra +
        ' 10 are written to the port.
        ReDim pTX(cbExtra + XBEE_API_PH_SIZE + 9)
        pTX(0) = &H7E
        pTX(1) = 0                       'Length MSB
        ' Bytes 3 to 8 make six, plus the extras; with DATA_PACKET_SIZE = 8 the length is 14 and
        ' the write is 18 bytes.
        pTX(2) = 6 + cbExtra             'Length LSB
        pTX(3) = 1
        ' The counter goes 1, 2 and so on up to 255, then back to 1.
        If bAPISeqNum = 255 Then
            bAPISeqNum = 1
        Else
            bAPISeqNum += 1
        End If
        pTX(4) = bAPISeqNum
        pTX(5) = (XBeeCurDL >> 8)        'DL MSB
        pTX(6) = (XBeeCurDL And &HFF)   'DL LSB  
        pTX(7) = &H0
        pTX(8) = bPHType
        Dim i As Int32
        ' With cbExtra = 0 nothing is copied; callers still pass a non-empty array because the
        ' parameter is used by reference.
        If cbExtra Then
            For i = 0 To cbExtra - 1
                pTX(9 + i) = pbextra(i)
            Next
        End If
        Dim p_chksum As UInt16
        p_chksum = &H0
        Dim j As Int32
        ' The sum covers the six header bytes and every extra byte, from index 3 to 8 + cbExtra.
        For j = 3 To (8 + cbExtra)
            p_chksum = p_chksum + pTX(j)
        Next
        ' The checksum lands at index cbExtra + 9, the last byte written; with 8 extra bytes that
        ' is index 17 of 18.
        pTX(cbExtra + XBEE_API_PH_SIZE + 9 - 1) = &HFF - (p_chksum And &HFF)
        com1.Write(pTX, 0, cbExtra + XBEE_API_PH_SIZE + 9)
        com1.BaseStream.Flush()
    End Sub

    ''' <summary>
    ''' One pass of the radio loop. If input is waiting, it reads one frame, checks its checksum,
    ''' finds the command byte from the frame's first byte and acts on it. It then sends a one-time
    ''' change notice if the remote asked for one, and a ready packet when no request has come for 2
    ''' seconds. Both worker threads call it, so UI work goes through Me.Invoke.
    ''' </summary>
    Public Sub CheckAndTransmitDataPacket(ByRef com1 As IO.Ports.SerialPort)
        Dim pRx As Byte()
        Dim bChkSum, pOffset, bRXPH, la_bytesread As Byte
        Dim p_chksum, wLen As UInt16
        Dim wPacketDL As UInt16

        Try
            ' Nothing is read when no input is waiting, so a pass with no traffic returns quickly
            ' and only the notice and ready checks run.
            If com1.BytesToRead > 0 Then
                com1.ReadTimeout = 50
                bRXPH = com1.ReadByte
                If (bRXPH <> &H7E) Then
                    Throw New ApplicationException("Not XBee Packet Delim")
                End If
                ' Each ReadByte waits at most the 50 ms ReadTimeout, and a missing byte raises
                ' TimeoutException, which the empty Catch below ignores.
                wLen = ((com1.ReadByte << 8) + com1.ReadByte)
                ReDim pRx(wLen)
                la_bytesread = 0

                ' As in APIRecvPacket, the loop reads until wLen payload bytes have arrived.
                Do
                    la_bytesread = la_bytesread + com1.Read(pRx, la_bytesread, wLen - la_bytesread)
                Loop Until la_bytesread = wLen

                bChkSum = com1.ReadByte

                p_chksum = 0
                For j As Int32 = 0 To (wLen - 1)
                    p_chksum = p_chksum + pRx(j)
                Next
                ' A bad delimiter or checksum throws, and the Catch reports it to LCDLB.
                If bChkSum <> &HFF - (p_chksum And &HFF) Then
                    Throw New ApplicationException("Not XBee Checksum error")
                End If
                ' The frame's first byte decides where the command sits. For &H81 frames the
                ' command is at index 5, and bytes 1 and 2 give the sender's address. For &H80
                ' frames it is at index 11, and wPacketDL stays 0.
                If pRx(0) = XBEE_RECV_REQ_NEW Then
                    pOffset = 5
                    wPacketDL = pRx(1)
                    wPacketDL = (wPacketDL << 8) + pRx(2)
                Else
                    If pRx(0) = XBEE_RECV_REQ_DATA Then
                        pOffset = 11
                    Else
                        ' For &H89 frames and unknown types pOffset stays 0, so the command block
                        ' is skipped.
                        If pRx(0) = &H89 Then
                            pOffset = 0
                        Else
                            Debug.Print("Unknown XBEE Packet: " & Hex(pRx(0)) & " L:" & Hex(wLen))
                            pOffset = 0
                        End If
                    End If
                End If
                If pOffset Then
                    ' wLen becomes the number of bytes after the command byte: a 10-byte frame
                    ' with pOffset 5 leaves 4.
                    wLen = wLen - (pOffset + 1)
                    ' PKT_BTNLOW is 0, so pRx(pOffset + PKT_BTNLOW) is just the command byte.
                    If pRx(pOffset + PKT_BTNLOW) = XBEE_RECV_REQ_DATA Then
                        mut.WaitOne()
                        ' The send runs under mut so the packet and the cleared flags match; a
                        ' change made during the send is caught by the next pass.
                        SendXBeePacket(com1, XBEE_TRANS_DATA, DATA_PACKET_SIZE, DataPacket)
                        fDataHasChanged = False
                        fNewPacketMsgSent = False
                        mut.ReleaseMutex()
                        ' A data request restarts the 2-second wait before the next ready packet.
                        XBSW.Reset()
                        XBSW.Start()
                    ElseIf pRx(pOffset + PKT_BTNLOW) = XBEE_RECV_REQ_NEW Then
                        Debug.Print("Recv XBEE_RECV_REQ_NEW")
                        fNewPacketMsgMode = True
                    ElseIf pRx(pOffset + PKT_BTNLOW) = XBEE_RECV_REQ_NEW_OFF Then
                        Debug.Print("Recv XBEE_RECV_REQ_NEW_OFF")
                        fNewPacketMsgMode = False
                    ElseIf pRx(pOffset + PKT_BTNLOW) = XBEE_RECV_DISP_VAL Then
                        ' A display-value command must carry exactly two bytes, high first: &H01,
                        ' &H2C shows 300.
                        If wLen = 2 Then
                            DisplayRemoteValue((CUShort(pRx(pOffset + PKT_BTNLOW + 1)) << 8) + pRx(pOffset + PKT_BTNLOW + 2))
                        End If
                    ElseIf pRx(pOffset + PKT_BTNLOW) = XBEE_RECV_DISP_STR Then

                        ' The string bytes start just after the command byte, and the sender's
                        ' address from bytes 1 and 2 may be shown in front of it.
                        If wLen > 0 Then
                            DisplayRemoteString(wPacketDL, pRx, pOffset + 1, wLen)
                        End If
                    ElseIf pRx(pOffset + PKT_BTNLOW) = XBEE_PLAY_SOUND Then
                        ' Console.Beep blocks, so this thread does nothing else until the tones
                        ' finish.
                        PlayRemoteSounds(pRx, pOffset + 1, wLen)
                    Else
                    End If

                End If
            End If
        Catch ex2 As TimeoutException
        Catch ex As Exception
            ' Other exceptions are reported on the UI thread, because this method runs on a worker
            ' thread.
            Me.Invoke(New SetTextCallback(AddressOf AddItemToLB), New Object() {"Check and Transmite exception: " + ex.ToString})
        End Try
        ' The notice goes out only when the remote has asked for it, something has changed, and no
        ' notice has been sent since the last data frame or ready packet.
        If fNewPacketMsgMode And fDataHasChanged And fNewPacketMsgSent = False Then
            Dim tmp As Byte()
            ReDim tmp(0)
            SendXBeePacket(com1, XBEE_TRANS_NEW, 0, tmp)
            fNewPacketMsgSent = True
        End If
        ' After 2 seconds with no data request, stale input is dropped and a ready packet restarts
        ' the wait; this repeats every 2 seconds until the remote asks for data.
        If XBSW.ElapsedMilliseconds > 2000 Then
            ClearInputBuffer(com1)
            XBeeTransReady(com1)
        End If
    End Sub

    ''' <summary>
    ''' Sends a ready packet carrying the local address, then restarts the 2-second timer and allows
    ''' a new change notice.
    ''' </summary>
    Public Sub XBeeTransReady(ByRef com1 As IO.Ports.SerialPort)
        Dim bAtMYData As Byte()
        ReDim bAtMYData(2)
        Dim tmpMY As UShort
        ' XBeeMy must hold a hex number no larger than FFFF, or Parse throws; "1A2B" is sent as
        ' &H1A, &H2B.
        tmpMY = UInt16.Parse(XBeeMy.Text, System.Globalization.NumberStyles.HexNumber)
        bAtMYData(0) = (tmpMY >> 8)
        bAtMYData(1) = (tmpMY And &HFF)

        SendXBeePacket(com1, XBEE_TRANS_READY, 2, bAtMYData)
        XBSW.Reset()
        XBSW.Start()
        fNewPacketMsgSent = False
    End Sub

    ''' <summary>
    ''' Carries no extra bytes; the one-element array only fills the by-reference parameter.
    ''' </summary>
    Public Sub XBeeTransNotReady(ByRef com1 As IO.Ports.SerialPort)
        Dim bAtMYData(1) As Byte
        SendXBeePacket(com1, XBEE_TRANS_NOTREADY, 0, bAtMYData)
    End Sub

    ''' <summary>
    ''' Delegate for Me.Invoke, so worker threads can add text to LCDLB on the UI thread.
    ''' </summary>
    Delegate Sub SetTextCallback(ByVal [text] As String)
    Public Sub AddItemToLB(ByVal [text] As String)
        Me.LCDLB.Items.Add([text])
        LCDLB.TopIndex = LCDLB.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Shows cbStr characters of the frame, starting at index cbOffset. If the sender's address
    ''' differs from the current destination, it is shown in hex in front, as "1A: hello".
    ''' </summary>
    Public Sub DisplayRemoteString(ByVal wPacketDL As UInt16, ByRef pstr As Byte(), ByVal cbOffset As Byte, ByVal cbStr As Byte)
        Dim s As String
        If cbStr Then
            ' Mid counts from 1, hence cbOffset + 1. The whole frame is decoded and then cut, so
            ' payload byte k becomes character k + 1.
            s = Mid(System.Text.Encoding.ASCII.GetString(pstr), cbOffset + 1, cbStr)
            If (wPacketDL <> XBeeCurDL) Then
                s = Hex(wPacketDL) & ": " & s
            End If


            ' The check lets this method run from a worker thread or the UI thread.
            If Me.LCDLB.InvokeRequired Then
                Dim d As New SetTextCallback(AddressOf AddItemToLB)
                Me.Invoke(d, New Object() {s})
            Else
                Me.LCDLB.Items.Add(s)
                LCDLB.TopIndex = LCDLB.Items.Count - 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' The bytes after the command come in pairs, first the duration in tens of milliseconds, then
    ''' the frequency in steps of 25 Hz. A pair 20, 40 plays 1000 Hz for 200 ms. Console.Beep
    ''' accepts only 37 to 32767 Hz, so a frequency byte of 0 or 1 throws, and the caller's Catch
    ''' reports it.
    ''' </summary>
    Public Sub PlayRemoteSounds(ByRef pstr As Byte(), ByVal cbOffset As Byte, ByVal cbStr As Byte)
        If cbStr Then
            Dim cb1 As Byte
            Dim cb2 As Byte
            Dim s As String
            Dim feq As Long
            Dim dur As Long
            s = Chr(pstr(cbOffset))
            cb1 = cbOffset + 1
            cb2 = cbOffset + cbStr - 1

            ' cb1 points at each pair's frequency byte, so the loop plays only complete pairs
            ' inside the cbStr bytes.
            While cb1 <= cb2
                feq = pstr(cb1) * 25
                dur = pstr(cb1 - 1) * 10
                Console.Beep(feq, dur)
                cb1 = cb1 + 2
            End While

        End If

    End Sub
    ''' <summary>
    ''' Shows a 16-bit value on LCDLB, going through Invoke when called off the UI thread.
    ''' </summary>
    Public Sub DisplayRemoteValue(ByVal bVal As UInt16)
        If Me.LCDLB.InvokeRequired Then
            Me.Invoke(New SetTextCallback(AddressOf AddItemToLB), New Object() {bVal.ToString})
        Else
            AddItemToLB(bVal.ToString)
        End If
    End Sub

    ''' <summary>
    ''' A valid selection is stored as the default port and enables the buttons that need one.
    ''' </summary>
    Private Sub ComLB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComLB.SelectedIndexChanged
        If ComLB.SelectedIndex >= 0 Then
            My.Settings.Commport = ComLB.Items(ComLB.SelectedIndex).ToString
            TestSSC.Enabled = True
            Connect.Enabled = True
            Connect_pipe.Enabled = True
            Discover.Enabled = True
        Else
            TestSSC.Enabled = False
            Connect.Enabled = False
            Discover.Enabled = False
        End If

    End Sub

    Private Sub XBeeMy_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBeeMy.TextChanged
        My.Settings.AtMY = XBeeMy.Text
    End Sub

    ''' <summary>
    ''' Returns the longest leading run of hex digits: "1A2 - Bot" gives "1A2". An empty string, or
    ''' one that starts with a non-hex character, gives String.Empty, and an all-hex string comes
    ''' back whole. Discover entries put the address first, so this recovers it from the combo text.
    ''' </summary>
    Private Function ExtractXbeeDL(ByRef s As String)
        Dim ch As Char
        Dim i As Int16
        If s.Length = 0 Then
            Return String.Empty
        End If
        For i = 0 To s.Length - 1
            ch = s.Substring(i, 1)
            If (ch >= "0" And ch <= "9") Or _
               (ch >= "a" And ch <= "f") Or _
               (ch >= "A" And ch <= "F") Then
            Else
                If i <> 0 Then
                    Return s.Substring(0, i)
                Else
                    Return String.Empty
                End If
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' The context menu is attached on the first right click and then stays attached.
    ''' </summary>
    Private Sub XBeeDL_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles XBeeDL.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            XBeeDL.ContextMenuStrip = XBeeDLContextMenu
        End If
    End Sub

    ''' <summary>
    ''' The item is removed by text from the settings and by index from the combo.
    ''' </summary>
    Private Sub XBDLCM_DeleteItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBDLCM_DeleteItem.Click
        If XBeeDL.SelectedIndex <> -1 Then
            Dim t As String
            t = XBeeDL.Text
            My.Settings.RobotList.Remove(t)
            XBeeDL.Items.RemoveAt(XBeeDL.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' Clears both the saved list and the combo so they stay in step.
    ''' </summary>
    Private Sub XBDLCM_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBDLCM_Clear.Click
        My.Settings.RobotList.Clear()
        XBeeDL.Items.Clear()
        XBeeDL.Text = ""
    End Sub

    Private Sub XBeeDL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBeeDL.TextChanged
        My.Settings.AtDL = XBeeDL.Text
    End Sub

    ''' <summary>
    ''' Test run: connects, reads the radio's MY and DL in AT command mode, sends a ready packet and
    ''' the SSC-mode packet, then sends "VER" ten times and prints each reply to the debug output.
    ''' It runs on the UI thread, so the form is unresponsive for several seconds.
    ''' </summary>
    Private Sub TestSSC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestSSC.Click
        Dim DataBuf(1) As Byte
        If FConnectToComm() Then
            Debug.Print("Worked now open at our 38400 to do communication")
            Threading.Thread.Sleep(500)
            Beep()
            Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
                Threading.Thread.Sleep(20)
                com1.NewLine = Chr(13)
                com1.Write("+++")
                com1.BaseStream.Flush()
                Threading.Thread.Sleep(20)
                ' ATMY and ATDL with no value ask the radio to report its settings, and the read
                ' loop below shows each reply line until a read times out.
                com1.Write("ATMY" & vbCr)
                com1.Write("ATDL" + vbCr)
                com1.Write("ATCN" + vbCr)
                com1.BaseStream.Flush()

                com1.ReadTimeout = 50
                Dim s As String = ""
                Try
                    Do
                        s = com1.ReadLine
                        If s.Length > 0 Then
                            Me.LCDLB.Items.Add(s)

                        End If
                    Loop While s.Length > 0
                Catch ex As Exception
                End Try
                LCDLB.TopIndex = LCDLB.Items.Count - 1
                ClearInputBuffer(com1)
                ' Input is cleared first so that stray command-mode replies don't mix with what
                ' the remote sends back.
                XBeeTransReady(com1)
                Threading.Thread.Sleep(500)
                SendXBeePacket(com1, XBEE_TRANS_SSC_MODE, 0, DataBuf)
                Threading.Thread.Sleep(500)
                Dim iCnt As Byte
                ' Waits up to 100 ms for each reply, then pauses 100 ms before sending the next
                ' command.
                For iCnt = 1 To 10
                    com1.Write("VER" + vbCr)
                    com1.ReadTimeout = 100
                    Dim sResp As String
                    Try
                        sResp = com1.ReadLine
                        Debug.Print(sResp)
                    Catch ex As Exception

                    End Try
                    Threading.Thread.Sleep(100)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sends the ND command and reads one reply frame per robot found, waiting up to 3 seconds
    ''' each; a timeout ends the search. Each robot becomes an entry "DL - name (high serial low
    ''' serial) " in XBeeDL and in the saved RobotList.
    ''' </summary>
    Private Sub Discover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Discover.Click
        LCDLB.Items.Add("Start Robot Search")
        LCDLB.TopIndex = LCDLB.Items.Count - 1
        If FConnectToComm() Then
            Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
                APISendCmd(com1, "ND")
                Dim bResp As Byte()
                com1.ReadTimeout = 3000
Loop1:
                bResp = APIRecvPacket(com1)
                ' A reply shorter than 12 elements, such as the one-element array returned on
                ' timeout, ends the search.
                If bResp.Count < 12 Then
                    GoTo Exit1
                End If
                ' The robot's address is bytes 5 and 6, big-endian; the two 32-bit serial halves
                ' are bytes 7 to 10 and 11 to 14.
                Dim uRobotDL As UInt16 = 0
                Dim b As Byte = 5
                Do While b <= 6
                    uRobotDL = (uRobotDL << 8) + bResp(b)
                    b = b + 1
                Loop
                Dim uRobotMYH As UInteger = 0
                b = 7
                Do While b <= 10
                    uRobotMYH = (uRobotMYH << 8) + bResp(b)
                    b = b + 1
                Loop
                Dim uRobotMYL As UInteger = 0
                b = 11
                Do While b <= 14
                    uRobotMYL = (uRobotMYL << 8) + bResp(b)
                    b = b + 1
                Loop
                Dim sRobot As String
                ' The name is read from index 16 up to the second-to-last payload byte. With
                ' address &H10, name "Bot" and serial halves 1 and 2, the entry is "10 - Bot (1 2)
                ' ".
                sRobot = Hex(uRobotDL) + " - " + Mid(System.Text.Encoding.ASCII.GetString(bResp), 17, bResp.Count - 18) & " (" & Hex(uRobotMYH) & " " & Hex(uRobotMYL) & ") "
                ' FindString matches entries that begin with this text, so an identical entry is
                ' only reported.
                If XBeeDL.FindString(sRobot) <> -1 Then
                    LCDLB.Items.Add("Duplicate Found: " + sRobot)
                Else
                    Dim l As Integer
                    Dim fRobotFound As Boolean
                    Dim m As Integer
                    Dim ns As String
                    l = InStr(sRobot, "(")
                    fRobotFound = False
                    If XBeeDL.Items.Count > 0 Then
                        ' An existing entry with the same serial text in brackets is the same
                        ' radio under a new address or name, so it is replaced rather than added
                        ' again.
                        For b = 0 To XBeeDL.Items.Count - 1 'Make sure there are no items that match the DL but with a different comment
                            ns = XBeeDL.Items(b)
                            m = InStr(ns, "(")
                            If l > 0 And m > 0 And Mid(sRobot, l) = Mid(ns, m) Then
                                LCDLB.Items.Add("Item Updated: " + sRobot)
                                XBeeDL.Items.Item(b) = sRobot
                                ' The same index is valid in RobotList because both lists hold the
                                ' same items in the same order.
                                My.Settings.RobotList.Item(b) = sRobot
                                fRobotFound = True
                                Exit For
                            End If
                        Next
                    End If
                    If fRobotFound = False Then
                        XBeeDL.Items.Add(sRobot)
                        LCDLB.Items.Add("Found: " + sRobot)

                        My.Settings.RobotList.Add(sRobot)
                    End If
                End If

                ' Loops back for the next robot's reply; the Using block still owns the port.
                GoTo Loop1
Exit1:
            End Using
            LCDLB.Items.Add("Robot Search - Completed")
            LCDLB.TopIndex = LCDLB.Items.Count - 1
        End If
    End Sub


    ' This function reads a 4-byte integer from the pipe
    Private Function ReadInteger(ByRef hPipe) As Object
        ' Reads four bytes and joins them least significant first, mirroring intToByte: bytes
        ' &H05, 0, 0, 0 give 5. A read that returns no bytes leaves the buffer zeroed, so the
        ' result is 0.
        Dim dataReadVal As Integer
        Dim dataValue As Byte() = {0, 0, 0, 0}
        Dim o As OVERLAPPED

        dataReadVal = 4 ' 4 bytes

        ReadFile(CInt(hPipe), dataValue(0), 4, dataReadVal, o)

        ' convert 4-bytes to int
        ReadInteger = CInt(dataValue(0)) Or _
                        CInt(dataValue(1)) * 256 Or _
                        CInt(dataValue(2)) * 65536 Or _
                        CInt(dataValue(3)) << 24

    End Function


    ' handles error response
    Private Sub ReturnError(ByVal hPipe As Long, ByRef txt As String)
        ' pipe protocol:
        ' int: tag
        ' byte[]: data

        Dim dataWritenVal As Long
        ' Sends an error as one pipe variable named "error": name length 5, the name, then the
        ' text's length and bytes, in the same layout as ReturnBytesVariable.
        Dim bytes() As Byte
        Dim uLen As Integer

        ' relay error back to client

        ' tag
        WriteFile(CInt(hPipe), intToByte(5), 4, dataWritenVal, Nothing)

        ' data
        WriteFile(CInt(hPipe), System.Text.Encoding.ASCII.GetBytes("error"), 5, dataWritenVal, Nothing)

        ' byte-length of data
        uLen = Len(txt)
        bytes = System.Text.Encoding.ASCII.GetBytes(txt)
        WriteFile(CInt(hPipe), intToByte(uLen), 4, dataWritenVal, Nothing)

        ' bytes of data
        WriteFile(CInt(hPipe), bytes, uLen, dataWritenVal, Nothing)
    End Sub


    ' handles responses with a byte array
    Private Sub ReturnBytesVariable(ByVal hPipe As Long, ByRef name As String, ByRef data() As Byte, ByVal dataLen As Long)
        ' length encoded as int (4 bytes) in little-endian byte order

        Dim dataWritenVal As Long
        ' Writes one pipe variable: name length, name, data length, data. Each length is four
        ' bytes, least significant first. The data write is skipped when dataLen is 0.
        Dim bytes() As Byte
        Dim uLen As Integer

        ' name
        uLen = Len(name)
        bytes = System.Text.Encoding.ASCII.GetBytes(name)
        WriteFile(CInt(hPipe), intToByte(uLen), 4, dataWritenVal, Nothing)
        WriteFile(CInt(hPipe), bytes, uLen, dataWritenVal, Nothing)

        ' length

        WriteFile(CInt(hPipe), intToByte(dataLen), 4, dataWritenVal, Nothing)

        ' data
        If dataLen > 0 Then
            WriteFile(CInt(hPipe), data, dataLen, dataWritenVal, Nothing)
        End If
    End Sub

    ' handles responses with an integer
    Private Sub ReturnIntVariable(ByVal hPipe As Long, ByRef name As String, ByVal data As Long)
        ' Sends an integer as decimal text: a count of 3 goes out as name length 5, "count",
        ' length 1, then "3".
        Dim dataWritenVal As Long
        Dim dataBytes() As Byte
        Dim dataText As String
        Dim nameBytes() As Byte
        Dim uLen As Integer

        ' name
        nameBytes = System.Text.Encoding.ASCII.GetBytes(name)

        ' value
        dataText = data
        dataBytes = System.Text.Encoding.ASCII.GetBytes(dataText)

        ' byte-length of name 
        uLen = Len(name)
        WriteFile(CInt(hPipe), intToByte(uLen), 4, dataWritenVal, Nothing)

        ' the name
        WriteFile(CInt(hPipe), nameBytes, uLen, dataWritenVal, Nothing)

        ' byte-length of data
        uLen = Len(dataText)
        WriteFile(CInt(hPipe), intToByte(uLen), 4, dataWritenVal, Nothing)

        ' the data
        WriteFile(CInt(hPipe), dataBytes, uLen, dataWritenVal, Nothing)
    End Sub

    ' handles variable upload
    Private Sub ProcessVariable(ByVal hPipe As Long, ByRef name() As Byte, ByRef data() As Byte, ByVal dataLen As Long)
        ' Handles one variable from the pipe. "name", "width" and "height" set the image fields.
        ' "image" checks the length against the dimensions and copies or reads the pixels. COG_X
        ' and COG_Y set the right joystick bytes in DataPacket. Any other variable is stored in
        ' variables, or drained when it is long.
        Dim cogVal As Byte
        Dim tmp As String
        Dim varName As String
        varName = System.Text.Encoding.ASCII.GetString(name)
        Dim read As Integer
        Dim s As String
        Dim o As OVERLAPPED

        If varName = "name" Then
            imageName = System.Text.Encoding.ASCII.GetString(data)
            ' The data buffer is reused between variables, so text past dataLen is left over from
            ' earlier reads and must be cut off.
            imageName = imageName.Substring(0, dataLen)
        ElseIf varName = "width" Then
            ' Width and height come as two bytes, least significant first: &H40, &H01 gives 320.
            imageWidth = data(0) + data(1) * 256
        ElseIf varName = "height" Then
            imageHeight = data(0) + data(1) * 256
        ElseIf varName = "image" Then

            ' The exception leaves DoWork, whose Finally closes the pipe; RunWorkerCompleted then
            ' shows its message.
            If imageWidth = 0 Or imageHeight = 0 Then
                ReturnError(hPipe, "Error - missing image dimensions before image data!")
                Throw New InvalidDataException("Image data came before its width and height")
            End If
            ' Three bytes per pixel: a 320 by 240 image must be exactly 230400 bytes.
            If dataLen <> imageWidth * imageHeight * 3 Then
                ReturnError(hPipe, "Error - length of data and dimensions of image" & vbNewLine & _
                "           disagree! (width:" & imageWidth & " height:" & imageHeight & _
                " len:" & dataLen & ")" & vbNewLine)
                Throw New InvalidDataException("Image data length " & dataLen & " does not match width " & imageWidth & " and height " & imageHeight)
            End If

            ' The upper bound dataLen gives one more element than the pixel bytes.
            ReDim imagePixels(0 To dataLen)
            read = 0
            ' This test must match VBPipe_DoWork's: data shorter than DATA_BUFFER was already read
            ' into the buffer, while longer data is still in the pipe and is read straight into
            ' imagePixels.
            If dataLen < DATA_BUFFER Then
                Array.Copy(data, imagePixels, dataLen)
            Else
                ReadFile(CInt(hPipe), imagePixels(0), CInt(dataLen), read, o)
            End If

        ElseIf varName = "COG_X" Then
            tmp = System.Text.Encoding.ASCII.GetString(data)
            tmp = tmp.Substring(0, dataLen)
            If imageWidth > 0 Then
                ' The centre position is scaled to 0 to 255 by the image width; if width is 0,
                ' cogVal keeps its initial 0.
                cogVal = Val(tmp) * 255 / imageWidth
            End If
            ' Maps the scaled value to half range, inverted around 128. With width 320, COG_X 0
            ' gives 192, 160 gives 128 and 320 gives 64 after rounding.
            DataPacket(PKT_RJOYLR) = (128 - ((cogVal - 128) / 2))
            fDataHasChanged = True
            Debug.Print(cogVal)
        ElseIf varName = "COG_Y" Then
            tmp = System.Text.Encoding.ASCII.GetString(data)
            tmp = tmp.Substring(0, dataLen)
            If imageHeight > 0 Then
                cogVal = Val(tmp) * 255 / imageHeight
            End If
            DataPacket(PKT_RJOYUD) = (128 - ((cogVal - 128) / 2))
            fDataHasChanged = True
            Debug.Print(cogVal)

        Else

            ' Long values are read out of the pipe and dropped so the next length read lines up.
            If dataLen >= DATA_BUFFER Then
                Dim skipped(0 To dataLen) As Byte
                ReadFile(CInt(hPipe), skipped(0), CInt(dataLen), read, o)
            Else
                s = System.Text.Encoding.ASCII.GetString(data)
                s = s.Substring(0, dataLen)
                variables(varName) = s
            End If
        End If
    End Sub

    ' process variables
    Public Sub Process()
        ' Swaps the first and third byte of each 3-byte pixel in place; nothing happens until both
        ' width and height are known.
        Dim tmp As Long
        Dim tmpByte As Byte
        Dim i As Long
        ' swap the red and blue bytes of each pixel
        tmp = imageWidth * 3

        If imageWidth = 0 Or imageHeight = 0 Then
            Exit Sub
        End If

        ' The last i is the start of the final pixel, so i + 2 stays within the width × height × 3
        ' pixel bytes.
        For i = 0 To (tmp * imageHeight) - 3 Step 3
            tmpByte = imagePixels(i)
            imagePixels(i) = imagePixels(i + 2)
            imagePixels(i + 2) = tmpByte
        Next

    End Sub

    ''' <summary>
    ''' Pipe server. It creates the named pipe and opens the radio port, waits for one client, then
    ''' reads frames of named variables. Each variable goes to ProcessVariable, followed by one
    ''' radio pass. At each frame end the processed image and count go back to the client. When the
    ''' client leaves or quits, the worker disconnects, tells the remote it is going away, and ends.
    ''' </summary>
    Private Sub VBPipe_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles VBPipe.DoWork
        VBPipe.WorkerReportsProgress = True
        VBPipe.ReportProgress(0)
        VBPipe.WorkerSupportsCancellation = True
        Dim l_bytes As Integer
        Dim dwOpenMode As Integer
        Dim dwPipeMode As Integer
        Dim cntRead As Integer
        Dim o As OVERLAPPED
        Dim data(0 To DATA_BUFFER) As Byte
        Dim hEvent As Long
        Dim Length As Integer
        ' From here on, the right-joystick controls stop writing DataPacket, and the Finally block
        ' turns this off again.
        RunningWithPipe = True


        Dim lreturnVal As Integer

        ' create a security attributes structure without an explicit
        ' security descriptor, so the pipe gets the default security
        ' of the current user's access token
        pSD = 0
        sa.nLength = Len(sa)

        sa.lpSecurityDescriptor = pSD
        sa.bInheritHandle = True

        ' create our named pipe
        hEvent = CreateEvent(0, 0, 0, 0)
        o.hEvent = hEvent
        ' No overlapped flag is set, so ConnectNamedPipe and the reads and writes below block
        ' until they finish.
        dwOpenMode = PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH
        dwPipeMode = PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE
        ' Up to 10 instances, a 10000-byte output buffer, a 2000-byte input buffer and a 10000 ms
        ' default timeout; message mode keeps each write as one message.
        hPipe = CreateNamedPipe(szPipeName, _
                        dwOpenMode, _
                        dwPipeMode, _
                        10, _
                        10000, _
                        2000, _
                        10000, _
                        sa)

        XBSW.Start()

        Try
            ' The port is opened after the pipe, and the Finally block below closes both handles
            ' whether or not this succeeds.
            Using com1 As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, Parity.None)
                com1.Handshake = Handshake.None
                com1.DtrEnable = False
                com1.NewLine = Chr(13)
                VBPipe.ReportProgress(10)

                ' accept a message from the client
                ' wait for a client to connect.
                While VBPipe.CancellationPending = False

                    VBPipe.ReportProgress(20)
                    ' Blocks until a client connects, so a cancel request is only noticed between
                    ' attempts.
                    lreturnVal = ConnectNamedPipe(hPipe, Nothing)
                    If lreturnVal > 0 Or Marshal.GetLastWin32Error() = ERROR_PIPE_CONNECTED Then
                        VBPipe.ReportProgress(22)
                        ' read bytes from pipe
                        imageCount = 0
                        cntRead = 0
                        Length = 0

                        While VBPipe.CancellationPending = False
                            ' imageCount counts the frames handled for this client and is returned
                            ' as "count".
                            imageCount = imageCount + 1

                            While VBPipe.CancellationPending = False
                                ' Each variable begins with its name length; a value of 0 or less
                                ' ends the frame.
                                Length = ReadInteger(hPipe)

                                If Length <= 0 Then
                                    GoTo DoneReading
                                End If

                                Dim name() As Byte
                                ' A name shorter than MAX_VARNAME_SIZE is read whole. A longer one
                                ' has its first 63 bytes read into a 64-byte array, whose last
                                ' byte stays zero, and the rest skipped. A name of length 100
                                ' reads 63 bytes and skips 37. The trailing zero means a cut name
                                ' matches none of the names ProcessVariable knows.
                                If Length < MAX_VARNAME_SIZE Then
                                    l_bytes = Length
                                    ReDim name(0 To Length - 1)
                                    ReadFile(hPipe, name(0), Length, l_bytes, Nothing)
                                Else
                                    ' chop off
                                    l_bytes = MAX_VARNAME_SIZE
                                    ReDim name(0 To MAX_VARNAME_SIZE - 1)
                                    ReadFile(hPipe, name(0), MAX_VARNAME_SIZE - 1, l_bytes, Nothing)
                                    Dim skipped(0 To Length - MAX_VARNAME_SIZE) As Byte
                                    ReadFile(hPipe, skipped(0), Length - MAX_VARNAME_SIZE + 1, l_bytes, Nothing)
                                End If

                                Length = ReadInteger(hPipe)

                                ' Data of DATA_BUFFER bytes or more is left in the pipe for
                                ' ProcessVariable, which reads it or drains it by the same test.
                                If Length < DATA_BUFFER Then
                                    l_bytes = Length
                                    ReadFile(hPipe, data(0), Length, l_bytes, Nothing)
                                End If

                                ProcessVariable(hPipe, name, data, Length)
                                ' The radio is serviced once per variable, so a client that stops
                                ' sending also stops the replies to the remote.
                                CheckAndTransmitDataPacket(com1)
                                VBPipe.ReportProgress(50)
                            End While

    ' Reached through the GoTo with Length 0 or below, or when cancellation ends the inner loop,
    ' in which case Length keeps the last length read.
    DoneReading:

                            ' at the end of the read loop
                            '     Length will be < 0 if we read a quit short-circuit from the stream in the tight loop
                            If Length >= 0 Then
                                ' process our data
                                Me.Process()

                                ' return result to client as a series of pipe variables        
                                ReturnBytesVariable(hPipe, "image", imagePixels, imageWidth * imageHeight * 3)
                                ReturnIntVariable(hPipe, "count", imageCount)
                                ' done-command
                                WriteFile(hPipe, intToByte(0), 4, cntRead, Nothing)
                                FlushFileBuffers(hPipe)
                            Else
                                ' otherwise, if we had the QUIT command, don't write anything to the pipe
                                Exit While
                            End If

                            ' cntRead holds the byte count of the end-of-frame write, so a failed
                            ' write to a departed client ends the session.
                            If cntRead <= 0 Then
                                Exit While
                            End If
                        End While

                        ' Sends the last length read back to the client before disconnecting,
                        ' whether the session ended by quit, cancel or a failed write.
                        WriteFile(hPipe, intToByte(Length), 4, cntRead, Nothing)
                        FlushFileBuffers(hPipe)
                        DisconnectNamedPipe(hPipe)
                        ' Leaves the connect loop too, so the worker handles one client and then
                        ' finishes.
                        Exit While
                    End If
                End While
                ' Sent while the port is still open, before the Using block closes it.
                XBeeTransNotReady(com1)
                VBPipe.ReportProgress(90)
            End Using
        Finally
            ' Runs even when ProcessVariable throws, so the pipe and event handles are closed and
            ' the joystick controls take over again.
            CloseHandle(hPipe)
            CloseHandle(CInt(hEvent))
            VBPipe.ReportProgress(99)
            RunningWithPipe = False
        End Try
    End Sub

    ''' <summary>
    ''' Maps VBPipe_DoWork's progress codes to status lines on the UI thread; code 50, sent after
    ''' each variable, shows the COG-driven joystick bytes instead.
    ''' </summary>
    Private Sub VBPipe_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles VBPipe.ProgressChanged
        If e.ProgressPercentage < 10 Then
            Me.LCDLB.Items.Add("*** VBPipe work started ***")
        ElseIf e.ProgressPercentage = 10 Then
            Me.LCDLB.Items.Add("*** Com active ***")
        ElseIf e.ProgressPercentage = 20 Then
            Me.LCDLB.Items.Add("*** VBPipe waiting ***")
        ElseIf e.ProgressPercentage = 22 Then
            Me.LCDLB.Items.Add("*** VBPipe active ***")
        ElseIf e.ProgressPercentage = 50 Then

            CogX.Text = DataPacket(PKT_RJOYLR)
            CogY.Text = DataPacket(PKT_RJOYUD)
        ElseIf e.ProgressPercentage = 90 Then
            Me.LCDLB.Items.Add("*** Com disconnected ***")
        ElseIf e.ProgressPercentage = 99 Then
            Me.LCDLB.Items.Add("*** VBPipe closed ***")
        End If
        LCDLB.TopIndex = LCDLB.Items.Count - 1
    End Sub


    ''' <summary>
    ''' Brings the buttons back and resets the connect text, whether the worker ended normally, by
    ''' cancel or with an error.
    ''' </summary>
    Private Sub VBPipe_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles VBPipe.RunWorkerCompleted
        If Not (e.Error Is Nothing) Then
            MessageBox.Show(e.Error.Message)
        ElseIf e.Cancelled Then
            Me.LCDLB.Items.Add("VBPipe Canceled")
        End If
        Connect.Enabled = True

        Connect_pipe.Enabled = True
        Connect.Text = "Connect"
    End Sub

    Private Sub LCDLB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LCDLB.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            LCDLB.ContextMenuStrip = PMTerminal
        End If
    End Sub

    Private Sub LBTerminalClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LBTerminalClear.Click
        LCDLB.Items.Clear()
    End Sub

    Private Sub LBTerminalSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LBTerminalSelectAll.Click
        Dim i As Int32
        For i = 0 To LCDLB.Items.Count - 1
            LCDLB.SetSelected(i, True)
        Next
    End Sub

    ''' <summary>
    ''' Joins the selected lines with CRLF and copies them to the clipboard only when at least one
    ''' line is selected.
    ''' </summary>
    Private Sub LBTerminalCopytoClipBoard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LBTerminalCopytoClipBoard.Click
        Dim i As Int32
        Dim sCopy As String = ""
        For i = 0 To LCDLB.Items.Count - 1
            If LCDLB.GetSelected(i) Then
                sCopy = sCopy + LCDLB.Items.Item(i).ToString + vbCrLf
            End If
        Next
        If sCopy <> "" Then
            Clipboard.SetDataObject(sCopy)
        End If
    End Sub


    ''' <summary>
    ''' Shares the Connect button's text as the state flag. Starting seeds DataPacket from the
    ''' controls, runs VBPipe and disables the other connect buttons. Clicking again cancels, and
    ''' VBPipe_RunWorkerCompleted re-enables the buttons once the worker ends.
    ''' </summary>
    Private Sub Connect_pipe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect_pipe.Click
        If Connect.Text = "Connect" Then
            If FConnectToComm() Then

                ' While this text is shown, the next click on this button goes to the cancel
                ' branch.
                Connect.Text = "Pipe&Com active"

                DataPacket(PKT_BTNLOW) = 0
                DataPacket(PKT_BTNHI) = 0

                DataPacket(PKT_LJOYUD) = LJoyUD.Value
                DataPacket(PKT_LJOYLR) = LJoyLR.Value
                DataPacket(PKT_RJOYUD) = RJoyUD.Value
                DataPacket(PKT_RJOYLR) = RJoyLR.Value
                DataPacket(PKT_LSLIDER) = LSlider.Value
                DataPacket(PKT_RSLIDER) = RSlider.Value
                VBPipe.RunWorkerAsync()
                TestSSC.Enabled = False
                Connect.Enabled = False

            End If
        Else
            ' This button stays disabled until RunWorkerCompleted, so it can't start a second
            ' worker before the first has released the port.
            Connect.Text = "Connect"
            Connect_pipe.Enabled = False
            VBPipe.CancelAsync()
        End If

    End Sub

End Class
