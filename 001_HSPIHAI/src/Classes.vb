Namespace Classes

    ''' <summary>
    ''' A panel zone as the plug-in keeps it in colZones, keyed by zone number.
    ''' </summary>
    Public Class Zone
        ''' <summary>
        ''' zoneId is the zone's number, the same number the tests send to the panel as "zone 2
        ''' notready" and the same one shown zero-padded as 002 on the configuration page.
        ''' </summary>
        Public zoneId As Integer
        Public annotation As String
        Public name As String
        Public zoneType As Integer
        Public zoneTypeText As String
        Public area As Integer
        Public analogLoop As Integer
        ''' <summary>
        ''' status and statusText are kept as a pair, as are lastStatus and lastStatusText, so that
        ''' a log line shows both the number and its text.
        ''' </summary>
        Public status As Integer
        Public statusText As String
        Public lastStatus As Integer
        Public lastStatusText As String
        Public statusLastChangeDate As Date
        Public zoneChanged As Boolean
        Public isNamed As Boolean
        Public isSecurityZone As Boolean
        Public isArmingZone As Boolean
        ''' <summary>
        ''' hsDeviceRef and hsParentRef hold HomeSeer device references; ToString prints them so a
        ''' zone can be matched to its device in the log.
        ''' </summary>
        Public hsDeviceRef As Integer
        Public hsParentRef As Integer

        ''' <summary>
        ''' VB's &amp; turns a Nothing string into an empty one, so a zone that has no name prints
        ''' "name=" with nothing after it instead of failing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Zone: zoneId=" & zoneId & " name=" & name & " annotation=" & annotation & " zoneType=" & zoneType & _
                   " zoneTypeText=" & zoneTypeText & " area=" & area & " analogLoop=" & analogLoop & " status=" & status & _
                   " statusText=" & statusText & " lastStatus=" & lastStatus & " lastStatusText=" & lastStatusText & _
                   " statusLastChangeDate=" & statusLastChangeDate & " zoneChanged=" & zoneChanged & " isNamed=" & isNamed & _
                   " isSecurityZone=" & isSecurityZone & " isArmingZone=" & isArmingZone & _
                   " hsDeviceRef=" & hsDeviceRef & " hsParentRef=" & hsParentRef
        End Function
    End Class

    ''' <summary>
    ''' Trigger 1: a zone changes and becomes a status, or changes from one status to another.
    ''' </summary>
    <Serializable()> _
    Public Class ZoneTrigger
        Public TriggerUID As Integer
        ''' <summary>
        ''' The unset defaults differ: ZoneStatus and ZoneId start at 0, while both sensor fields
        ''' start at eZoneSensor.NOTSET (-1). The -1 is needed because NOT READY is 0, so a chosen
        ''' NOT READY can still be told apart from a field that was never set.
        ''' </summary>
        Public ZoneStatus As Integer = HSPI.Enums.eZoneTrigger.NOTSET
        Public ZoneId As Integer = HSPI.Enums.eSystemZone.NOTSET
        Public ZoneStatusTrigger As Integer = HSPI.Enums.eZoneSensor.NOTSET
        Public FromZoneStatusTrigger As Integer = HSPI.Enums.eZoneSensor.NOTSET

        Public Overrides Function ToString() As String
            Return "ZoneTrigger: TriggerUID=" & TriggerUID & " ZoneStatus=" & ZoneStatus & " ZoneId=" & ZoneId & _
                   " ZoneStatusTrigger=" & ZoneStatusTrigger & " FromZoneStatusTrigger=" & FromZoneStatusTrigger
        End Function
    End Class

    ''' <summary>
    ''' Action 1: sets an area to an alarm command (HSPI.Enums.eHAI_ALARM_COMMAND).
    ''' </summary>
    <Serializable()> _
    Public Class AreaAction
        ''' <summary>
        ''' The members get the implicit values AreaSet = 0 and CommandSet = 1.
        ''' </summary>
        Public Enum eSetTo
            AreaSet
            CommandSet
        End Enum

        Public ActionUID As Integer
        Public AreaId As Integer
        ''' <summary>
        ''' AreaCommand holds an eHAI_ALARM_COMMAND number; for example, 4 is AWAY, which the tests
        ''' see as "Arm Away".
        ''' </summary>
        Public AreaCommand As Integer
        Public SetTo As eSetTo
    End Class

    ''' <summary>
    ''' Action 2: synchronizes the panel clock; Drift is 1 once the sync is chosen.
    ''' </summary>
    <Serializable()> _
    Public Class PanelClockAction
        Public ActionUID As Integer
        Public Drift As Integer
    End Class

    <Serializable()> _
    Public Class ZoneAction
        Public ActionUID As Integer
        Public ZoneId As Integer
    End Class

End Namespace
