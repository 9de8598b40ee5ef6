Imports System.Net.Sockets
Imports System.Threading
Imports XBEE_PC_DIY_Remote

' The XBee and robot stand-in on the cable's far end, run as the user runs it: what it
' prints of the PC's bytes is kept, and hex lines are typed into it for the robot.
Friend NotInheritable Class Robot
    Implements IDisposable

    Public Const FarEnd As String = "/tmp/xbee"
    Private ReadOnly standIn As Process
    Private ReadOnly lines As New List(Of String)

    Public Sub New(ByVal ParamArray nodes As String())
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XBeeStandIn.exe"), FarEnd}.Concat(nodes.Select(Function(n) """" & n & """")))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        standIn = Process.Start(start)
        AddHandler standIn.OutputDataReceived, Sub(s, e)
                                                   SyncLock lines
                                                       lines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        standIn.BeginOutputReadLine()
        Assert.True(Until(Function() Heard IsNot Nothing), "the XBee stand-in did not start")
    End Sub

    ' All that the stand-in printed of the PC's bytes since it started, as one line of hex; Nothing before it is ready.
    Public ReadOnly Property Heard As String
        Get
            SyncLock lines
                Return If(lines.Count = 0, Nothing, String.Join(" ", lines.Skip(1)))
            End SyncLock
        End Get
    End Property

    ' Types a line of hex bytes for the robot to send, and gives it time to reach the PC.
    Public Sub Send(ByVal hex As String)
        standIn.StandardInput.WriteLine(hex)
        standIn.StandardInput.Flush()
        Thread.Sleep(100)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Kill()
        standIn.WaitForExit()
    End Sub
End Class

Friend Module Helpers

    Public Const CablePort As String = "/dev/ttyS99"

    ' Lets the form's events run until the condition holds or ten seconds pass.
    Public Function Until(ByVal condition As Func(Of Boolean)) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While Not condition() And clock.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return condition()
    End Function

    ' The window as the user sets it up: the cable's port, My 1234 and Destination Low 5678.
    Public Function OpenForm() As Form1
        Dim f As New Form1()
        f.Show()
        f.ComLB.SelectedIndex = f.ComLB.FindStringExact(CablePort)
        f.XBeeMy.Text = "1234"
        f.XBeeDL.Text = "5678 - Robot"
        Return f
    End Function

    Public Function Lcd(ByVal f As Form1) As String()
        Return f.LCDLB.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray()
    End Function

    ' Clicks Connect and, once the program waits for it, connects the vision program for the
    ' body; then the vision program leaves and the program is waited for until Connect is back.
    Public Sub WithVision(ByVal f As Form1, ByVal body As Action(Of Socket))
        f.Connect.PerformClick()
        Assert.True(Until(Function() Lcd(f).Contains("*** VBPipe waiting ***")))
        Using pipe As Socket = VisionStandIn.Connect()
            body(pipe)
        End Using
        Assert.True(Until(Function() f.Connect.Enabled))
    End Sub

    ' Sends one frame of a width x height image (32x24 unless given) with the face at (cogX, cogY)
    ' and returns the answer.
    Public Function Frame(ByVal pipe As Socket, Optional ByVal cogX As String = "16", Optional ByVal cogY As String = "12",
                          Optional ByVal width As Integer = 32, Optional ByVal height As Integer = 24, Optional ByVal withDimensions As Boolean = True) As Dictionary(Of String, Byte())
        VisionStandIn.SendFrame(pipe, width, height, cogX, cogY, withDimensions)
        Dim answer As Tasks.Task(Of Dictionary(Of String, Byte())) = Tasks.Task.Run(Function() VisionStandIn.ReadAnswer(pipe))
        Assert.True(Until(Function() answer.IsCompleted), "no answer to the frame")
        Return answer.Result
    End Function
End Module
