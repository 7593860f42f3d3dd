''' <summary>
''' Jobs 1, 2 and 12: the start, the first start or an unusable panel, and the calls HomeSeer makes.
''' </summary>
Public Class StartTests

    Private Shared Function RefsAndNames(rig As Rig) As String
        ' Each /devices line is reduced to "ref:name", and the results are joined with commas, so
        ' a restart that adds or renumbers a device changes the string.
        Return String.Join(",", rig.HttpGet("devices").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(vbTab)(0) & ":" & l.Split(vbTab)(1)))
    End Function

    <Fact>
    Public Sub StartConnectsAndShowsThePanelOnItsDevices()
        Using rig As New Rig()
            ' StartPlugIn answers the "InitIO of HAI returned" line; an empty string there means
            ' the start succeeded.
            Assert.Contains("returned """"", rig.StartPlugIn())
            Assert.Contains("<a href='/HAI'>HAI Config</a>", rig.HttpGet(""))
            Assert.Equal("Stand-in Security Panel 3.2.1", rig.Device("Root Device")(4))
            Assert.Equal({"Main House", "1", "Disarm"}, rig.Device("area1").Skip(2).Take(3).ToArray())
            Assert.Equal("Garage", rig.Device("area2")(2))
            For Each zone As String In {"Front Door", "Living Room Window", "Hall Motion", "Garage Door"}
                Assert.Equal("SECURE", rig.Device(zone)(4))
            Next
            rig.PlugIn.WaitFor("Trigger thread started.")

            Dim devices As String = RefsAndNames(rig)
            rig.StopPlugIn()
            Assert.Contains("returned """"", rig.StartPlugIn())
            ' The second start must reuse the same devices under the same refs.
            Assert.Equal(devices, RefsAndNames(rig))
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartWritesDefaultsAndThePanelSetOnThePageIsUsedAtTheNextStart()
        ' Without HAI.ini, the first start writes defaults: port 4369, TCP, and a root password
        ' stored encrypted that decrypts to "root".
        Using rig As New Rig(withIni:=False)
            Assert.Contains("returned """"", rig.StartPlugIn())
            Assert.Equal("4369", rig.ReadIni("hai_port"))
            Assert.Equal("TCP", rig.ReadIni("hai_protocol"))
            Assert.Equal("root", HSPI_HAI.Crypto.Decrypt(rig.ReadIni("mysql_dbRoot"), "CHANGE_ME_HASH_KEY"))
            ' Without a panel setup, the start still completes and the page is still served.
            Assert.Contains("Panel setup is missing", rig.PlugIn.Output())
            Assert.Contains("Panels", rig.HttpGet("HAI"))

            ' These posts point the plug-in at the running panel; they take effect at the next
            ' start, when zone devices appear.
            For Each setting As String In {"tbIpAddress=127.0.0.1", "tbPort=" & rig.PanelPort, "tbKey1=" & Rig.PanelKey1, "tbKey2=" & Rig.PanelKey2, "tbcommandWait=300"}
                rig.HttpPost("HAI", setting)
            Next
            rig.StopPlugIn()
            Assert.Contains("returned """"", rig.StartPlugIn())
            Assert.Equal("SECURE", rig.Device("Front Door")(4))
        End Using
    End Sub

    <Fact>
    Public Sub APanelThatRefusesTheKeyIsLoggedAndThePageStillWorks()
        ' key2 is set to a value the panel refuses, so the login fails.
        Using rig As New Rig(settings:=New Dictionary(Of String, String) From {{"hai_key2", "0000000000000000"}})
            Assert.Contains("returned """"", rig.StartPlugIn())
            rig.Panel.WaitFor("login refused")
            Assert.Contains("CONNECTION STATUS: Login Failed", rig.PlugIn.Output())
            ' Without a login, no zone devices are created, yet the page still answers.
            Assert.Null(rig.Device("Front Door"))
            Assert.Contains("Configuration", rig.HttpGet("HAI"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownEndsTheProgram()
        Using rig As New Rig(withPanel:=False)
            rig.StartPlugIn()
            Assert.Equal("ShutdownIO done", rig.HttpPost("shutdown").Trim())
            ' After ShutdownIO, Main's wait loop sees bShutDown and the process must end within 30
            ' s.
            Assert.True(rig.PlugIn.Proc.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub HomeSeersOtherCallsAnswerOnItsPages()
        Using rig As New Rig(withPanel:=False)
            rig.StartPlugIn()
            Dim index As String = rig.HttpGet("")
            Assert.Contains("trigger 1: HAI: Zone Status", index)
            Assert.Contains("action 2: HAI: Synch Panel Clock", index)
            ' ActionCount answers 2, the area action and the panel clock action.
            Assert.Equal("2", rig.HttpPost("function?name=ActionCount").Trim())
            ' An unknown method answers an empty string and is logged as missing.
            Assert.Equal("", rig.HttpPost("function?name=NoSuchMethod"))
            rig.PlugIn.WaitFor("Method NoSuchMethod does not exist")
            rig.HttpPost("property?name=ActionAdvancedMode&value=True")
            Assert.Equal("True", rig.HttpGet("property?name=ActionAdvancedMode").Trim())
            ' Searching for "door" must answer three lines.
            Assert.Equal(3, rig.HttpGet("search?q=door").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        End Using
    End Sub

End Class
