' Stands in for the message classes of HAI's panel library (HAI_Shared): requests the plug-in sends and the
' replies it reads. Their bytes follow the layouts in Wire.vb. The Connection argument is kept for the callers'
' shape; a message does not need it.

' A request the library sends through clsOmniLinkConnection.Send.
Public MustInherit Class clsOmniLinkMessage
    Friend MustOverride Function ToBytes() As Byte()
End Class

Public Class clsOL2MsgRequestSystemInformation
    Inherits clsOmniLinkMessage
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.RequestSystemInformation, {})
    End Function
End Class

' The first protocol's request: the link speaks one protocol, so it is the same message.
Public Class clsOLMsgRequestSystemInformation
    Inherits clsOL2MsgRequestSystemInformation
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
        MyBase.New(Connection)
    End Sub
End Class

Public Class clsOL2MsgSystemInformation
    Friend ReadOnly B() As Byte
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        Me.B = B
    End Sub
    Public ReadOnly Property ModelNumber As Integer
        Get
            Return Wire.Field(B, 0)
        End Get
    End Property
End Class

Public Class clsOLMsgSystemInformation
    Inherits clsOL2MsgSystemInformation
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        MyBase.New(Connection, B)
    End Sub
End Class

Public Class clsOL2MsgRequestSystemStatus
    Inherits clsOmniLinkMessage
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.RequestSystemStatus, {})
    End Function
End Class

' The panel's clock.
Public Class clsOL2MsgSystemStatus
    Private ReadOnly B() As Byte
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        Me.B = B
    End Sub
    Public ReadOnly Property Year As Integer
        Get
            Return Wire.Field(B, 0)
        End Get
    End Property
    Public ReadOnly Property Month As Integer
        Get
            Return Wire.Field(B, 1)
        End Get
    End Property
    Public ReadOnly Property Day As Integer
        Get
            Return Wire.Field(B, 2)
        End Get
    End Property
    Public ReadOnly Property Hour As Integer
        Get
            Return Wire.Field(B, 3)
        End Get
    End Property
    Public ReadOnly Property Minute As Integer
        Get
            Return Wire.Field(B, 4)
        End Get
    End Property
    Public ReadOnly Property Second As Integer
        Get
            Return Wire.Field(B, 5)
        End Get
    End Property
    Public ReadOnly Property DaylightSaving As Integer
        Get
            Return Wire.Field(B, 6)
        End Get
    End Property
End Class

Public Class clsOL2MsgRequestProperties
    Inherits clsOmniLinkMessage
    Public ObjectType As enuObjectType = enuObjectType.Area
    Public IndexNumber As Integer
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.RequestProperties, {ObjectType, IndexNumber})
    End Function
End Class

' A Properties message.
Public Class clsOL2MsgProperties
    Friend ReadOnly B() As Byte
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        Me.B = B
    End Sub
    Public ReadOnly Property ObjectNumber As Integer
        Get
            Return Wire.RecordField(B, 0, 0)
        End Get
    End Property
    Friend ReadOnly Property Name As String
        Get
            Return Wire.Text(B, 1 + Wire.RecordSize(Wire.Field(B, 0)))
        End Get
    End Property
End Class

Public Class clsOL2MsgRequestExtendedStatus
    Inherits clsOmniLinkMessage
    Private ReadOnly Fields() As Integer
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal ObjectType As enuObjectType, ByVal First As Integer, ByVal Last As Integer)
        Fields = {ObjectType, First, Last}
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.RequestExtendedStatus, Fields)
    End Function
End Class

Public Class clsOL2MsgExtendedStatus
    Friend ReadOnly B() As Byte
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        Me.B = B
    End Sub
    Public ReadOnly Property ObjectType As enuObjectType
        Get
            Return CType(Wire.Field(B, 0), enuObjectType)
        End Get
    End Property
    Public Function ZoneStatusCount() As Integer
        Return Wire.RecordCount(B)
    End Function
    Public Function AreaStatusCount() As Integer
        Return Wire.RecordCount(B)
    End Function
    Public Function ObjectNumber(ByVal i As Integer) As Integer
        Return Wire.RecordField(B, i, 0)
    End Function
End Class

' Area modes, a record an area (the Status layout in Wire.vb).
Public Class clsOL2MsgStatus
    Friend ReadOnly B() As Byte
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal B() As Byte)
        Me.B = B
    End Sub
    Public ReadOnly Property AreaCount As Integer
        Get
            Return Wire.RecordCount(B)
        End Get
    End Property
End Class

Public Class clsOL2EnableNotifications
    Inherits clsOmniLinkMessage
    Private ReadOnly Enable As Boolean
    Public Sub New(ByVal Connection As clsOmniLinkConnection, ByVal Enable As Boolean)
        Me.Enable = Enable
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.EnableNotifications, {If(Enable, 1, 0)})
    End Function
End Class

Public Class clsOL2MsgSetTime
    Inherits clsOmniLinkMessage
    Public Year, Month, Day, DayOfWeek, Hour, Minute, DaylightSaving As Integer
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.SetTime, {Year, Month, Day, DayOfWeek, Hour, Minute, DaylightSaving})
    End Function
End Class

Public Class clsOL2MsgRequestValidateCode
    Inherits clsOmniLinkMessage
    Public Area, Digit1, Digit2, Digit3, Digit4 As Integer
    Public Sub New(ByVal Connection As clsOmniLinkConnection)
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.RequestValidateCode, {Area, Digit1, Digit2, Digit3, Digit4})
    End Function
End Class

' The arming command clsHAC.SendCommand sends.
Friend Class clsOL2MsgCommand
    Inherits clsOmniLinkMessage
    Private ReadOnly Fields() As Integer
    Public Sub New(ByVal Command As enuUnitCommand, ByVal Parameter1 As Integer, ByVal Parameter2 As Integer)
        Fields = {Command, Parameter1, Parameter2}
    End Sub
    Friend Overrides Function ToBytes() As Byte()
        Return Wire.Pack(enuOmniLink2MessageType.Command, Fields)
    End Function
End Class
