Imports System.Reflection
Imports Mono.Unix
Imports XBEE_PC_DIY_Remote

' Connect, the robot's side on the cable and the vision program on the pipe.
Public Class PipeTests

    ''' <summary>
    ''' Calls Control's protected mouse handler by name through reflection, so a press or release
    ''' reaches the button's MouseDown or MouseUp handlers without a real mouse; the arguments are
    ''' one left click at (5, 5).
    ''' </summary>
    Private Shared Sub Mouse(ByVal button As Button, ByVal handler As String)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(button, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    ''' <summary>
    ''' Counts non-overlapping matches from how much the text shrinks when they are removed, e.g.
    ''' "04 00 04 00" and "04" give (11 - 7) \ 2 = 2.
    ''' </summary>
    Private Shared Function Occurrences(ByVal text As String, ByVal part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    <Fact>
    Public Sub ConnectRunsUntilTheVisionProgramLeaves()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              ' While the vision program is connected, the button shows that both
                              ' the pipe and the cable are in use.
                              Assert.Equal("Pipe&Com active", f.Connect.Text)
                              Assert.True(Until(Function() Lcd(f).Contains("*** VBPipe active ***")))
                              ' The pipe has the default access, its creator's, not a null DACL's (everyone's).
                              Assert.Equal(FileAccessPermissions.UserRead Or FileAccessPermissions.UserWrite,
                                           New UnixFileInfo(VisionStandIn.PipePath()).FileAccessPermissions)
                          End Sub)
            ' After WithVision has waited for Connect to come back, the LCD holds exactly these
            ' six entries in this order, from the start of the pipe work to its closing.
            Assert.Equal({"*** VBPipe work started ***", "*** Com active ***", "*** VBPipe waiting ***", "*** VBPipe active ***",
                          "*** Com disconnected ***", "*** VBPipe closed ***"}, Lcd(f))
            ' Once the vision program has left, the button's text returns to Connect.
            Assert.Equal("Connect", f.Connect.Text)
            ' The robot's side must have received this group as the last bytes once the session
            ' has closed.
            Assert.True(Until(Function() robot.Heard.EndsWith("02 00 00 00")), robot.Heard)
        End Using
    End Sub

    <Fact>
    Public Sub DataRequestsAreAnsweredWithTheControlsAndChangesAnnouncedOnce()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              robot.Send("81 01 01 00")
                              ' B0 gets a full press and release but B1 only a press, so B1 is
                              ' still held down when the frames run.
                              Mouse(f.B0, "OnMouseDown")
                              Mouse(f.B0, "OnMouseUp")
                              Mouse(f.B1, "OnMouseDown")
                              f.LJoyUD.Value = 40
                              f.LJoyCenter.PerformClick()
                              f.LJoyLR.Value = 200
                              f.RSlider.Value = 60
                              ' Two frames pass before the second request is typed, so an
                              ' announcement of the changed controls has the chance to repeat.
                              Frame(pipe)
                              Frame(pipe)
                              robot.Send("80 07 07 00")
                              Frame(pipe)
                              ' In the expected answer, C8 and 3C are the 200 and 60 set on LJoyLR
                              ' and RSlider above.
                              Assert.True(Until(Function() robot.Heard.Contains("03 97 07 0A 02 00 80 80 C8 80 3C 00 80 80")), robot.Heard)
                          End Sub)
            ' Keeps everything the robot heard before the answer to its second request.
            Dim beforeRequest As String = robot.Heard.Substring(0, robot.Heard.IndexOf("03 97 07 0A"))
            ' The announcement must appear exactly once in it, although two frames ran after the
            ' controls were changed.
            Assert.True(1 = Occurrences(beforeRequest, "04 00 00 00"), robot.Heard)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutARequestForTwoSecondsTheRobotIsToldThePcIsReady()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              ' Waits just past two seconds with nothing typed on the robot's
                              ' side, and the frame that follows lets the program run.
                              Threading.Thread.Sleep(2100)
                              Frame(pipe)
                              ' The bytes 12 34 at the end are the My address 1234 that OpenForm
                              ' sets.
                              Assert.True(Until(Function() robot.Heard.Contains("01 48 00 02 12 34")), robot.Heard)
                          End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub RobotStringsWithTheRightChecksumAndValuesAreShown()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              robot.Send("83 F9 00 05 48 65 6C 6C 6F 83 00 00 02 41 42 83 2A 2A 00")
                              Frame(pipe)
                              ' Waiting for "42" from the last string gives the earlier strings
                              ' time to be handled before the LCD is checked.
                              Assert.True(Until(Function() Lcd(f).Contains("42")))
                          End Sub)
            Assert.Contains("Hello", Lcd(f))
            ' The second string, which would read AB, must not reach the LCD.
            Assert.DoesNotContain("AB", Lcd(f))
        End Using
    End Sub

    <Fact>
    Public Sub VariablesTooLongForTheProgramAreReadPast()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              ' A 2000-byte value and a 100-character name go ahead of the frame;
                              ' a count of 1 afterwards shows neither was taken as a frame and the
                              ' stream stayed in step.
                              VisionStandIn.SendVariable(pipe, "note", Text.Encoding.ASCII.GetBytes(New String("x"c, 2000)))
                              VisionStandIn.SendVariable(pipe, New String("n"c, 100), {1})
                              Assert.Equal("1", Text.Encoding.ASCII.GetString(Frame(pipe)("count")))
                          End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ImagesThatDisagreeWithTheirDimensionsAreAnsweredWithAnErrorAndSmallImagesAreServed()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              ' A frame sent without width and height is answered with an error
                              ' key.
                              Assert.Contains("error", Frame(pipe, withDimensions:=False).Keys)
                              ' The count of 2 shows that the frame answered with an error was
                              ' still counted.
                              Assert.Equal("2", Text.Encoding.ASCII.GetString(Frame(pipe)("count")))
                              Assert.Contains("error", Frame(pipe, width:=16, height:=16, withDimensions:=False).Keys)
                              Dim small As Dictionary(Of String, Byte()) = Frame(pipe, width:=16, height:=16)
                              ' The 16x16 image comes back with each pixel's bytes reversed: 10,
                              ' 20, 30 sent, 30, 20, 10 returned.
                              Assert.Equal(Enumerable.Repeat(New Byte() {30, 20, 10}, 16 * 16).SelectMany(Function(p) p), small("image"))
                              Assert.Equal("4", Text.Encoding.ASCII.GetString(small("count")))
                          End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub FaceCoordinatesDriveTheRightJoystickAndEachFrameIsAnswered()
        Using robot As New Robot(), f As Form1 = OpenForm()
            WithVision(f, Sub(pipe)
                              Dim first As Dictionary(Of String, Byte()) = Frame(pipe, "8", "18")
                              ' The face at (8, 18) in the 32x24 image shows as 160 and 96 on the
                              ' form.
                              Assert.True(Until(Function() f.CogX.Text = "160" And f.CogY.Text = "96"))
                              robot.Send("80 02 02 00")
                              Dim second As Dictionary(Of String, Byte()) = Frame(pipe)
                              Assert.Equal(Enumerable.Repeat(New Byte() {30, 20, 10}, 32 * 24).SelectMany(Function(p) p), first("image"))
                              Assert.Equal("1", Text.Encoding.ASCII.GetString(first("count")))
                              Assert.Equal("2", Text.Encoding.ASCII.GetString(second("count")))
                              ' A0 and 60 in the robot's answer are 160 and 96 in hex, the values
                              ' CogX and CogY show.
                              Assert.True(Until(Function() robot.Heard.Contains("03 0C 02 0A 00 00 A0 60 80 80 00 00 80 80")), robot.Heard)
                          End Sub)
        End Using
    End Sub
End Class
