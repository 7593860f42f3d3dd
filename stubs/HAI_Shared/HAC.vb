' Stands in for the controller classes of HAI's panel library (HAI_Shared): the panel as the plug-in sees it
' (clsHAC), its zones and its areas, filled from the panel's messages (layouts in Wire.vb).

Public Delegate Sub HandleReadConfigDelegate(ByVal Phase As clsHAC.enuConfigPhase, ByVal Item As Integer, ByRef Cancel As Boolean)

Public Class clsHAC

    Public Enum enuConfigItems
        AllConfigItems = 0
    End Enum

    Public Enum enuConfigPhase
        ' Zone names, types and areas are read.
        TextZone = 1
    End Enum

    Public Enum enuPreferredNetworkProtocol
        TCP = 0
        ' The link is TCP either way (see Connection.vb).
        UDP = 1
    End Enum

    Public ReadOnly Connection As clsOmniLinkConnection
    Public ReadOnly Zones As New clsZones()
    Public ReadOnly Areas As New clsAreas()
    Public ReadOnly Units As New clsUnits()
    Public PreferredNetworkProtocol As enuPreferredNetworkProtocol = enuPreferredNetworkProtocol.TCP
    ' Set from the panel's answer to the controller key, before the status handler hears the session is up.
    Public Model As Integer
    ' Hours behind UTC: the panel's clock is UTC less TimeZone hours.
    Public TimeZone As Integer
    Private ModelText As String = ""
    Private VersionText As String = ""

    Public Sub New()
        Connection = New clsOmniLinkConnection(Me)
    End Sub

    Public Sub CopySystemInformation(ByVal SI As clsOL2MsgSystemInformation)
        Model = SI.ModelNumber
        VersionText = Wire.Field(SI.B, 1) & "." & Wire.Field(SI.B, 2) & "." & Wire.Field(SI.B, 3)
        TimeZone = Wire.Field(SI.B, 4)
        If TimeZone > 32767 Then TimeZone -= 65536
        ModelText = Wire.Text(SI.B, 5)
    End Sub

    Public Function GetModelText() As String
        Return ModelText
    End Function

    Public Function GetVersionText() As String
        Return VersionText
    End Function

    ' Asks the panel for each zone's properties, 1 upwards, until it answers that it has no more; fills Zones,
    ' then calls Handler with TextZone. Returns at once.
    Public Sub CommReadConfig(ByVal Items As enuConfigItems, ByVal Handler As HandleReadConfigDelegate)
        RequestZone(1, Handler)
    End Sub

    Private Sub RequestZone(ByVal Number As Integer, ByVal Handler As HandleReadConfigDelegate)
        Dim r As New clsOL2MsgRequestProperties(Connection)
        r.ObjectType = enuObjectType.Zone
        r.IndexNumber = Number
        Connection.Send(r, Sub(M As clsOmniLinkMessageQueueItem, B() As Byte, Timeout As Boolean)
                               If B(2) = enuOmniLink2MessageType.Properties Then
                                   Zones.CopyRecord(B, 0).Name = New clsOL2MsgProperties(Connection, B).Name
                                   RequestZone(Number + 1, Handler)
                               Else
                                   Dim cancel As Boolean
                                   Handler(enuConfigPhase.TextZone, Number - 1, cancel)
                               End If
                           End Sub)
    End Sub

    ' Arms or disarms area Parameter2 (Parameter1 is passed on as it is). The panel's acknowledgement is dropped.
    Public Sub SendCommand(ByVal Command As enuUnitCommand, ByVal Parameter1 As Integer, ByVal Parameter2 As Integer)
        Connection.Send(New clsOL2MsgCommand(Command, Parameter1, Parameter2), Nothing)
    End Sub

End Class

