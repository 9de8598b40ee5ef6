Imports System.Net.Sockets
Imports Mono.Unix

' Stand-in for the vision program that tracks a face and writes to the pipe \\.\pipe\rrpipe
' (here the Unix socket rrpipe in NAMED_PIPE_DIR, else TMPDIR, else /tmp).
' Usage: VisionStandIn.exe WIDTH HEIGHT COG_X COG_Y FRAMES [--no-dimensions]
' Each frame writes width, height, an image of one colour and COG_X, COG_Y, then reads and
' prints the program's answer. With --no-dimensions width and height are left out.
Public Module VisionStandIn

    Public ReadOnly Pixel As Byte() = {10, 20, 30}

    Sub Main(ByVal args As String())
        Using pipe As Socket = Connect()
            For frame As Integer = 1 To CInt(args(4))
                SendFrame(pipe, CInt(args(0)), CInt(args(1)), args(2), args(3), Not args.Contains("--no-dimensions"))
                Dim answer As Dictionary(Of String, Byte()) = ReadAnswer(pipe)
                For Each name As String In answer.Keys
                    If name = "image" And answer(name).Length >= 3 Then
                        Console.WriteLine("image: {0} bytes, first pixel {1}", answer(name).Length, BitConverter.ToString(answer(name), 0, 3))
                    Else
                        Console.WriteLine("{0}: {1}", name, Text.Encoding.ASCII.GetString(answer(name)))
                    End If
                Next
                If answer.Count = 0 Or answer.ContainsKey("error") Then Exit For
                Threading.Thread.Sleep(100)
            Next
        End Using
    End Sub

    Public Function PipePath() As String
        Dim folder As String = If(Environment.GetEnvironmentVariable("NAMED_PIPE_DIR"), If(Environment.GetEnvironmentVariable("TMPDIR"), "/tmp"))
        Return IO.Path.Combine(folder, "rrpipe")
    End Function

    Public Function Connect() As Socket
        Dim pipe As New Socket(AddressFamily.Unix, SocketType.Stream, ProtocolType.Unspecified)
        pipe.Connect(New UnixEndPoint(PipePath()))
        Return pipe
    End Function

    Public Sub SendFrame(ByVal pipe As Socket, ByVal width As Integer, ByVal height As Integer, ByVal cogX As String, ByVal cogY As String, ByVal withDimensions As Boolean)
        If withDimensions Then
            SendVariable(pipe, "width", BitConverter.GetBytes(width))
            SendVariable(pipe, "height", BitConverter.GetBytes(height))
        End If
        Dim image(width * height * 3 - 1) As Byte
        For i As Integer = 0 To image.Length - 1
            image(i) = Pixel(i Mod 3)
        Next
        SendVariable(pipe, "image", image)
        SendVariable(pipe, "COG_X", Text.Encoding.ASCII.GetBytes(cogX))
        SendVariable(pipe, "COG_Y", Text.Encoding.ASCII.GetBytes(cogY))
        pipe.Send(BitConverter.GetBytes(0))
    End Sub

    Public Sub SendVariable(ByVal pipe As Socket, ByVal name As String, ByVal data As Byte())
        pipe.Send(BitConverter.GetBytes(name.Length))
        pipe.Send(Text.Encoding.ASCII.GetBytes(name))
        pipe.Send(BitConverter.GetBytes(data.Length))
        pipe.Send(data)
    End Sub

    ' Reads the variables of one answer, up to a zero name length or the end of the pipe.
    Public Function ReadAnswer(ByVal pipe As Socket) As Dictionary(Of String, Byte())
        Dim answer As New Dictionary(Of String, Byte())
        Dim length As Byte() = Receive(pipe, 4)
        While length IsNot Nothing AndAlso BitConverter.ToInt32(length, 0) > 0
            Dim name As Byte() = Receive(pipe, BitConverter.ToInt32(length, 0))
            length = Receive(pipe, 4)
            Dim data As Byte() = If(name Is Nothing Or length Is Nothing, Nothing, Receive(pipe, BitConverter.ToInt32(length, 0)))
            If data Is Nothing Then Exit While
            answer(Text.Encoding.ASCII.GetString(name)) = data
            length = Receive(pipe, 4)
        End While
        Return answer
    End Function

    ' Reads count bytes; Nothing once the program has closed the pipe.
    Private Function Receive(ByVal pipe As Socket, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        Try
            While got < count
                Dim n As Integer = pipe.Receive(data, got, count - got, SocketFlags.None)
                If n = 0 Then Return Nothing
                got += n
            End While
        Catch ex As SocketException
            Return Nothing
        End Try
        Return data
    End Function
End Module
