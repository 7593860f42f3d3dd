Imports System.IO
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSPI_HAI

''' <summary>
''' Jobs 1, 2 and 12: the start, the first start or an unusable panel, and the calls HomeSeer makes.
''' </summary>
Public Class StartTests

    Private Shared Function RefsAndNames(rig As Rig) As String
        Return String.Join(",", rig.HttpGet("devices").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(vbTab)(0) & ":" & l.Split(vbTab)(1)))
    End Function

    <Fact>
    Public Sub StartConnectsAndShowsThePanelOnItsDevices()
        Using rig As New Rig()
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
            Assert.Equal(devices, RefsAndNames(rig))
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartWritesDefaultsAndThePanelSetOnThePageIsUsedAtTheNextStart()
        Using rig As New Rig(withIni:=False)
            Assert.Contains("returned """"", rig.StartPlugIn())
            Assert.Equal("4369", rig.ReadIni("hai_port"))
            Assert.Equal("TCP", rig.ReadIni("hai_protocol"))
            Assert.Equal("root", HSPI_HAI.Crypto.Decrypt(rig.ReadIni("mysql_dbRoot"), "CHANGE_ME_HASH_KEY"))
            Assert.Contains("Panel setup is missing", rig.PlugIn.Output())
            Assert.Contains("Panels", rig.HttpGet("HAI"))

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
        Using rig As New Rig(settings:=New Dictionary(Of String, String) From {{"hai_key2", "0000000000000000"}})
            Assert.Contains("returned """"", rig.StartPlugIn())
            rig.Panel.WaitFor("login refused")
            Assert.Contains("CONNECTION STATUS: Login Failed", rig.PlugIn.Output())
            Assert.Null(rig.Device("Front Door"))
            Assert.Contains("Configuration", rig.HttpGet("HAI"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownEndsTheProgram()
        Using rig As New Rig(withPanel:=False)
            rig.StartPlugIn()
            Assert.Equal("ShutdownIO done", rig.HttpPost("shutdown").Trim())
            Assert.True(rig.PlugIn.Proc.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub HomeSeersCallsAnswerAsWritten()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "hs3-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim saved As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Dim plugin As New HSPI
        Dim client = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IHSApplication)(New ScsTcpEndPoint("127.0.0.1", Rig.FreePort()), plugin)
        client.Connect()
        Try
            Util.hs = client.ServiceProxy
            Assert.Equal("HAI", plugin.Name)
            Assert.Equal(HomeSeerAPI.Enums.eCapabilities.CA_IO, CType(plugin.Capabilities(), HomeSeerAPI.Enums.eCapabilities))
            Assert.Equal(2, plugin.TriggerCount)
            Assert.Equal(2, plugin.ActionCount())
            Assert.Equal("HAI: Zone Status", plugin.TriggerName(1))
            Assert.Equal("HAI: Synch Panel Clock", plugin.ActionName(2))
            Assert.True(plugin.HasConditions(2))
            Assert.False(plugin.HasConditions(1))
            Assert.Equal(HomeSeerAPI.IPlugInAPI.enumInterfaceStatus.OK, plugin.InterfaceStatus().intStatus)
            Assert.Equal(HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Found, plugin.PollDevice(1).Result)

            Dim results = plugin.Search("door", False)
            Assert.Equal(3, results.Length)
            Assert.Equal("HAI", results(1).RValue)

            Assert.Equal(2, plugin.PluginFunction("ActionCount", Nothing))
            Assert.Null(plugin.PluginFunction("NoSuchMethod", Nothing))
            Assert.Equal("HAI", plugin.PluginPropertyGet("Name", Nothing))
            plugin.PluginPropertySet("ActionAdvancedMode", True)
            Assert.Equal(True, plugin.PluginPropertyGet("ActionAdvancedMode", Nothing))
            Assert.Null(plugin.PluginPropertyGet("NoSuchProperty", Nothing))
        Finally
            client.Disconnect()
            Environment.CurrentDirectory = saved
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
