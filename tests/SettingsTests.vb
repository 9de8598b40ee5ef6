Imports Microsoft.Win32
Imports XBEE_PC_DIY_Remote

' The window, its port list and the settings kept under HKCU\software\XBeeDIYRemote.
Public Class SettingsTests

    ''' <summary>
    ''' CreateSubKey opens the key, first creating it if it is missing, so reading a setting that
    ''' was never saved gives Nothing instead of failing.
    ''' </summary>
    Private Shared Function Saved(name As String) As Object
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("software\XBeeDIYRemote")
            Return key.GetValue(name)
        End Using
    End Function

    <Fact>
    Public Sub StartShowsSavedPortMyAndDestinationLow()
        ' Uses a port that exists on the machine, so it can be found among the ports the form
        ' lists.
        Dim port As String = My.Computer.Ports.SerialPortNames(0)
        ' The settings are written before the form is made, so what the form shows must come from
        ' them.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("software\XBeeDIYRemote")
            key.SetValue("CommPort", port)
            key.SetValue("ATMY", "1234")
            key.SetValue("ATDL", "5678 - Robot")
        End Using
        Using f As New Form1()
            f.Show()
            Assert.Equal("XBEE DIY Remote", f.Text)
            ' The form lists exactly the machine's serial ports.
            Assert.Equal(My.Computer.Ports.SerialPortNames.Count, f.ComLB.Items.Count)
            Assert.Equal(port, f.ComLB.Text)
            Assert.Equal("1234", f.XBeeMy.Text)
            Assert.Equal("5678 - Robot", f.XBeeDL.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAPortSavesItAndEnablesTheLinkButtons()
        Using f As New Form1()
            f.Show()
            ' Clearing the selection first disables Connect, Discover and Test SSC, so their
            ' enabling below comes from choosing port 0.
            f.ComLB.SelectedIndex = -1
            Assert.False(f.Connect.Enabled Or f.Discover.Enabled Or f.TestSSC.Enabled)
            f.ComLB.SelectedIndex = 0
            Assert.Equal(f.ComLB.Items(0).ToString(), Saved("CommPort"))
            Assert.True(f.Connect.Enabled And f.Discover.Enabled And f.TestSSC.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EditingMyAndDestinationLowSavesThem()
        Using f As New Form1()
            f.Show()
            ' Setting Text alone is enough to save each value; nothing else happens before the
            ' registry is read.
            f.XBeeMy.Text = "ABCD"
            f.XBeeDL.Text = "42 - Bot"
            Assert.Equal("ABCD", Saved("ATMY"))
            Assert.Equal("42 - Bot", Saved("ATDL"))
        End Using
    End Sub
End Class
