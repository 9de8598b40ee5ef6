Imports XBEE_PC_DIY_Remote

' Discover DLs and Test SSC against the XBee stand-in on the cable.
Public Class XBeeTests

    <Fact>
    Public Sub DiscoverListsEachRemoteAsMyAndNodeId()
        Using robot As New Robot("5678", "Robot One", "9ABC", "Robot Two"), f As Form1 = OpenForm()
            f.Discover.PerformClick()
            Assert.Equal({"5678 - Robot One", "9ABC - Robot Two"}, f.XBeeDL.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub DiscoverSetsUpAnXBeeThatDoesNotAnswerAt38400()
        Using farEnd As New IO.Ports.SerialPort(Robot.FarEnd), f As Form1 = OpenForm()
            farEnd.Open()
            f.Discover.PerformClick()
            ' These three commands must appear together in this order, and the DL list stays empty
            ' since no node answered.
            Assert.Contains("ATGT 3" & vbCr & "ATMY 1234" & vbCr & "ATBD 5" & vbCr, farEnd.ReadExisting())
            Assert.Empty(f.XBeeDL.Items)
        End Using
    End Sub

    <Fact>
    Public Sub TestSSCListsMyAndDlThenGreetsTheRobot()
        Using robot As New Robot(), f As Form1 = OpenForm()
            f.TestSSC.PerformClick()
            ' The LCD shows the four replies in order, with My and DL read back as 1234 and 5678.
            Assert.Equal({"OK", "1234", "5678", "OK"}, Lcd(f))
            Dim ver As String = String.Join(" ", Enumerable.Repeat("56 45 52 0D", 10))
            ' The robot then receives a group ending in the My address 12 34, followed by ten
            ' repeats of one four-byte group.
            Assert.True(Until(Function() robot.Heard.Contains("01 48 00 02 12 34 05 00 00 00 " & ver)), robot.Heard)
        End Using
    End Sub
End Class