Public Class clsZone
    Public Property Number As Integer
    Public Property Name As String = ""
    Public Property Annotation As String = ""
    Public Property ZoneType As enuZoneType
    ' 0 NOT READY, 1 SECURE, 2 TROUBLE.
    Public Property Status As Integer
    Public Property Area As Integer
    ' The zone's loop reading.
    Public Property [Loop] As Integer

    Public ReadOnly Property StatusText As String
        Get
            Return Wire.StatusText(Status)
        End Get
    End Property

    Public Function IsNamed() As Boolean
        Return Name <> ""
    End Function

    Public ReadOnly Property IsSecurityZone As Boolean
        Get
            Return ZoneType <= enuZoneType.AwayInterior
        End Get
    End Property

    Public ReadOnly Property IsArmingZone As Boolean
        Get
            Return ZoneType = enuZoneType.Keyswitch
        End Get
    End Property
End Class

Public Class clsZones
    Private ReadOnly Items As New Dictionary(Of Integer, clsZone)

    ' Zone Number; one not heard of yet is made empty (unnamed).
    Default Public ReadOnly Property Item(ByVal Number As Integer) As clsZone
        Get
            SyncLock Items
                If Not Items.ContainsKey(Number) Then Items(Number) = New clsZone With {.Number = Number}
                Return Items(Number)
            End SyncLock
        End Get
    End Property

    ' The highest zone number known: every number up to it has a zone.
    Public ReadOnly Property Count As Integer
        Get
            SyncLock Items
                Return If(Items.Count = 0, 0, Items.Keys.Max())
            End SyncLock
        End Get
    End Property

    Public Sub CopyExtendedStatus(ByVal x As clsOL2MsgExtendedStatus, ByVal i As Integer)
        CopyRecord(x.B, i)
    End Sub

    ' Copies zone record i of a Properties or ExtendedStatus message.
    Friend Function CopyRecord(ByVal B() As Byte, ByVal i As Integer) As clsZone
        Dim z As clsZone = Item(Wire.RecordField(B, i, 0))
        z.Status = Wire.RecordField(B, i, 1)
        z.Loop = Wire.RecordField(B, i, 2)
        z.ZoneType = CType(Wire.RecordField(B, i, 3), enuZoneType)
        z.Area = Wire.RecordField(B, i, 4)
        Return z
    End Function
End Class

Public Class clsArea
    Public Property Number As Integer
    Public Property Name As String = ""
    Public Property AreaMode As enuSecurityMode = enuSecurityMode.Off
End Class

Public Class clsAreas
    Private ReadOnly Items As New Dictionary(Of Integer, clsArea)

    ' Area Number; one not heard of yet is made with no name, mode Off.
    Default Public ReadOnly Property Item(ByVal Number As Integer) As clsArea
        Get
            SyncLock Items
                If Not Items.ContainsKey(Number) Then Items(Number) = New clsArea With {.Number = Number}
                Return Items(Number)
            End SyncLock
        End Get
    End Property

    ' Name and mode from a Properties message; a message of another type holds no properties and changes nothing.
    Public Sub CopyProperties(ByVal ap As clsOL2MsgProperties)
        If ap.B(2) <> enuOmniLink2MessageType.Properties Then Return
        Dim a As clsArea = Item(ap.ObjectNumber)
        a.AreaMode = CType(Wire.RecordField(ap.B, 0, 1), enuSecurityMode)
        a.Name = ap.Name
    End Sub

    ' The mode of area record i of an ExtendedStatus message.
    Public Sub CopyExtendedStatus(ByVal x As clsOL2MsgExtendedStatus, ByVal i As Integer)
        Item(Wire.RecordField(x.B, i, 0)).AreaMode = CType(Wire.RecordField(x.B, i, 1), enuSecurityMode)
    End Sub

    Public Sub CopyStatus(ByVal x As clsOL2MsgStatus, ByVal i As Integer)
        Item(Wire.RecordField(x.B, i, 0)).AreaMode = CType(Wire.RecordField(x.B, i, 1), enuSecurityMode)
    End Sub
End Class

Public Class clsUnits
    ' The library reads no units (lights, outputs) from the panel, so it knows of none.
    Public ReadOnly Property Count As Integer
        Get
            Return 0
        End Get
    End Property
End Class
