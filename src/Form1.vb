''' <summary>
''' Turns a panel of buttons, joysticks and sliders into a 10-byte control packet that goes to an
''' XBee radio over a serial port whenever the radio asks for it, while also serving a named pipe
''' that streams image frames and named variables from another program. Connect_Click puts the radio
''' into a known AT configuration, trying 38400 baud first and then 9600, and then starts the VBPipe
''' worker. That worker owns both the pipe and the serial port and calls CheckAndTransmitDataPacket
''' after every variable it reads. Each frame on the pipe is a run of length-prefixed name/value
''' pairs ending in a zero length. ProcessVariable stores the pairs, turns COG_X and COG_Y into
''' right-stick bytes, and Process swaps the colour bytes before the worker writes back the image, a
''' frame count and a zero terminator. UI handlers and the worker share DataPacket and the three
''' packet flags, mostly under the shared mutex mut, and the XBSW stopwatch triggers a READY message
''' after 2 seconds without a transmission.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Shared by every instance of the form. Each handler that changes DataPacket or the packet
    ''' flags takes it, and CheckAndTransmitDataPacket holds it while copying DataPacket into an
    ''' outgoing packet, so the worker never sends a half-updated set of button bits.
    ''' </summary>
    Private Shared mut As New System.Threading.Mutex()

    ''' <summary>
    ''' Signature used with Me.Invoke in DisplayRemoteString to run AddItemToLB on the UI thread.
    ''' </summary>
    Public Delegate Sub SetTextCallback(ByVal [text] As String)

