' Stand-in for the XBee radio and the robot behind it, on the far end of the serial cable.
' Usage: XBeeStandIn.exe PORT [MY NI]...  (each MY and NI pair is a remote node that ATND finds)
' "+++" after a pause starts command mode, answered OK. In command mode it takes AT commands
' ended by CR: ATMY and ATDL set a value or, without one, answer it in hex; ATND lists the
' nodes; ATCN returns to transparent mode; any other AT command answers OK. Command mode also
' ends after a few seconds without a command. In transparent mode (the robot's side) each chunk
' the PC sends is printed as hex, and each line of hex bytes typed on standard input is sent.
Module XBeeStandIn

    Private Const GuardMs As Long = 10
    Private Const CommandTimeoutMs As Long = 5000

    Private port As IO.Ports.SerialPort
    Private nodes As String()
    Private myAddress As Integer
    Private destinationLow As Integer

    Sub Main(ByVal args As String())
        port = New IO.Ports.SerialPort(args(0), 38400)
        port.Open()
        port.ReadTimeout = 200
        nodes = args.Skip(1).ToArray()
        Console.WriteLine("XBee stand-in on {0}; nodes: {1}", args(0), String.Join(" ", nodes))
        Dim robot As New Threading.Thread(AddressOf SendTypedBytes)
        robot.IsBackground = True
        robot.Start()

        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim lastByte As Long = -GuardMs, lastCommand As Long = 0
        Dim commandMode As Boolean = False
        Dim command As String = ""
        Dim buffer(4095) As Byte
        Do
            Dim n As Integer
            Try
                n = port.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do ' the cable is gone
            Catch ex As TimeoutException
                n = 0
            End Try
            Dim now As Long = clock.ElapsedMilliseconds
            If commandMode And now - lastCommand > CommandTimeoutMs Then commandMode = False
            If n = 0 Then Continue Do
            Dim received As String = Text.Encoding.ASCII.GetString(buffer, 0, n)
            If now - lastByte >= GuardMs And received.StartsWith("+++") Then
                Reply("OK")
                commandMode = True
                command = ""
                lastCommand = now
                received = received.Substring(3)
            End If
            lastByte = now
            If commandMode Then
                command &= received
                Dim cr As Integer = command.IndexOf(vbCr)
                While commandMode And cr >= 0
                    commandMode = RunCommand(command.Substring(0, cr).Trim())
                    command = command.Substring(cr + 1)
                    cr = command.IndexOf(vbCr)
                    lastCommand = now
                End While
            ElseIf received.Length > 0 Then
                Console.WriteLine(BitConverter.ToString(buffer, n - received.Length, received.Length).Replace("-", " "))
            End If
        Loop
    End Sub

    ' Answers one AT command; returns False when it ends command mode.
    Private Function RunCommand(ByVal line As String) As Boolean
        If line.Length < 4 OrElse Not line.StartsWith("AT", StringComparison.OrdinalIgnoreCase) Then
            Reply("ERROR")
            Return True
        End If
        Dim value As String = line.Substring(4).Trim()
        Select Case line.Substring(2, 2).ToUpperInvariant()
            Case "MY"
                Register(myAddress, value)
            Case "DL"
                Register(destinationLow, value)
            Case "ND"
                For i As Integer = 0 To nodes.Length - 2 Step 2
                    Dim my As Integer = Convert.ToInt32(nodes(i), 16)
                    Reply(Hex(my))
                    Reply("13A200")
                    Reply(Hex(&H40000000 + my))
                    Reply("28")
                    Reply(nodes(i + 1))
                    Reply("")
                Next
                Reply("")
            Case "CN"
                Reply("OK")
                Return False
            Case Else
                Reply("OK")
        End Select
        Return True
    End Function

    Private Sub Register(ByRef setting As Integer, ByVal value As String)
        If value.Length = 0 Then
            Reply(Hex(setting))
        Else
            setting = Convert.ToInt32(value, 16)
            Reply("OK")
        End If
    End Sub

    Private Sub Reply(ByVal line As String)
        port.Write(line & vbCr)
    End Sub

    Private Sub SendTypedBytes()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim bytes As Byte() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(b) Convert.ToByte(b, 16)).ToArray()
            port.Write(bytes, 0, bytes.Length)
            line = Console.ReadLine()
        End While
    End Sub
End Module
