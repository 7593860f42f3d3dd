''' <summary>
''' Jobs 5 and 6: area control from HomeSeer, and the panel's changes shown on the devices.
''' </summary>
Public Class PanelTests

    <Fact>
    Public Sub AnAreaDevicesButtonsSendTheirCommandsToThePanel()
        Using rig As New Rig()
            rig.StartPlugIn()
            ' Field 0 of a device line is its ref. Value 0 changes the device but must send no
            ' command to the panel.
            Dim area1 As String = rig.Device("area1")(0)
            rig.HttpPost("devices/" & area1 & "?value=0")
            Assert.Equal("0", rig.Device("area1")(3))
            Threading.Thread.Sleep(1000)
            Assert.DoesNotContain("Command", rig.Panel.Output())

            ' The command for a value is at index value−1; for example, value 1 is DisarmToOff and
            ' value 7 is ArmToNightDelayed.
            Dim commands() As String = {"DisarmToOff", "ArmToDay", "ArmToNight", "ArmToAway", "ArmToVacation", "ArmToDayInstant", "ArmToNightDelayed"}
            For value As Integer = 1 To 7
                ' Searching only from the line count taken before the post makes sure each command
                ' is matched by a line printed after it.
                Dim mark As Integer = rig.Panel.LineCount
                rig.HttpPost("devices/" & area1 & "?value=" & value)
                rig.Panel.WaitFor("Command " & commands(value - 1) & " area 1", fromLine:=mark)
            Next
            Assert.Equal("7", rig.WaitForDevice("area1", 4, "Arm Night Delayed")(3))
        End Using
    End Sub

    <Fact>
    Public Sub AnAreaChangeOnTheKeypadUpdatesItsDevice()
        Using rig As New Rig()
            rig.StartPlugIn()
            rig.Panel.Send("area 1 night")
            ' "night" on the keypad must make the area device read value 3 with the text Arm
            ' Night.
            Dim area1() As String = rig.WaitForDevice("area1", 3, "3")
            Assert.Equal({"Main House", "3", "Arm Night"}, area1.Skip(2).Take(3).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AZoneChangeOnThePanelUpdatesItsDevice()
        Using rig As New Rig()
            rig.StartPlugIn()
            ' Field 5 is the device's last change. The 1.1 s pause ensures a later change gets a
            ' timestamp that differs from it.
            Dim started As Date = Date.Parse(rig.Device("Living Room Window")(5))
            Threading.Thread.Sleep(1100)
            ' Zone 4 has no name, so the plug-in does not list it: its change is passed over.
            rig.Panel.Send("zone 4 notready")
            rig.Panel.Send("zone 2 notready")
            rig.WaitForDevice("Living Room Window", 4, "NOT READY")
            ' The change on unlisted zone 4 must be passed over without a handler failing.
            Assert.DoesNotContain("a handler failed", rig.PlugIn.Output())
            Threading.Thread.Sleep(500)
            Dim zone() As String = rig.Device("Living Room Window")
            ' Value 0 is NOT READY. Front Door, which was not changed, must still read SECURE.
            Assert.Equal("0", zone(3))
            Assert.True(Date.Parse(zone(5)) > started)
            Assert.Equal("SECURE", rig.Device("Front Door")(4))
        End Using
    End Sub

End Class
