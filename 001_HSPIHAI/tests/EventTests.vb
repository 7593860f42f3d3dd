Imports System.Text.RegularExpressions
Imports HSPI_HAI

''' <summary>
''' Jobs 7, 8 and 9: zone triggers, area actions and the panel clock action on HomeSeer's events.
''' </summary>
Public Class EventTests

    ''' <summary>
    ''' Makes an event and its trigger or action of that type; answers the event's ref and sUnique.
    ''' </summary>
    Private Shared Function NewEvent(rig As Rig, part As String, type As Integer, ByRef ui As String) As String()
        ' The trimmed answer to the create post is the new event's ref. ui receives the HTML of
        ' the event's trigger or action editor.
        Dim ev As String = rig.HttpPost("events?name=Test").Trim()
        ui = rig.HttpGet("events/" & ev & "/" & part & "?type=" & type)
        ' The group takes the suffix of a control name; for example, name='ZoneId_57_T12' yields
        ' "_57_T12". [TA] accepts both trigger and action controls. If nothing matches, the suffix
        ' is an empty string.
        Return {ev, Regex.Match(ui, "name='[A-Za-z]+(_\d+_[TA]\d+)'").Groups(1).Value}
    End Function

    Private Shared Function EventLines(rig As Rig, ev As String) As String
        Dim all As String = rig.HttpGet("events")
        ' The trailing space after the ref stops event 1 from matching the line of event 12. The
        ' length reaches 7 characters past the start of "runs=" (5 characters), so the run count
        ' at the end of the line is included.
        Dim start As Integer = all.IndexOf("event=" & ev & " ")
        Return all.Substring(start, all.IndexOf("runs=", start) - start + 7)
    End Function

    Private Shared Sub WaitForRuns(rig As Rig, ev As String, runs As Integer)
        ' Polls every 200 ms for up to 20 s. On timeout, the exception carries the event's latest
        ' text for diagnosis.
        Dim deadline As Date = Now.AddSeconds(20)
        Do Until EventLines(rig, ev).Contains("runs=" & runs)
            If Now > deadline Then Throw New TimeoutException(EventLines(rig, ev))
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>
    ''' Each "Field=Value" gets the control suffix inserted after the field name; for example,
    ''' "ZoneId=2" is posted as "ZoneId_57_T12=2". An empty answer means the post was accepted.
    ''' </summary>
    Private Shared Sub SetTrigger(rig As Rig, ev() As String, ParamArray posts() As String)
        For Each post As String In posts
            Dim parts() As String = post.Split("="c)
            Assert.Equal("", rig.HttpPost("events/" & ev(0) & "/trigger", parts(0) & ev(1) & "=" & parts(1)))
        Next
    End Sub

    <Fact>
    Public Sub AZoneTriggerFiresWhenItsZoneBecomesTheStatus()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "trigger", 1, ui)
            Assert.Contains("002 - Living Room Window", ui)
            Assert.Contains("configured=False", EventLines(rig, ev(0)))
            ' The trigger reads configured=False until the zone is chosen; after these three posts
            ' it is configured.
            SetTrigger(rig, ev, "ZoneStatus=1", "ZoneStatusTrigger=0", "ZoneId=2")
            ' The double space before NOT READY is part of the text the plug-in builds.
            Assert.Contains("configured=True text=The Zone Living Room Window changes and becomes  NOT READY", EventLines(rig, ev(0)))
            ' A trigger on zone 4, which the plug-in does not list (it has no name), and a second
            ' trigger on the same change of zone 2.
            Dim unlisted() As String = NewEvent(rig, "trigger", 1, ui)
            SetTrigger(rig, unlisted, "ZoneStatus=1", "ZoneStatusTrigger=0", "ZoneId=4")
            Dim second() As String = NewEvent(rig, "trigger", 1, ui)
            SetTrigger(rig, second, "ZoneStatus=1", "ZoneStatusTrigger=0", "ZoneId=2")

            ' Zone 3 changes first, and the pause lets it be handled, so a change on another zone
            ' is shown not to fire the zone 2 triggers.
            rig.Panel.Send("zone 3 notready")
            Threading.Thread.Sleep(1500)
            rig.Panel.Send("zone 2 notready")
            ' Both triggers on zone 2 must fire from one change.
            WaitForRuns(rig, ev(0), 1)
            WaitForRuns(rig, second(0), 1)
            ' After a further pause the first event must still read runs=1, so the single change
            ' did not run it twice.
            Threading.Thread.Sleep(1500)
            Assert.Contains("runs=1", EventLines(rig, ev(0)))
            ' The trigger on zone 4 never runs, because the plug-in does not list that zone.
            Assert.Contains("runs=0", EventLines(rig, unlisted(0)))
        End Using
    End Sub

    <Fact>
    Public Sub AChangedFromToTriggerFiresOnlyOnThatTransition()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "trigger", 1, ui)
            ' The same From and To status (1 and 1) is refused with a message, and the trigger
            ' stays unconfigured until To is changed to 0.
            SetTrigger(rig, ev, "ZoneStatus=3", "FromZoneStatusTrigger=1", "ZoneStatusTrigger=1", "ZoneId=2")
            Assert.Contains("From/To values must be different.", rig.HttpGet("events/" & ev(0) & "/trigger"))
            Assert.Contains("configured=False", EventLines(rig, ev(0)))
            SetTrigger(rig, ev, "ZoneStatusTrigger=0")
            Assert.Contains("configured=True text=The Zone Living Room Window changed from  SECURE  to  NOT READY", EventLines(rig, ev(0)))

            ' Zone 2 starts SECURE, so the steps are SECURE→TROUBLE, TROUBLE→NOT READY and NOT
            ' READY→SECURE. None of them is SECURE→NOT READY, so runs must stay 0.
            For Each status As String In {"trouble", "notready", "secure"}
                rig.Panel.Send("zone 2 " & status)
                Threading.Thread.Sleep(1500)
            Next
            Assert.Contains("runs=0", EventLines(rig, ev(0)))
            ' The zone is now SECURE, so this is exactly the configured transition and the event
            ' runs once.
            rig.Panel.Send("zone 2 notready")
            WaitForRuns(rig, ev(0), 1)
        End Using
    End Sub

    <Fact>
    Public Sub ATriggerSavedWithTheEventsStillFiresAfterARestart()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "trigger", 1, ui)
            ' ZoneStatusTrigger 2 is TROUBLE, here on zone 5.
            SetTrigger(rig, ev, "ZoneStatus=1", "ZoneStatusTrigger=2", "ZoneId=5")
            rig.StopPlugIn()
            rig.StartPlugIn()
            ' Waiting for the trigger to be reported as loaded for this event makes sure the
            ' restarted plug-in knows it before the panel change is sent.
            rig.PlugIn.WaitFor("Got Trigger: EvRef=" & ev(0))
            rig.Panel.Send("zone 5 trouble")
            WaitForRuns(rig, ev(0), 1)
        End Using
    End Sub

    <Fact>
    Public Sub AnAreaActionSetInTwoPostsArmsTheArea()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "action", 1, ui)
            Assert.Contains(">Main House</option>", ui)
            Assert.Contains(">Arm Night Delayed</option>", ui)
            ' Area and command arrive in separate posts, and each one alone must be accepted; only
            ' after both is the action configured.
            Assert.Equal("", rig.HttpPost("events/" & ev(0) & "/action", "AreaActionList" & ev(1) & "=1"))
            Assert.Equal("", rig.HttpPost("events/" & ev(0) & "/action", "AreaCommandList" & ev(1) & "=4"))
            Assert.Contains("configured=True text=Set Main House to Arm Away", EventLines(rig, ev(0)))

            ' Running the event must report success and make the panel receive command 4 (Arm
            ' Away) for area 1.
            Assert.Contains("result=True", rig.HttpPost("events/" & ev(0) & "/run"))
            rig.Panel.WaitFor("Command ArmToAway area 1")
        End Using
    End Sub

    <Fact>
    Public Sub AnAreaActionWithNoAreaIsRefused()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "action", 1, ui)
            ' Only the command is set here, so the run must fail and no command may reach the
            ' panel within a second.
            rig.HttpPost("events/" & ev(0) & "/action", "AreaCommandList" & ev(1) & "=4")
            Assert.Contains("result=False", rig.HttpPost("events/" & ev(0) & "/run"))
            Threading.Thread.Sleep(1000)
            Assert.DoesNotContain("Command", rig.Panel.Output())
        End Using
    End Sub

    <Fact>
    Public Sub ThePanelClockActionSetsThePanelsClock()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim ui As String = Nothing
            Dim ev() As String = NewEvent(rig, "action", 2, ui)
            Assert.Contains("PanelSynch" & ev(1), ui)
            rig.HttpPost("events/" & ev(0) & "/action", "PanelSynch" & ev(1) & "=checked")
            Assert.Contains("configured=True text=Synch panel clock with server clock. Panel timezone will be used.", EventLines(rig, ev(0)))

            ' The expected panel time is UTC minus five hours.
            Dim expected As Date = Date.UtcNow.AddHours(-5)
            rig.HttpPost("events/" & ev(0) & "/run")
            Dim line As String = rig.Panel.WaitFor("Clock set to ")
            Dim clock As Date = Date.ParseExact(line.Substring("Clock set to ".Length), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            ' The expected time is cut to the whole minute, and a gap of up to one minute is
            ' allowed. For example, expected 14:32:47 becomes 14:32:00, and a panel reading of
            ' 14:32:50 is 0.83 minutes away, which passes.
            Assert.True(Math.Abs((clock - New Date(expected.Year, expected.Month, expected.Day, expected.Hour, expected.Minute, 0)).TotalMinutes) <= 1, line)
        End Using
    End Sub

    <Fact>
    Public Sub PostedControlNamesAreDecodedIntoNameEventAndId()
        ' A posted name such as "ZoneId_57_T12" splits into the control name, event ref 57 and
        ' trigger id 12. A plain page field such as "tbPort" has no suffix and is not decoded.
        Dim c As HSPI.EventWebControlInfo = HSPI.U_Get_Control_Info("ZoneId_57_T12")
        Assert.True(c.Decoded)
        Assert.Equal("ZoneId", c.Name_or_ID)
        Assert.Equal(57, c.EvRef)
        Assert.Equal(12, c.TriggerORActionID)
        Assert.False(HSPI.U_Get_Control_Info("tbPort").Decoded)
    End Sub

End Class