#Region "Declarations"

    ''' <summary>
    ''' Win32 entry points for the named pipe server in VBPipe_DoWork; handles and pointers are
    ''' declared as 32-bit Integer values.
    ''' </summary>
    Public Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As Integer
    Public Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer

    Public Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer
    Public Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal dwRevision As Integer) As Integer
    Public Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer, ByVal bDaclPresent As Integer, ByVal pDacl As Integer, ByVal bDaclDefaulted As Integer) As Integer
    Public Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Public Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Public Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Public Declare Function SetFilePointer Lib "kernel32" (ByVal hFile As Integer, ByVal lDistanceToMove As Integer, ByVal lpDistanceToMoveHigh As Integer, ByVal dwMoveMethod As Integer) As Integer
    Public Declare Function CreateThread Lib "kernel32" (ByVal lpSecurityAttributes As Integer, ByVal dwStackSize As Integer, ByVal lpStartAddress As Integer, ByVal lpParameter As Integer, ByVal dwCreationFlags As Integer, ByVal lpThreadId As Integer) As Integer
    Public Declare Function CreateEvent Lib "kernel32" Alias "CreateEventA" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Public Declare Function WaitForMultipleObjects Lib "kernel32" (ByVal nCount As Integer, ByVal lpHandles As Integer, ByVal bWaitAll As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Function MsgWaitForMultipleObjects Lib "user32" (ByVal nCount As Integer, ByVal pHandles As Integer, ByVal fWaitAll As Integer, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer) As Integer
    ''' <summary>
    ''' Sequential layout keeps the field order the Win32 calls expect. OVERLAPPED is passed by
    ''' reference, but every shown call passes Nothing, so pipe reads, writes and connects block.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure OVERLAPPED
        Public Internal As Integer
        Public InternalHigh As Integer
        Public offset As Integer
        Public OffsetHigh As Integer
        Public hEvent As Integer
    End Structure
    ''' <summary>
    ''' Passed to CreateNamedPipe; nLength is filled from Len(sa) and lpSecurityDescriptor points at
    ''' the block from GlobalAlloc.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As Integer
        Public bInheritHandle As Integer
    End Structure


    ''' <summary>
    ''' Combined in VBPipe_DoWork into a duplex pipe of message type with message read mode.
    ''' </summary>
    Public Const PIPE_ACCESS_DUPLEX As Integer = &H3
    Public Const PIPE_READMODE_MESSAGE As Integer = &H2
    Public Const PIPE_TYPE_MESSAGE As Integer = &H4
    Public Const PIPE_WAIT As Integer = &H0

    ''' <summary>
    ''' Size given to GlobalAlloc for the security descriptor and the revision given to
    ''' InitializeSecurityDescriptor.
    ''' </summary>
    Public Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = (20)
    Public Const SECURITY_DESCRIPTOR_REVISION As Integer = (1)

    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Public Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Public Const ERROR_OPERATION_ABORTED As Long = 995
    Public Const ERROR_IO_INCOMPLETE As Long = 996
    Public Const ERROR_IO_PENDING As Long = 997
    Public Const INFINITE As Long = -1
    Public Const FILE_BEGIN As Integer = 0
    Public Const FILE_CURRENT As Integer = 1
    Public Const FILE_END As Integer = 2
    Private Const QS_KEY As Long = &H1
    Private Const QS_MOUSEMOVE As Long = &H2
    Private Const QS_MOUSEBUTTON As Long = &H4
    Private Const QS_POSTMESSAGE As Long = &H8
    Private Const QS_TIMER As Long = &H10
    Private Const QS_PAINT As Long = &H20
    Private Const QS_SENDMESSAGE As Long = &H40
    Private Const QS_HOTKEY As Long = &H80
    Private Const QS_ALLINPUT As Long = &HFF
    Public Const INVALID_HANDLE_VALUE As Integer = -1
    Public Const GMEM_FIXED As Integer = &H0
    Public Const GMEM_ZEROINIT As Integer = &H40
    ''' <summary>
    ''' GPTR asks GlobalAlloc for fixed, zero-filled memory, so the returned value can be used
    ''' directly as a pointer.
    ''' </summary>
    Public Const GPTR As Integer = (GMEM_FIXED Or GMEM_ZEROINIT)

    ' Declare interaction constants
    Public Const XBEE_TRANS_READY As Integer = 1
    Public Const XBEE_TRANS_NOTREADY As Integer = 2
    Public Const XBEE_TRANS_DATA As Integer = 3
    Public Const XBEE_TRANS_NEW As Integer = 4
    Public Const XBEE_TRANS_SSC_MODE As Integer = &H5

    ''' <summary>
    ''' Command bytes the radio sends as the first byte of a 4-byte header.
    ''' CheckAndTransmitDataPacket acts on REQ_DATA, REQ_NEW and DISP_VAL and treats any other first
    ''' byte as an error.
    ''' </summary>
    Public Const XBEE_RECV_REQ_DATA As Integer = &H80
    Public Const XBEE_RECV_REQ_NEW As Integer = &H81
    Public Const XBEE_RECV_NEW_THRESH As Integer = &H82
    Public Const XBEE_RECV_DISP_VAL As Integer = &H83
#End Region

    ''' <summary>
    ''' pSD and hPipe are set by VBPipe_DoWork and released at its end, or in
    ''' VBPipe_RunWorkerCompleted when an exception ends the worker first.
    ''' </summary>
    Private pSD As Integer
    Private sa As SECURITY_ATTRIBUTES
    Private hPipe As Integer
    ''' <summary>
    ''' Local pipe name that the client program opens to reach this server.
    ''' </summary>
    Private Const szPipeName As String = "\\.\pipe\rrpipe"
    Private Const PIPE_BUFFER_SIZE As Integer = 4096
    ''' <summary>
    ''' Values of up to DATA_BUFFER bytes are read into the worker's buffer before ProcessVariable
    ''' runs, and longer ones are left in the pipe for it to read or skip. Names of MAX_VARNAME_SIZE
    ''' bytes or more are cut to 63 bytes.
    ''' </summary>
    Private Const DATA_BUFFER As Integer = 1024
    Private Const MAX_VARNAME_SIZE As Integer = 64

    Public Running As Boolean
    Public gbl_hStopEvent As Integer
    ''' <summary>
    ''' Holds the string value of each pipe variable that ProcessVariable does not recognise, keyed
    ''' by name; a later value with the same name replaces the earlier one.
    ''' </summary>
    Private variables As New Hashtable()

    ''' <summary>
    ''' fDataHasChanged is set when a control changes and cleared when a DATA packet is built.
    ''' fNewPacketMsgSent limits the NEW notice to one per change. fNewPacketMsgMode is switched by
    ''' the radio with a REQ_NEW header.
    ''' </summary>
    Public fDataHasChanged As Boolean
    Public fNewPacketMsgSent As Boolean
    Public fNewPacketMsgMode As Boolean
    Public XBeeCommport As String   ' to remember the chosen com port number
    ''' <summary>
    ''' Measures the time since the last DATA or READY packet; CheckAndTransmitDataPacket sends
    ''' READY again once it passes 2000 ms.
    ''' </summary>
    Public XBSW As Stopwatch

    ''' <summary>
    ''' DataPacket(10) declares 11 bytes, but CheckAndTransmitDataPacket sends only indexes 0 to 9,
    ''' which are named by the PKT_ constants below.
    ''' </summary>
    Public PacketHdr(4), DataPacket(10), ButtonsState(2) As Byte
    ''' <summary>
    ''' The two button bytes hold 16 buttons as bits, B0 to B7 in the low byte and B8 to BF in the
    ''' high byte. The other bytes hold positions from 0 to 255, with 128 as stick centre and 0x80
    ''' for the pots.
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

    ''' <summary>
    ''' Splits i into four bytes, least significant first, which is the length format used on the
    ''' pipe. For example, 300 gives 2C 01 00 00 and -1 gives FF FF FF FF.
    ''' </summary>
    Private Function intToByte(ByVal i As Integer)
        Dim bytes(3) As Byte
        bytes(0) = CByte(i And 255)
        bytes(1) = CByte((i >> 8) And 255)
        bytes(2) = CByte((i >> 16) And 255)
        bytes(3) = CByte((i >> 24) And 255)
        Return bytes
    End Function

    ''' <summary>
    ''' Restores the saved port and the MY/DL addresses from the current user's registry key and
    ''' lists the serial ports. Setting SelectedIndex here also fires ComLB_SelectedIndexChanged,
    ''' which writes the port back and sets the button states.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Populate the combo box with the names of all available ports
        Dim regKey As Microsoft.Win32.RegistryKey

        ' CreateSubKey opens the key, or creates it on first run, so the GetValue calls return
        ' Nothing rather than failing when nothing was saved.
        regKey = Microsoft.Win32.Registry.CurrentUser
        Dim regBase As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("software\XBeeDIYRemote")
        Dim xbmy As Object = regBase.GetValue("ATMY")
        Dim xbdl As Object = regBase.GetValue("ATDL")
        For Each sp As String In My.Computer.Ports.SerialPortNames
            ComLB.Items.Add(sp)
        Next
        If (ComLB.Items.Count <> 0) Then
            ' We have some comm ports installed
            Dim so As Object = regBase.GetValue("CommPort")
            ' If the saved port is no longer present, FindString returns -1, so no port is
            ' selected and the check below disables the port buttons.
            If (so <> Nothing) Then
                ' Yes we stored a comm port in registry
                ComLB.SelectedIndex = ComLB.FindString(so.ToString())
            Else
                ' If there was no com port saved, choose the highest com port
                ComLB.SelectedIndex = ComLB.Items.Count - 1
            End If
        End If
        If (ComLB.SelectedIndex = -1) Then
            ' No comm ports, so disable buttons that require active communication
            TestSSC.Enabled = False
            Connect.Enabled = False
            Discover.Enabled = False
        End If
        ' Setting Text fires the TextChanged handlers, which write the same value back to the
        ' registry.
        If (xbmy <> Nothing) Then
            XBeeMy.Text = xbmy.ToString()
        End If
        If (xbdl <> Nothing) Then
            XBeeDL.Text = xbdl.ToString()
        End If

        ' Flags start false, so no NEW notice is sent until a control changes after connecting.
        ButtonsState(PKT_BTNLOW) = 0
        ButtonsState(PKT_BTNHI) = 0
        fDataHasChanged = False
        fNewPacketMsgSent = False
        fNewPacketMsgMode = False
        RSliderVal.Text = RSlider.Value
        LSliderVal.Text = LSlider.Value
        ' The workers and CheckAndTransmitDataPacket use this stopwatch, so it has to exist before
        ' Connect starts VBPipe.
        XBSW = New Stopwatch()
        regKey.Close()
        regBase.Close()
    End Sub
    ''' <summary>
    ''' Tries to reach the radio's command mode at 38400 and, failing that, at 9600, where it also
    ''' sets the node ID, guard time and a baud rate of 38400; any reply line counts as success. On
    ''' success the packet is filled from the current controls and VBPipe starts, opening the port
    ''' again itself. Any exception, such as the port failing to open, only beeps.
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect.Click
        ' As we start the thread to get things going lets establish the comm port
        XBeeCommport = ComLB.Items.Item(ComLB.SelectedIndex)

        If Connect.Text = "Connect" Then
            Dim success As Boolean
            success = False
            Dim sln As String

            ' First try: is xbee in SSC transparent mode at 38400?
            Try
                ' Let's try to see if we are already connected at 38400?
                success = False
                ' The 20 ms pauses around +++ assume the short guard time set by ATGT 3 in the
                ' 9600 path below, which uses 2 s pauses instead.
                Debug.Print("Try connect at 38400")
                Using XBeeCom As IO.Ports.SerialPort =
                    My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)
                    XBeeCom.Handshake = IO.Ports.Handshake.None
                    ' First wait to exit out of 
                    Threading.Thread.Sleep(20)
                    XBeeCom.NewLine = vbCr
                    XBeeCom.Write("+++")
                    XBeeCom.BaseStream.Flush()
                    Threading.Thread.Sleep(20)
                    ' DL goes through ExtractXbeeDL, so a discovered entry such as "1A2B - name"
                    ' sends only 1A2B; ATCN then leaves command mode.
                    XBeeCom.Write("ATMY " & XBeeMy.Text & vbCr)
                    XBeeCom.Write("ATDL " & ExtractXbeeDL(XBeeDL.Text) & vbCr)
                    XBeeCom.Write("ATCN" & vbCr)
                    XBeeCom.BaseStream.Flush()
                    ' Any line within 50 ms means the radio answered in command mode. A timeout
                    ' throws and is swallowed, leaving success False.
                    XBeeCom.ReadTimeout = 50
                    Try
                        sln = XBeeCom.ReadLine()
                        If (sln.Length > 0) Then
                            success = True
                        End If
                    Catch e3 As Exception
                    End Try
                End Using
                If (Not success) Then
                    ' Let's try to communicate at 9600
                    Debug.Print("Try connect at 9600")
                    Using XBeeCom As IO.Ports.SerialPort =
                        My.Computer.Ports.OpenSerialPort(XBeeCommport, 9600, IO.Ports.Parity.None)

                        XBeeCom.Handshake = IO.Ports.Handshake.None
                        ' The long pauses around +++ work without a shortened guard time, at the
                        ' cost of about 4 seconds on the UI thread.
                        Threading.Thread.Sleep(2000)
                        XBeeCom.NewLine = vbCr
                        XBeeCom.NewLine = vbCr
                        XBeeCom.Write("+++")
                        XBeeCom.BaseStream.Flush()
                        Threading.Thread.Sleep(2000)
                        XBeeCom.Write("atni  PC DIY Remote" & vbCr) ' Setup node ID
                        XBeeCom.Write("ATGT 3" & vbCr)
                        XBeeCom.Write("ATMY " & XBeeMy.Text & vbCr)
                        XBeeCom.Write("ATDL " & ExtractXbeeDL(XBeeDL.Text) & vbCr)
                        XBeeCom.Write("ATBD 5" & vbCr) ' Setup baudrate to 38400
                        XBeeCom.BaseStream.Flush()
                        Threading.Thread.Sleep(50)
                        XBeeCom.ReadTimeout = 200
                        ' Reply lines are collected until an empty line or the 200 ms timeout;
                        ' each is shown in LCDLB, and any one of them counts as success.
                        Try
                            Do
                                sln = XBeeCom.ReadLine()
                                If (sln.Length <= 0) Then
                                    Exit Do
                                End If
                                LCDLB.Items.Add(sln)
                                success = True
                            Loop
                        Catch e4 As Exception
                        End Try
                        XBeeCom.Write("ATCN" & vbCr)
                        XBeeCom.BaseStream.Flush()
                        ' Set after ATCN while the port is still open; the port is closed at End
                        ' Using, and VBPipe opens it again at 38400.
                        XBeeCom.BaudRate = 38400
                    End Using
                End If
                If success Then
                    ' OK we have successfully established communication
                    Connect.Text = "Pipe&Com active"
                    ' The packet starts with no buttons pressed, the sticks and sliders at their
                    ' current positions, and both pot bytes at 0x80.
                    DataPacket(PKT_BTNLOW) = 0
                    DataPacket(PKT_BTNHI) = 0
                    DataPacket(PKT_LJOYUD) = LJoyUD.Value
                    DataPacket(PKT_LJOYLR) = LJoyLR.Value
                    DataPacket(PKT_RJOYUD) = RJoyUD.Value
                    DataPacket(PKT_RJOYLR) = RJoyLR.Value
                    DataPacket(PKT_LSLIDER) = LSlider.Value
                    DataPacket(PKT_RSLIDER) = RSlider.Value
                    DataPacket(PKT_RPOT) = &H80
                    DataPacket(PKT_LPOT) = &H80
                    ' From here the worker owns the serial port; Connect stays disabled until
                    ' VBPipe_RunWorkerCompleted enables it again.
                    Me.VBPipe.RunWorkerAsync()
                    Me.TestSSC.Enabled = False
                    Me.Connect.Enabled = False
                End If
            Catch ex As Exception
                Beep()
            End Try
        Else
            Connect.Text = "Connect"
        End If

    End Sub

    ''' <summary>
    ''' Button handlers B0 to BF each set one bit on mouse down and clear it on mouse up. B0 to B7
    ''' use bits 0 to 7 of the low button byte, and B8 to BF use bits 0 to 7 of the high byte. Each
    ''' masks under mut and sets fDataHasChanged so the next poll can send a NEW notice.
    ''' </summary>
    Private Sub B0_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B0.MouseUp
        mut.WaitOne()
        ' &HFE clears bit 0 and keeps the other seven buttons' bits; for example, 0x05 becomes
        ' 0x04.
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HFE
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B0_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B0.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H1
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B1_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B1.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HFD
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B1.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H2
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B2_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B2.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HFB
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B2.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H4
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B3_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B3.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HF7
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B3_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B3.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H8
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B4_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B4.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HEF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B4_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B4.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H10
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B5_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B5.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HDF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B5_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B5.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H20
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B6_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B6.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &HBF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B6_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B6.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H40
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B7_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B7.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) And &H7F
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B7_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B7.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNLOW) = DataPacket(PKT_BTNLOW) Or &H80
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' The high byte starts here: B8 is bit 0 of DataPacket(PKT_BTNHI), so holding B8 and BF
    ''' together gives 0x81.
    ''' </summary>
    Private Sub B8_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B8.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HFE
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B8_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B8.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H1
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B9_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B9.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HFD
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub B9_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B9.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H2
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BA_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BA.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HFB
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BA.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H4
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BB_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BB.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HF7
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BB.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H8
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BC_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BC.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HEF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BC.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H10
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BD_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BD.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HDF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BD.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H20
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BE_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BE.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &HBF
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BE_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BE.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H40
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BF_MouseUp(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BF.MouseUp
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) And &H7F
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub BF_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BF.MouseDown
        mut.WaitOne()
        DataPacket(PKT_BTNHI) = DataPacket(PKT_BTNHI) Or &H80
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Stick labels show the offset from centre, so a raw 128 shows 0 and 255 shows 127, while the
    ''' packet keeps the raw 0 to 255 value.
    ''' </summary>
    Private Sub LJOYUD_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyUD.ValueChanged
        mut.WaitOne()
        LJoyUDVal.Text = CStr(LJoyUD.Value - 128)
        DataPacket(PKT_LJOYUD) = LJoyUD.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub LJoyLR_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyLR.ValueChanged
        mut.WaitOne()
        LJoyLRVal.Text = CStr(LJoyLR.Value - 128)
        DataPacket(PKT_LJOYLR) = LJoyLR.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Only the label and change flag are updated for the right stick. Its packet bytes are set in
    ''' Connect_Click and by the COG_X and COG_Y variables in ProcessVariable.
    ''' </summary>
    Private Sub RJOYUD_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyUD.ValueChanged
        mut.WaitOne()
        RJoyUDVal.Text = CStr(RJoyUD.Value - 128)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub RJOYLR_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyLR.ValueChanged
        mut.WaitOne()
        RJoyLRVal.Text = CStr(RJoyLR.Value - 128)
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' For sliders, the label and the packet byte both hold the raw value.
    ''' </summary>
    Private Sub LSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LSlider.ValueChanged
        mut.WaitOne()
        LSliderVal.Text = CStr(LSlider.Value)
        DataPacket(PKT_LSLIDER) = LSlider.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    Private Sub RSlider_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RSlider.ValueChanged
        mut.WaitOne()
        RSliderVal.Text = CStr(RSlider.Value)
        DataPacket(PKT_RSLIDER) = RSlider.Value
        fDataHasChanged = True
        mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Setting Value fires RJOYUD_ValueChanged and RJOYLR_ValueChanged, which take the mutex
    ''' themselves, so no lock is taken here. Nothing happens when the stick is already centred.
    ''' </summary>
    Private Sub RJoyCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RJoyCenter.Click
        If ((RJoyUD.Value <> 128) Or (RJoyLR.Value <> 128)) Then
            RJoyUD.Value = 128
            RJoyLR.Value = 128
            fDataHasChanged = True
        End If
    End Sub

    Private Sub LJoyCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LJoyCenter.Click
        If ((LJoyUD.Value <> 128) Or (LJoyLR.Value <> 128)) Then
            LJoyUD.Value = 128
            LJoyLR.Value = 128
            fDataHasChanged = True
        End If
    End Sub

    ''' <summary>
    ''' DiscardInBuffer drops what has already arrived, then single-byte reads with a 100 ms timeout
    ''' drain anything still arriving. The loop ends when Read returns 0 or when the line stays
    ''' quiet for 100 ms and a TimeoutException is thrown.
    ''' </summary>
    Public Sub ClearInputBuffer(ByRef com1 As IO.Ports.SerialPort)

        Dim b(1) As Byte
        Dim i As Byte

        com1.DiscardInBuffer()
        i = 1
        com1.ReadTimeout = 100
        Try
            While (i > 0)
                i = com1.Read(b, 0, 1)
            End While
        Catch e As Exception
            ' Just ignore, this is expected
        End Try
    End Sub

    ''' <summary>
    ''' Handles at most one incoming header per call, and only when bytes are waiting. It then sends
    ''' a NEW notice if needed and a READY heartbeat after 2 s without a transmission. The workers
    ''' call it in a loop, and the 50 ms read timeout bounds each read.
    ''' </summary>
    Public Sub CheckAndTransmitDataPacket(ByRef com1 As IO.Ports.SerialPort)
        ' RemoteString holds 21 bytes, which covers the 16-byte limit checked for DISP_VAL text.
        ' PacketToXbee holds 15 bytes, of which 14 are sent.
        Dim DataFromXbee(4), RemoteString(20), PacketToXbee(14) As Byte

        Try
            If (com1.BytesToRead > 0) Then

                com1.ReadTimeout = 50

                ' We need to collect 4 bytes (packet header)
                Dim i As Byte
                i = 0
                Do
                    ' Read may return fewer bytes than asked, so the offset advances until all 4
                    ' header bytes are in. A 50 ms gap throws TimeoutException, which drops the
                    ' partial header.
                    i += com1.Read(DataFromXbee, i, 4 - i)
                    If (i = 4) Then Exit Do
                Loop

                ' If the packet starts with &h80 &hNN &hNN &h00, then it is a request to send
                If ((DataFromXbee(0) = XBEE_RECV_REQ_DATA) And (DataFromXbee(1) = DataFromXbee(2)) And (DataFromXbee(3) = 0)) Then

                    ' A valid request repeats its value byte as the checksum, because the checksum
                    ' of a zero-length payload is that byte alone: 80 07 07 00 asks for data
                    ' tagged 7. Holding mut during the copy keeps a button handler from changing
                    ' DataPacket mid-copy.
                    mut.WaitOne()

                    ' So transmit the current data
                    PacketToXbee(0) = XBEE_TRANS_DATA
                    ' The reply echoes the request's value byte and declares 10 payload bytes,
                    ' making 14 bytes in all with the header.
                    PacketToXbee(2) = DataFromXbee(2)
                    PacketToXbee(3) = 10
                    ' The checksum sums byte 2, the length and every payload byte in a 16-bit word
                    ' and keeps the low byte. For example, tag 7, length 10, buttons 0 0, four
                    ' stick bytes of 128, sliders 0 0 and pots 0x80 0x80 sum to 785 = 0x311, so
                    ' byte 1 is 0x11.
                    Dim chkSum As UShort ' Checksum has to be in word length
                    chkSum = PacketToXbee(2)
                    chkSum += PacketToXbee(3)
                    For i = 0 To 9
                        PacketToXbee(i + 4) = DataPacket(i)
                        chkSum += DataPacket(i)
                    Next
                    ' The flags are cleared inside the lock, so a change made after the copy sets
                    ' fDataHasChanged again and earns a fresh NEW notice.
                    fDataHasChanged = False
                    fNewPacketMsgSent = False   ' Assume now that the xbee will be handling delivery of the packet
                    mut.ReleaseMutex()
                    PacketToXbee(1) = chkSum And &HFF
                    com1.Write(PacketToXbee, 0, 14)
                    com1.BaseStream.Flush()
                    ' Lets restart StopWatch for next time. 
                    XBSW.Reset()
                    XBSW.Start()
                Else
                    ' REQ_NEW switches NEW notices on when byte 1 is non-zero and off when it is
                    ' zero; byte 2 must repeat byte 1 and the length must be 0. For example, 81 01
                    ' 01 00 turns them on.
                    If DataFromXbee(0) = XBEE_RECV_REQ_NEW Then
                        ' We got a special command to either turn off or on the new message delivery
                        If ((DataFromXbee(1) = DataFromXbee(2)) And (DataFromXbee(3) = 0)) Then
                            fNewPacketMsgMode = (DataFromXbee(1) <> 0)
                        End If
                    ElseIf (DataFromXbee(0) = XBEE_RECV_DISP_VAL) Then
                        ' A length from 1 to 16 in byte 3 means that much text follows the header.
                        ' Its checksum covers byte 2, the length and each text byte, and text with
                        ' a wrong checksum is dropped silently. Any other DISP_VAL header that
                        ' fails both tests is ignored without draining.
                        If ((DataFromXbee(3) > 0) And (DataFromXbee(3) <= 16)) Then
                            ' It is a short string
                            ' Read the rest of the string 
                            Dim j As Byte
                            j = 0
                            Do
                                ' Same partial-read loop as for the header, reading exactly byte-3
                                ' bytes; a timeout throws and drops the message.
                                j += com1.Read(RemoteString, j, DataFromXbee(3) - j)
                                If (j = DataFromXbee(3)) Then Exit Do
                            Loop

                            Dim chkSum As UShort ' Checksum has to be in word length
                            chkSum = DataFromXbee(2)
                            chkSum += DataFromXbee(3)
                            For i = 0 To DataFromXbee(3) - 1
                                chkSum += RemoteString(i)
                            Next
                            ' For example, "Hi" (48 69) with byte 2 equal to 0 has checksum 0 + 2
                            ' + 0x48 + 0x69 = 0xB3, so the full message is 83 B3 00 02 48 69.
                            If ((chkSum And &HFF) = DataFromXbee(1)) Then
                                DisplayRemoteString(RemoteString, DataFromXbee(3))
                            End If
                        ElseIf ((DataFromXbee(1) = DataFromXbee(2)) And (DataFromXbee(3) = 0)) Then
                            ' With zero length, the header carries one value in byte 2, shown as
                            ' decimal text: 83 2A 2A 00 shows 42.
                            DisplayRemoteValue(DataFromXbee(2))
                        End If
                    Else
                        ' For every error condition, wait small amount of time and clear input buffer.
                        System.Threading.Thread.Sleep(250)
                        ' Reached for any unknown first byte or a malformed REQ_DATA. The pause
                        ' lets the rest of the bad message arrive so the drain removes it instead
                        ' of it being read as the next header.
                        ClearInputBuffer(com1)
                    End If
                End If
            End If
        Catch e1 As TimeoutException
            ' Just ignore, this is expected
        End Try
        ' Tell the XBee once when data changed
        If ((fNewPacketMsgMode = True) And (fDataHasChanged = True) And (fNewPacketMsgSent = False)) Then
            ' Send the command to the XBee to tell if there is new data
            com1.Write(ChrW(XBEE_TRANS_NEW) & ChrW(0) & ChrW(0) & ChrW(0))
            ' Lets remember that we sent this message.
            fNewPacketMsgSent = True
        End If
        ' If nothing was sent for a while, clear input buffer and tell the XBee we are ready.
        If (XBSW.ElapsedMilliseconds > 2000) Then
            ' XBSW is reset after each DATA and READY packet, so an idle link gets a READY every 2
            ' s, sent after stray input is drained.
            ClearInputBuffer(com1)
            XBeeTransReady(com1)
        End If
    End Sub

    ''' <summary>
    ''' Sends a 6-byte READY whose payload is this node's MY address as two bytes, high byte first.
    ''' For MY 1234 the bytes are 01 48 00 02 12 34, since 0 + 2 + 0x12 + 0x34 = 0x48. Non-hex text
    ''' in the MY box makes Int16.Parse throw FormatException, which CheckAndTransmitDataPacket does
    ''' not catch.
    ''' </summary>
    Public Sub XBeeTransReady(ByRef com1 As IO.Ports.SerialPort)
        Dim PacketToXbee(6) As Byte
        Dim xb, chkSum As Int16, i As Byte

        xb = Int16.Parse(XBeeMy.Text, Globalization.NumberStyles.HexNumber)

        PacketToXbee(0) = XBEE_TRANS_READY
        PacketToXbee(2) = 0
        PacketToXbee(3) = 2
        PacketToXbee(4) = xb >> 8
        PacketToXbee(5) = xb And &HFF
        chkSum = PacketToXbee(2) ' Checksum has to be in word length
        For i = 3 To 5
            chkSum += PacketToXbee(i)
        Next
        PacketToXbee(1) = chkSum And &HFF
        com1.Write(PacketToXbee, 0, 6)
        com1.BaseStream.Flush()
        ' Lets try restarting the Stop Watch
        XBSW.Reset()
        XBSW.Start()
        fNewPacketMsgSent = False
    End Sub

    ''' <summary>
    ''' NOT READY has no payload, so it is the four bytes 02 00 00 00 written as characters; both
    ''' workers send it as they close the port.
    ''' </summary>
    Public Sub XBeeTransNotReady(ByRef com1 As IO.Ports.SerialPort)

        com1.Write(ChrW(XBEE_TRANS_NOTREADY) & ChrW(0) & ChrW(0) & ChrW(0))
        com1.BaseStream.Flush()
    End Sub

    ''' <summary>
    ''' Target of the SetTextCallback delegate; it runs on the UI thread when called through Invoke.
    ''' </summary>
    Public Sub AddItemToLB(ByVal [text] As String)
        Me.LCDLB.Items.Add(text)
    End Sub

    ''' <summary>
    ''' Builds the text one byte per character with Chr and adds it to LCDLB, going through Invoke
    ''' when called from a worker thread. A zero length adds nothing.
    ''' </summary>
    Public Sub DisplayRemoteString(ByRef pstr() As Byte, ByVal cbStr As Byte)
        Dim OutStr As String
        Dim i As Byte

        If (cbStr <> 0) Then
            ' This is a short string
            OutStr = Chr(pstr(0))
            For i = 1 To (cbStr - 1)
                OutStr = OutStr & Chr(pstr(i))
            Next

            ' If InvokeRequired required compares the thread ID of the
            ' calling thread to the thread ID of the creating thread.
            ' If these threads are different, it returns true.
            If Me.LCDLB.InvokeRequired Then
                Dim d As New SetTextCallback(AddressOf AddItemToLB)
                Me.Invoke(d, New Object() {OutStr})
            Else
                Me.LCDLB.Items.Add(OutStr)
            End If
        End If
    End Sub

    Public Sub DisplayRemoteValue(ByVal bVal As Byte)
        ' Show the value as its decimal text, the way a remote string is shown
        Dim txt() As Byte = System.Text.Encoding.ASCII.GetBytes(CStr(bVal))
        ' For example, 200 becomes the three bytes of "200", so the length passed is 3.
        DisplayRemoteString(txt, txt.Length)
    End Sub

    ''' <summary>
    ''' Polling loop without the pipe: it opens the port at 38400 and calls
    ''' CheckAndTransmitDataPacket until cancellation is requested, then tells the radio NOT READY.
    ''' Progress values 0 and 99 drive the start and cancel messages in CommThread_ProgressChanged.
    ''' </summary>
    Private Sub CommThread_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CommThread.DoWork

        ' As we start the thread to get things going lets establish the comm port
        CommThread.ReportProgress(0)
        XBSW.Start()

        Using XBeeCom As IO.Ports.SerialPort =
        My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)

            XBeeCom.Handshake = IO.Ports.Handshake.None
            XBeeCom.DtrEnable = False
            XBeeCom.NewLine = vbCr
            While (CommThread.CancellationPending = False)

                CheckAndTransmitDataPacket(XBeeCom)

            End While

            ' Lets tell the XBee we are not ready to handle data.
            XBeeTransNotReady(XBeeCom)
        End Using

        CommThread.ReportProgress(99)

    End Sub

    ''' <summary>
    ''' A progress value below 10 reports the start and one above 90 the end; values in between add
    ''' nothing.
    ''' </summary>
    Private Sub CommThread_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles CommThread.ProgressChanged

        ' For 10 percent we will just display and also allow an way to exit application
        If e.ProgressPercentage < 10 Then
            LCDLB.Items.Add("*** Thread Start ***")
        Else
            If e.ProgressPercentage > 90 Then
                LCDLB.Items.Add("*** Thread Canceled ***")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the chosen port in the registry and enables the three port buttons; an index of -1
    ''' disables them instead.
    ''' </summary>
    Private Sub ComLB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComLB.SelectedIndexChanged
        Dim regKey As Microsoft.Win32.RegistryKey

        regKey = Microsoft.Win32.Registry.CurrentUser
        Dim regBase As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("software\XBeeDIYRemote")
        If (ComLB.SelectedIndex >= 0) Then
            ' We have some comm ports to remember what is selected
            regBase.SetValue("CommPort", ComLB.Items.Item(ComLB.SelectedIndex).ToString())
            TestSSC.Enabled = True
            Connect.Enabled = True
            Discover.Enabled = True

        Else
            ' No comm ports, so disable buttons that require active communication
            TestSSC.Enabled = False
            Connect.Enabled = False
            Discover.Enabled = False
        End If
        regBase.Close()
        regKey.Close()
    End Sub

    ''' <summary>
    ''' Every edit of the MY box is written to the registry, so Load restores the last text even if
    ''' it is not valid hex.
    ''' </summary>
    Private Sub XBeeMy_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBeeMy.TextChanged
        Dim regKey As Microsoft.Win32.RegistryKey

        regKey = Microsoft.Win32.Registry.CurrentUser
        Dim regBase As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("software\XBeeDIYRemote")
        regBase.SetValue("ATMY", XBeeMy.Text)
        regBase.Close()
        regKey.Close()

    End Sub
    ''' <summary>
    ''' Returns the leading run of hex digits: "1A2B - PC DIY Remote" gives "1A2B", "1A2B" gives
    ''' itself, and empty text or text starting with a non-hex character gives an empty string. This
    ''' lets a Discover entry of the form MY - NI be used directly as DL.
    ''' </summary>
    Private Function ExtractXbeeDL(ByRef s As String)
        Dim i As Short, c As Char
        If (s.Length = 0) Then
            Return String.Empty
        End If
        For i = 0 To s.Length - 1
            c = s.Substring(i, 1)
            If ((c >= "0" And c <= "9") Or _
                (c >= "a" And c <= "f") Or _
                (c >= "A" And c <= "F")) Then

            Else
                If (i <> 0) Then
                    Return s.Substring(0, i)
                Else
                    Return String.Empty
                End If
            End If
        Next i
        Return s
    End Function
    ''' <summary>
    ''' Stores the whole entry text; ExtractXbeeDL is applied only when DL is sent to the radio.
    ''' </summary>
    Private Sub XBeeDL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XBeeDL.TextChanged
        Dim regKey As Microsoft.Win32.RegistryKey

        regKey = Microsoft.Win32.Registry.CurrentUser
        Dim regBase As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("software\XBeeDIYRemote")
        regBase.SetValue("ATDL", XBeeDL.Text)
        regBase.Close()
        regKey.Close()
    End Sub

    ''' <summary>
    ''' Runs the same two-speed setup as Connect_Click, then reopens the port at 38400, lists the MY
    ''' and DL replies in LCDLB, and sends READY and SSC_MODE. It then writes VER ten times,
    ''' printing each reply line to the debug output. Everything runs on the UI thread, so the form
    ''' is unresponsive for several seconds through the sleeps and read timeouts.
    ''' </summary>
    Private Sub TestSSC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestSSC.Click
        Dim success As Boolean

        XBeeCommport = ComLB.Items.Item(ComLB.SelectedIndex)
        success = False
        Dim sln As String

        ' First try: is xbee in transparent mode already at 38400?
        Debug.Print("Try connect at 38400")
        Using XBeeCom As IO.Ports.SerialPort =
            My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)
            XBeeCom.Handshake = IO.Ports.Handshake.None
            ' First wait to exit out of 
            Threading.Thread.Sleep(20)
            XBeeCom.NewLine = vbCr
            XBeeCom.Write("+++")
            XBeeCom.BaseStream.Flush()
            Threading.Thread.Sleep(20)
            XBeeCom.Write("ATMY " & XBeeMy.Text & vbCr)
            XBeeCom.Write("ATDL " & ExtractXbeeDL(XBeeDL.Text) & vbCr)
            XBeeCom.Write("ATCN" & vbCr)
            XBeeCom.BaseStream.Flush()
            XBeeCom.ReadTimeout = 50
            Try
                sln = XBeeCom.ReadLine()
                If (sln.Length > 0) Then
                    success = True
                End If
            Catch e3 As Exception
            End Try
        End Using

        If (Not success) Then
            ' Let's try to communicate at 9600
            Debug.Print("Failed: Try connect at 9600")
            Using XBeeCom As IO.Ports.SerialPort =
                My.Computer.Ports.OpenSerialPort(XBeeCommport, 9600, IO.Ports.Parity.None)

                XBeeCom.Handshake = IO.Ports.Handshake.None
                Threading.Thread.Sleep(2000)
                XBeeCom.NewLine = vbCr
                XBeeCom.Write("+++")
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(2000)
                XBeeCom.Write("atni  PC DIY Remote" & vbCr) ' Setup node ID
                XBeeCom.Write("ATGT 3" & vbCr) ' and guard times
                XBeeCom.Write("ATBD 5" & vbCr) ' Setup baudrate to 38400
                XBeeCom.Write("ATMY " & XBeeMy.Text & vbCr)
                XBeeCom.Write("ATDL " & ExtractXbeeDL(XBeeDL.Text) & vbCr)
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(50)
                XBeeCom.ReadTimeout = 200
                Try
                    Do
                        sln = XBeeCom.ReadLine()
                        If (sln.Length <= 0) Then
                            Exit Do
                        End If
                        LCDLB.Items.Add(sln)
                        success = True
                    Loop
                Catch e4 As Exception
                End Try
                XBeeCom.Write("ATCN" & vbCr)
                XBeeCom.BaseStream.Flush()
            End Using
        End If

        ' We connected just to get it going, so lets first all lets make sure we are in the right mode.

        If (success) Then
            ' Lets open again at 38400 to see if that works.
            Debug.Print("Worked now open at our 38400 to do communication")
            System.Threading.Thread.Sleep(500)
            Beep()
            ' Opening again at 38400 checks that the ATBD 5 setting took effect; the bare ATMY and
            ' ATDL queries return the radio's current addresses.
            Using XBeeCom As IO.Ports.SerialPort =
                My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)
                System.Threading.Thread.Sleep(20)
                XBeeCom.NewLine = vbCr
                XBeeCom.Write("+++")
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(20)
                XBeeCom.Write("ATMY" & vbCr)
                XBeeCom.Write("ATDL" & vbCr)
                XBeeCom.Write("ATCN" & vbCr)
                XBeeCom.BaseStream.Flush()
                XBeeCom.ReadTimeout = 50
                Try
                    Do
                        sln = XBeeCom.ReadLine()
                        If (sln.Length > 0) Then
                            LCDLB.Items.Add(sln)
                        End If
                    Loop While (sln.Length > 0)
                Catch e8 As Exception
                End Try

                ' Draining before READY removes leftover command replies, so the bytes that follow
                ' start at a fresh header.
                ClearInputBuffer(XBeeCom)
                XBeeTransReady(XBeeCom)

                System.Threading.Thread.Sleep(500)

                ' SSC_MODE has no payload: 05 00 00 00.
                XBeeCom.Write(ChrW(XBEE_TRANS_SSC_MODE) & ChrW(0) & ChrW(0) & ChrW(0))
                XBeeCom.BaseStream.Flush()
                System.Threading.Thread.Sleep(500)

                Dim i As Byte
                ' Each VER is followed by one ReadLine of up to 100 ms, and missing replies are
                ' ignored, so the debug output shows only whether anything answered.
                For i = 1 To 10
                    XBeeCom.Write("VER" & vbCr)
                    XBeeCom.ReadTimeout = 100
                    Try
                        sln = XBeeCom.ReadLine()
                        Debug.Print(sln)
                    Catch e5 As Exception
                    End Try
                    System.Threading.Thread.Sleep(100)
                Next i

            End Using
        End If

    End Sub

    ''' <summary>
    ''' Puts the radio in command mode, at 38400 or else after the 9600 setup, which here sets MY
    ''' but not DL. It then sends ATND and adds each node that answers to the DL box's list as "MY -
    ''' NI". The list ends at an empty line; a 3 s timeout or a read error ends it with "Catch
    ''' Error?" in LCDLB.
    ''' </summary>
    Private Sub Discover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Discover.Click
        Dim success As Boolean
        Dim sln As String

        XBeeCommport = ComLB.Items.Item(ComLB.SelectedIndex)
        success = False

        ' First try: is xbee in transparent mode already at 38400?
        Using XBeeCom As IO.Ports.SerialPort =
            My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)
            XBeeCom.Handshake = IO.Ports.Handshake.None
            ' First wait to exit out of 
            Threading.Thread.Sleep(20)
            XBeeCom.NewLine = vbCr
            XBeeCom.Write("+++")
            XBeeCom.BaseStream.Flush()
            Threading.Thread.Sleep(20)

            XBeeCom.BaseStream.Flush()
            ' Only ATCN follows +++, so a reply line here is the radio's answer to the escape or
            ' to ATCN, and either counts as success.
            XBeeCom.Write("ATCN" & vbCr)
            XBeeCom.ReadTimeout = 100
            Try
                sln = XBeeCom.ReadLine()
                If (sln.Length > 0) Then
                    success = True
                End If
            Catch e3 As Exception
            End Try
        End Using

        If (Not success) Then
            ' Let's try to communicate at 9600
            Using XBeeCom As IO.Ports.SerialPort =
                My.Computer.Ports.OpenSerialPort(XBeeCommport, 9600, IO.Ports.Parity.None)

                XBeeCom.Handshake = IO.Ports.Handshake.None
                Threading.Thread.Sleep(2000)
                XBeeCom.NewLine = vbCr
                XBeeCom.Write("+++")
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(2000)
                XBeeCom.Write("atni PC DIY Remote" & vbCr) ' Setup node ID
                XBeeCom.Write("ATGT 3" & vbCr) ' and guard times
                XBeeCom.Write("ATMY " & XBeeMy.Text & vbCr)
                XBeeCom.Write("ATBD 5" & vbCr) ' Setup baudrate to 38400
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(50)
                XBeeCom.ReadTimeout = 200
                Try
                    Do
                        sln = XBeeCom.ReadLine()
                        If (sln.Length <= 0) Then
                            Exit Do
                        End If
                        LCDLB.Items.Add(sln)
                        success = True
                    Loop
                Catch e4 As Exception
                End Try
                XBeeCom.Write("ATCN" & vbCr)
                XBeeCom.BaseStream.Flush()
                XBeeCom.BaudRate = 38400
            End Using
        End If

        If success Then
            Using XBeeCom As IO.Ports.SerialPort =
                My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)
                XBeeCom.Handshake = IO.Ports.Handshake.None
                Threading.Thread.Sleep(20)
                XBeeCom.NewLine = vbCr
                XBeeCom.Write("+++")
                XBeeCom.BaseStream.Flush()
                Threading.Thread.Sleep(20)

                XBeeCom.BaseStream.Flush()
                XBeeCom.ReadTimeout = 50
                Try
                    ' This ReadLine and the ATND request share one Try, so if no reply to +++
                    ' arrives within 50 ms, ATND is never sent and only "Catch Error?" is shown.
                    sln = XBeeCom.ReadLine()
                    If (sln.Length <= 0) Then
                    Else
                        'Else, we worked in transparent mode, show response
                        success = True
                    End If
                    XBeeCom.Write("ATND" & vbCr)
                    XBeeCom.BaseStream.Flush()

                    ' Allow reads to block for up to 3 seconds while the nodes answer.
                    XBeeCom.ReadTimeout = 3000
                    Dim prevLBCount As Short

                    ' Remember what our Listbox was originally like
                    prevLBCount = CShort(LCDLB.Items.Count())

                    ' then we can wait for and process the responses from the network discovery
                    ' request through the device using as quick of time as we can and simply
                    ' display the values coming back. These values will end up being displayed.

                    While (True)
                        Dim sDB As String
                        Dim sMY As String
                        Dim sNI As String
                        Dim sSH As String
                        Dim sSL As String

                        ' Start reading in strings

                        sMY = XBeeCom.ReadLine
                        ' First string is the MY address, an empty line ends the list
                        If sMY.Length = 0 Then
                            Exit While
                        End If

                        ' Then we have the serial number of the device, high and low part
                        sSH = XBeeCom.ReadLine
                        sSL = XBeeCom.ReadLine()
                        ' Then we have the signal strength
                        sDB = XBeeCom.ReadLine
                        ' Then we have the node identifier
                        sNI = XBeeCom.ReadLine()
                        ' And the blank line after each node
                        sln = XBeeCom.ReadLine()
                        ' Each node arrives as MY, SH, SL, DB, NI and a blank line. Only MY and NI
                        ' are kept, in the "MY - NI" form that ExtractXbeeDL takes apart again.
                        XBeeDL.Items.Add(sMY & " - " & sNI)

                    End While
                    LCDLB.TopIndex = prevLBCount

                Catch e4 As Exception
                    LCDLB.Items.Add("Catch Error?")
                End Try
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Reads a 4-byte little-endian length from the pipe, so 05 00 00 00 gives 5. The buffer is
    ''' zeroed first and ReadFile's result is not checked, so a read that delivers no bytes gives 0,
    ''' which VBPipe_DoWork treats as the end of a frame.
    ''' </summary>
    Private Function ReadInteger(ByRef hPipe) As Object

        ' Lpnumber of bytes read requires an int
        Dim lpNumberOfBytesRead As Integer
        Dim intData(3) As Byte

        intData(0) = 0
        intData(1) = 0
        intData(2) = 0
        intData(3) = 0

        lpNumberOfBytesRead = 4
        ReadFile(hPipe, intData(0), 4, lpNumberOfBytesRead, Nothing)
        ReadInteger = intData(0) Or (intData(1) * 256) Or (intData(2) * 65536) Or (intData(3) * 16777216)
    End Function

    ' A pipe can't seek, so data that is skipped is read and dropped.
    Private Sub SkipPipeData(ByVal hPipe As Long, ByVal count As Integer)
        ' Reads up to count bytes in one ReadFile into a throwaway array of count + 1 elements (VB
        ' array bounds are inclusive), so the next ReadInteger starts after the dropped value.
        Dim skipped(count) As Byte
        Dim bytesRead As Integer
        ReadFile(hPipe, skipped(0), count, bytesRead, Nothing)
    End Sub

    ''' <summary>
    ''' Sends an error as an ordinary name/value pair: 05 00 00 00, the five bytes of "error", then
    ''' the text's length and bytes.
    ''' </summary>
    Private Sub ReturnError(ByVal hPipe As Long, ByRef txt As String)
        Dim lpNumberOfBytesWritten As Long
        ' For this, we will return the string "error" first and then the string itself
        ' which is usually going to be something along the lines of "Bad variable name".

        WriteFile(hPipe, intToByte(5), 4, lpNumberOfBytesWritten, Nothing)
        WriteFile(hPipe, System.Text.Encoding.ASCII.GetBytes("error"), 5, lpNumberOfBytesWritten, Nothing)

        Dim length As Integer = Len(txt)
        Dim pResult() As Byte = System.Text.Encoding.ASCII.GetBytes(txt)
        WriteFile(hPipe, intToByte(length), 4, lpNumberOfBytesWritten, Nothing)
        WriteFile(hPipe, pResult, length, lpNumberOfBytesWritten, Nothing)
    End Sub

    ''' <summary>
    ''' Writes one pair in the pipe format: 4-byte name length, name bytes, 4-byte value length,
    ''' then the value bytes. dataLen is capped at the array length and set to 0 for Nothing, so an
    ''' image that never arrived goes out as a zero-length value.
    ''' </summary>
    Private Sub ReturnBytesVariable(ByVal hPipe As Long, ByRef name As String, ByRef data() As Byte, ByVal dataLen As Long)
        Dim lpNumberOfBytesWritten As Long

        Dim nameLen As Integer = Len(name)
        Dim nameData() As Byte = System.Text.Encoding.ASCII.GetBytes(name)

        If data Is Nothing Then
            dataLen = 0
        ElseIf dataLen > data.Length Then
            dataLen = data.Length
        End If

        WriteFile(hPipe, intToByte(nameLen), 4, lpNumberOfBytesWritten, Nothing)
        WriteFile(hPipe, nameData, nameLen, lpNumberOfBytesWritten, Nothing)

        WriteFile(hPipe, intToByte(dataLen), 4, lpNumberOfBytesWritten, Nothing)
        If dataLen > 0 Then
            WriteFile(hPipe, data, dataLen, lpNumberOfBytesWritten, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Sends the number as decimal text in the same pair format; for example, count 42 goes out as
    ''' 05 00 00 00 "count" 02 00 00 00 "42".
    ''' </summary>
    Private Sub ReturnIntVariable(ByVal hPipe As Long, ByRef name As String, ByVal data As Long)

        Dim lpNumberOfBytesWritten As Long
        Dim num As String
        Dim pResult() As Byte
        Dim length As Integer

        Dim nameData() As Byte = System.Text.Encoding.ASCII.GetBytes(name)

        num = CStr(data)
        pResult = System.Text.Encoding.ASCII.GetBytes(num)

        length = Len(name)
        WriteFile(hPipe, intToByte(length), 4, lpNumberOfBytesWritten, Nothing)
        WriteFile(hPipe, nameData, length, lpNumberOfBytesWritten, Nothing)
        length = Len(num)
        WriteFile(hPipe, intToByte(length), 4, lpNumberOfBytesWritten, Nothing)
        WriteFile(hPipe, pResult, length, lpNumberOfBytesWritten, Nothing)
    End Sub

    ''' <summary>
    ''' Image state that ProcessVariable fills during a frame and that Process and VBPipe_DoWork
    ''' read. Width and height keep their values between frames until new ones arrive.
    ''' </summary>
    Dim imageName As String
    Dim imageCount As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imagePixels() As Byte

    '
    ' ProcessVariable will look at the name and data and see if it can accept
    ' the name as a controlled name. Currently, we simply accept names that
    ' we have thought of, check types and process it if it is valid.
    '
    ' We expect we will get standard value types, so for example, rather than
    ' setting a parameter count, we will expect these variables count as ever
    ' increasing counts. Other forms will be width, height, depth, angle, ...
    ' X,Y, x1,y1-x2,y2 (for bounding boxes, ...
    '
    Private Sub ProcessVariable(ByVal hPipe As Long, ByRef name() As Byte, ByRef data() As Byte, ByVal dataLen As Long)

        ' data is the worker's shared read buffer, and values longer than DATA_BUFFER are still in
        ' the pipe. That is why the image, error and catch-all branches read or skip them through
        ' hPipe.
        Dim nameStr As String
        nameStr = System.Text.Encoding.ASCII.GetString(name)

        ' Names are compared exactly, including case. Width and height take the first two value
        ' bytes, low byte first (80 02 is 640), so they must arrive before image in a frame or
        ' carry over from an earlier one.
        If (nameStr = "name") Then
            ' Processing the name
            imageName = System.Text.Encoding.ASCII.GetString(data)

            ' This is a string, sometimes has garbage beyond the "\0"
            ' terminator. Cut that off...
            imageName = imageName.Substring(0, Math.Min(dataLen, imageName.Length))

        ElseIf (nameStr = "width") Then
            ' Processing the width
            imageWidth = data(0) + (data(1) * 256)

        ElseIf (nameStr = "height") Then
            ' Processing the height
            imageHeight = data(0) + (data(1) * 256)

        ElseIf (nameStr = "image") Then
            ' Processing the Image data

            ' First, sanity check that width/height have been set properly
            ' and this is a file we can handle.
            Dim readLen As Integer

            If (imageWidth = 0) Or (imageHeight = 0) Then
                ReturnError(hPipe, "Error - missing image dimensions before image data!")
                ' A value longer than DATA_BUFFER was not read by the caller, so it is skipped
                ' here to keep the next length read in step; shorter values were already consumed.
                If (dataLen > DATA_BUFFER) Then SkipPipeData(hPipe, dataLen)
                Return
            End If

            ' An image needs exactly 3 bytes per pixel, so 640 x 480 needs 921600 bytes; CLng
            ' keeps the product from overflowing Integer.
            If dataLen <> CLng(imageWidth) * imageHeight * 3 Then
                ReturnError(hPipe, "Error - length of data and dimensions of image" & vbCrLf &
                            "           disagree! (width:" & imageWidth & " height:" & imageHeight & " len:" & dataLen & ")" & vbCrLf)
                If (dataLen > DATA_BUFFER) Then SkipPipeData(hPipe, dataLen)
                Return
            End If

            ' ReDim gives dataLen + 1 elements. Large images are read straight from the pipe into
            ' the array, and small ones are copied from the buffer.
            ReDim imagePixels(dataLen)
            readLen = 0
            If (dataLen > DATA_BUFFER) Then
                ReadFile(hPipe, imagePixels(0), dataLen, readLen, Nothing)
            Else
                ' A small image is in the buffer already
                Array.Copy(data, imagePixels, dataLen)
            End If
        ElseIf (nameStr = "COG_X") Then
            ' The X value is decimal text, scaled to 0 to 255 across the width and then mirrored
            ' into half range around 128. With width 320 and COG_X 240, scaled is 191.25, stored
            ' as 191, and the byte is 128 - 31.5 = 96.5, which rounds half to even to 96. With no
            ' width known, scaled stays 0 and the byte becomes 192.
            Dim scaled As Byte
            Dim sVal As String

            ' We now are processing variable to signal the X coordinate of the face
            sVal = System.Text.Encoding.ASCII.GetString(data)
            sVal = sVal.Substring(0, Math.Min(dataLen, sVal.Length))

            If (imageWidth > 0) Then
                scaled = Val(sVal) * 255 / imageWidth
            End If
            DataPacket(PKT_RJOYLR) = 128 - (scaled - 128) / 2
            fDataHasChanged = True
            Debug.Print(CStr(scaled))
        ElseIf (nameStr = "COG_Y") Then
            ' Same mapping for Y against the height, written to the right stick's up-down byte;
            ' height 240 and COG_Y 120 give 127.5, rounded to 128, and a packet byte of 128.
            Dim scaled As Byte
            Dim sVal As String

            ' We now are processing variable to signal the Y coordinate of the face
            sVal = System.Text.Encoding.ASCII.GetString(data)
            sVal = sVal.Substring(0, Math.Min(dataLen, sVal.Length))

            If (imageHeight > 0) Then
                scaled = Val(sVal) * 255 / imageHeight
            End If
            DataPacket(PKT_RJOYUD) = 128 - (scaled - 128) / 2
            fDataHasChanged = True
            Debug.Print(CStr(scaled))

        Else
            ' Any other variable is stored by name

            If (dataLen > DATA_BUFFER) Then
                ' The data does not fit in our buffer, so skip it in the pipe.
                SkipPipeData(hPipe, dataLen)
            Else
                Dim str As String
                str = System.Text.Encoding.ASCII.GetString(data)
                str = str.Substring(0, Math.Min(dataLen, str.Length))
                variables(nameStr) = str
            End If
        End If
    End Sub

    ''' <summary>
    ''' Swaps bytes 0 and 2 of each 3-byte pixel, turning BGR order into RGB or the reverse, so a 2
    ''' x 1 image 01 02 03 04 05 06 becomes 03 02 01 06 05 04. It does nothing when a dimension is
    ''' zero or the pixel array is shorter than width * height * 3.
    ''' </summary>
    Public Sub Process()
        ' Swap the red and blue bytes of each pixel in place

        Dim j As Long, t As Byte
        Dim dstride As Long

        dstride = imageWidth * 3

        If (imageWidth = 0) Or (imageHeight = 0) Then Return
        If (imagePixels Is Nothing) OrElse (imagePixels.Length < dstride * imageHeight) Then Return

        ' The last index visited is dstride * imageHeight - 3, the first byte of the last pixel,
        ' so j + 2 stays inside the image.
        For j = 0 To dstride * imageHeight - 3 Step 3
            t = imagePixels(j)
            imagePixels(j) = imagePixels(j + 2)
            imagePixels(j + 2) = t
        Next
    End Sub

    ''' <summary>
    ''' Creates the pipe, opens the serial port and waits for a client. For each frame it reads
    ''' pairs, polls the radio after each pair, and answers with the processed image, the frame
    ''' count and a zero length. When the session ends it disconnects and leaves the loop, then
    ''' sends NOT READY, closes the pipe and frees the descriptor.
    ''' </summary>
    Private Sub VBPipe_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles VBPipe.DoWork

        Dim pipeOverlapped As OVERLAPPED
        ' Progress reporting and cancellation are switched on from inside the worker, before its
        ' first ReportProgress call.
        VBPipe.WorkerReportsProgress = True
        VBPipe.ReportProgress(0)
        VBPipe.WorkerSupportsCancellation = True
        Dim bytesRead As Integer, dwOpenMode As Integer
        Dim hEvent As Long
        Dim result As Integer, buffer(DATA_BUFFER) As Byte

        Running = True
        ' The descriptor is initialised, given no DACL and attached to sa for CreateNamedPipe.
        pSD = GlobalAlloc(GPTR, SECURITY_DESCRIPTOR_MIN_LENGTH)
        result = InitializeSecurityDescriptor(pSD, SECURITY_DESCRIPTOR_REVISION)
        result = SetSecurityDescriptorDacl(pSD, False, 0, False)
        sa.nLength = Len(sa)
        sa.lpSecurityDescriptor = pSD
        sa.bInheritHandle = True

        Dim dataLen As Integer
        Dim varName As Byte()
        Dim bytesWritten As Integer

        hEvent = CreateEvent(0&, 0&, 0&, 0&)
        pipeOverlapped.hEvent = hEvent

        '' open a named pipe. This pipe is used by Processing for
        '' VideoGrabber classes to grab the current video image
        dwOpenMode = PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH
        ' Blocking message pipe allowing up to 10 instances, with 10000-byte out and 2000-byte in
        ' buffer sizes and a 10000 ms default timeout.
        hPipe = CreateNamedPipe(szPipeName, dwOpenMode, PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE Or PIPE_WAIT, 10, 10000, 2000, 10000, sa)

        XBSW.Start()

        Using com1 As IO.Ports.SerialPort =
            My.Computer.Ports.OpenSerialPort(XBeeCommport, 38400, IO.Ports.Parity.None)

            com1.Handshake = IO.Ports.Handshake.None
            com1.DtrEnable = False
            com1.NewLine = vbCr
            VBPipe.ReportProgress(10)
            While Not (VBPipe.CancellationPending)

                '' wait for process to connect to client Processing sketch
                VBPipe.ReportProgress(20)
                ' Blocks until a client connects; a zero result sends the outer loop round to try
                ' again.
                result = ConnectNamedPipe(hPipe, Nothing)

                '' while we can read a connection
                If result > 0 Then
                    VBPipe.ReportProgress(22)

                    '' read each command and variable that is constantly being written to the
                    '' pipe
                    imageCount = 0
                    ' imageCount restarts for each client and rises once per frame, so the first
                    ' answer carries count 1.
                    bytesWritten = 0
                    dataLen = 0
                    While (Not VBPipe.CancellationPending)
                        imageCount = imageCount + 1
                        While (Not VBPipe.CancellationPending)
                            '' read var name length
                            dataLen = ReadInteger(hPipe)

                            ' A zero name length marks the end of a frame; a negative one also
                            ' ends the frame.
                            If dataLen <= 0 Then
                                Exit While
                            End If

                            '' read var name
                            If (dataLen < MAX_VARNAME_SIZE) Then
                                bytesRead = dataLen
                                ReDim varName(dataLen - 1)
                                ReadFile(hPipe, varName(0), dataLen, bytesRead, Nothing)
                            Else
                                ' A name of 64 bytes or more keeps its first 63 bytes and the rest
                                ' is skipped, so the value length is read from the right place;
                                ' for example, a 70-byte name keeps 63 and skips 7.
                                bytesRead = MAX_VARNAME_SIZE
                                ReDim varName(MAX_VARNAME_SIZE - 1)
                                ReadFile(hPipe, varName(0), MAX_VARNAME_SIZE - 1,
                                         bytesRead, Nothing)
                                SkipPipeData(hPipe, dataLen - (MAX_VARNAME_SIZE - 1))
                            End If

                            '' read variable length
                            dataLen = ReadInteger(hPipe)
                            ' A negative value length ends this loop, and the check after it then
                            ' ends the whole session.
                            If dataLen < 0 Then
                                Exit While
                            End If

                            '' read variable data
                            If (dataLen <= DATA_BUFFER) Then
                                ' Values over DATA_BUFFER are left in the pipe, and buffer still
                                ' holds the previous value's bytes.
                                bytesRead = dataLen
                                ReadFile(hPipe, buffer(0), dataLen, bytesRead, Nothing)
                            End If

                            ' process variable
                            ProcessVariable(hPipe, varName, buffer, dataLen)

                            ' The radio is polled once per pair, so it is serviced only while
                            ' pairs keep arriving; while ConnectNamedPipe or ReadFile blocks, the
                            ' radio's requests wait.
                            CheckAndTransmitDataPacket(com1)

                            ' Progress 50 makes the UI show the right stick bytes in CogX and
                            ' CogY.
                            VBPipe.ReportProgress(50)
                        End While
                        If dataLen < 0 Then
                            Exit While
                        End If
                        ' End of a frame: swap the colour bytes, then send the image, the count
                        ' and a zero length that ends the answer.
                        Process()
                        ReturnBytesVariable(hPipe, "image", imagePixels, CLng(imageWidth) * imageHeight * 3)
                        ReturnIntVariable(hPipe, "count", imageCount)
                        WriteFile(hPipe, intToByte(0), 4, bytesWritten, Nothing)
                        FlushFileBuffers(hPipe)
                        ' bytesWritten comes from the terminator write; zero means the write
                        ' failed, as when the client has closed its end, and that ends the
                        ' session.
                        If (bytesWritten <= 0) Then
                            Exit While
                        End If
                    End While

                    ' Sends the last length read, zero or negative, as a closing word before
                    ' DisconnectNamedPipe drops the client.
                    WriteFile(hPipe, intToByte(dataLen), 4, bytesWritten, Nothing)
                    FlushFileBuffers(hPipe)

                    DisconnectNamedPipe(hPipe)

                    ' Leaves after one client session, so serving another client needs a new
                    ' Connect.
                    Exit While
                End If

            End While

            ' Lets tell the XBee we are not ready to handle data.
            XBeeTransNotReady(com1)
            VBPipe.ReportProgress(90)
        End Using


        CloseHandle(hPipe)

        GlobalFree(pSD)

        VBPipe.ReportProgress(99)

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the UI thread, so it can touch the controls. Each stage
    ''' value from VBPipe_DoWork maps to one LCDLB message, and 50 refreshes the CogX and CogY
    ''' labels.
    ''' </summary>
    Private Sub VBPipe_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles VBPipe.ProgressChanged

        ' For 10 percent we will just display and also allow an way to exit application
        If e.ProgressPercentage < 10 Then
            LCDLB.Items.Add("*** VBPipe work started ***")
        Else
            If e.ProgressPercentage = 10 Then
                LCDLB.Items.Add("*** Com active ***")
            Else
                If e.ProgressPercentage = 20 Then
                    LCDLB.Items.Add("*** VBPipe waiting ***")
                Else
                    If e.ProgressPercentage = 22 Then
                        LCDLB.Items.Add("*** VBPipe active ***")
                    Else
                        If e.ProgressPercentage = 50 Then
                            CogX.Text = CStr(DataPacket(PKT_RJOYLR))
                            CogY.Text = CStr(DataPacket(PKT_RJOYUD))
                        Else

                            If e.ProgressPercentage = 90 Then
                                LCDLB.Items.Add("*** Com disconnected ***")
                            Else
                                If e.ProgressPercentage = 99 Then
                                    LCDLB.Items.Add("*** VBPipe closed ***")
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' An exception skipped the end of VBPipe_DoWork, so the pipe handle and descriptor are
    ''' released here before the message is shown. In every case Connect is enabled again for a new
    ''' session.
    ''' </summary>
    Private Sub VBPipe_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles VBPipe.RunWorkerCompleted

        If e.Error IsNot Nothing Then
            ' The worker did not get to release the pipe
            CloseHandle(hPipe)
            GlobalFree(pSD)
            MessageBox.Show(e.Error.Message)
        ElseIf e.Cancelled = True Then
            LCDLB.Items.Add("VBPipe Canceled")
        End If

        Connect.Enabled = True
        Connect.Text = "Connect"
    End Sub

End Class
