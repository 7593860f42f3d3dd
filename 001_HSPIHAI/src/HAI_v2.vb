Imports System.IO
Imports System.Threading

Imports Scheduler

Imports HAI_Shared

Partial Public Class HAI_v2

    Public Const INIFILE As String = "HAI.ini"

    Public HAC As HAI_Shared.clsHAC = Nothing

    Public bNewConfiguration As Boolean = False

    Public isConnected As Boolean = False
    Public isZoneConfigLoaded As Boolean = False
    Public isPanelConfigLoaded As Boolean = False
    Private zoneRepliesPending As Integer

    Public panelTime As Date
    Public panelDaylightSavings As Byte
    Public systemTime As Date

    ' Events we want to respond to.
    Public Event GotSingleArea(ByVal areaNum As Integer, ByVal areaName As String, ByVal areaStatus As String)
    ''' <summary>
    ''' Raised with the area number, area name and area mode text.
    ''' </summary>
    Public Event GotAreaSecurityStatusChange(ByVal areaNum As Integer, ByVal areaName As String, ByVal areaMode As String)
    Public Event GotZoneStatusChange(ByVal zoneNum As Integer)
    ''' <summary>
    ''' Raised with the model text and the version text of the controller.
    ''' </summary>
    Public Event GotControllerInfo(ByVal modelText As String, ByVal versionText As String)

    Public Event gotLog(ByVal m As String)

    Public Sub New()

        HAC = New HAI_Shared.clsHAC()

        Try

            'if ini file doesn't exist, create it
            Dim fiFile As FileInfo = New FileInfo("Config/" & INIFILE)
            ' A missing INI file means a first start. Defaults are written and bNewConfiguration
            ' is set so the rest of the plugin can tell.
            If fiFile.Exists <> True Then
                CreateNewINIFile()
                bNewConfiguration = True
            End If
            'end if ini not found

            Dim di As DirectoryInfo = New DirectoryInfo("Data/HAI")
            ' Data/HAI holds the default databaseLocation written by CreateNewINIFile, so it is
            ' created here if absent.
            If di.Exists <> True Then
                di.Create()
            End If

        Catch ex As Exception
            ' Any setup failure is rethrown with an "HAI NEW:" prefix, carrying only the original
            ' message text.
            Throw New Exception("HAI NEW: " & ex.Message)
        End Try

    End Sub

    Public Sub ReadConfig()
        'Use .CommReadConfig to start the configuration read process.
        '   This method will spin up another thread for the connection
        '   processing and give us control back, so errors can't be
        '   returned. Keep an eye on our TraceLog object for "fun".
        '   Any configuration items already in our properties will be
        '   overwritten by those from the panel.
        Dim ci As clsHAC.enuConfigItems
        ci = clsHAC.enuConfigItems.AllConfigItems
        HAC.CommReadConfig(ci, AddressOf HandleReadConfig)
    End Sub

    ''' <summary>
    ''' Called once per config phase or item, and only the TextZone phase is acted on. The For loop
    ''' below reuses the parameter i as its counter, so the item number passed in is replaced.
    ''' </summary>
    Private Sub HandleReadConfig(ByVal p As HAI_Shared.clsHAC.enuConfigPhase, ByVal i As Integer, ByRef cncl As Boolean)
        'We've read some configuration phase or item. Handle it.

        If (p = clsHAC.enuConfigPhase.TextZone) Then

            '   If we had a Zones collection, we'd
            '   get the first non-deleted member using
            '       ZoneObject = .Zones.FirstNonDeleted()
            '   But we're using the default collection...
            ' CODE UPDATE: Also, there is no need to request the status

            Dim z As Classes.Zone
            With HAC.Zones
                For i = 1 To .Count
                    With .Item(i)
                        ' Only named zones are stored, so colZones can have gaps in its zone
                        ' numbers and later lookups by number may find nothing.
                        If .IsNamed() Then

                            z = New Classes.Zone()

                            ' The key and zoneId are both the panel zone number, which is what the
                            ' status handlers look up by.
                            z.zoneId = i
                            z.annotation = .Annotation
                            z.name = .Name
                            z.zoneType = .ZoneType
                            z.zoneTypeText = .ZoneType.ToString
                            z.statusLastChangeDate = Now

                            Main.colZones.Add(i, z)

                        End If
                    End With
                Next i
            End With

            ' Set when the zone name phase is handled, so it signals only that zone names are
            ' loaded, not zone status.
            Me.isPanelConfigLoaded = True

        End If

    End Sub

    Public Sub RequestZoneStatus()

        zoneRepliesPending = Main.colZones.Count
        Me.isZoneConfigLoaded = (zoneRepliesPending = 0)
        ' Walks colZones by position, not by zone number, since the numbers can have gaps.
        For i = 0 To Main.colZones.Count - 1 Step 1

            Dim zo As Classes.Zone
            ' Under the lock, so a zone being replaced by a status reply is never read half way.
            SyncLock Main.colZones
                zo = Main.colZones.GetByIndex(i)
            End SyncLock

            ' Start and end object numbers are the same, so each request covers exactly one zone
            ' and gets its own reply.
            Dim es As New clsOL2MsgRequestExtendedStatus(HAC.Connection, enuObjectType.Zone, zo.zoneId, zo.zoneId)
            Util.Log("Requesting Zone " & zo.zoneId & " info from HAI Panel...", Util.LogType.LOG_TYPE_DEBUG)
            HAC.Connection.Send(es, AddressOf HandleRequestZoneStatus)

        Next

    End Sub

    Private Sub HandleRequestZoneStatus(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean)
        'Called by the handler registered by the .Connection.Send() in .RequestZoneStatus()

        Dim x As New clsOL2MsgExtendedStatus(HAC.Connection, B)

        Dim s As clsZone

        Dim z As Classes.Zone
        ' One reply may carry several zones. Each is copied into HAC.Zones first, so s reads the
        ' values just received.
        For i As Integer = 0 To x.ZoneStatusCount() - 1

            HAC.Zones.CopyExtendedStatus(x, i)
            s = HAC.Zones(x.ObjectNumber(i))

            z = Main.colZones.Item(s.Number())

            If (z Is Nothing) Then
                Util.Log("Zone status found for a zone that is not present.", Util.LogType.LOG_TYPE_DEBUG)

            Else
                z.statusText = s.StatusText
                z.area = s.Area
                z.status = s.Status
                z.analogLoop = s.Loop

                z.isNamed = s.IsNamed
                z.isSecurityZone = s.IsSecurityZone
                z.isArmingZone = s.IsArmingZone
                z.zoneType = s.ZoneType
                z.zoneTypeText = s.ZoneType.ToString
                z.statusLastChangeDate = Now

                ' Remove then Add replaces the entry. Other code that also locks colZones never
                ' sees the zone missing between the two calls.
                SyncLock Main.colZones
                    Main.colZones.Remove(s.Number)
                    Main.colZones.Add(s.Number, z)
                End SyncLock

            End If

        Next i

        ' Set once every zone requested by RequestZoneStatus has answered.
        zoneRepliesPending -= 1
        If zoneRepliesPending <= 0 Then Me.isZoneConfigLoaded = True

    End Sub

    Public Sub Connect(ByVal ip As String, ByVal port As Integer, ByVal key1 As String, ByVal key2 As String, ByVal protocol As String)
        'Client program telling us to connect using our properties.
        '.Connection.Connect spins up a separate thread for the 
        '   connection process, and returns control to the caller
        '   immediately.
        Try
            If (Not HAC Is Nothing) Then
                ' Does nothing unless the connection is Offline; a call while connecting or online
                ' is silently ignored.
                If (HAC.Connection.ConnectionState = enuOmniLinkConnectionState.Offline) Then
                    HAC.Connection.NetworkAddress = ip
                    HAC.Connection.NetworkPort = port

                    ' The two halves are joined before conversion, so key1 must hold the leading
                    ' part of the controller key.
                    HAC.Connection.ControllerKey = clsUtil.HexString2ByteArray(key1 & key2)
                    ' The match is exact and case-sensitive. "udp", an empty value or anything
                    ' else selects TCP, which is also the INI default.
                    If protocol = "UDP" Then
                        HAC.PreferredNetworkProtocol = clsHAC.enuPreferredNetworkProtocol.UDP
                        HAC.Connection.ConnectionType = enuOmniLinkConnectionType.UDP1024
                    Else
                        HAC.PreferredNetworkProtocol = clsHAC.enuPreferredNetworkProtocol.TCP
                        HAC.Connection.ConnectionType = enuOmniLinkConnectionType.PreferTCP
                    End If
                    ' Connect returns at once. Status arrives in HandleConnectStatus, and
                    ' panel-initiated messages arrive in HandleUnsolicitedPackets.
                    HAC.Connection.Connect(AddressOf HandleConnectStatus, AddressOf HandleUnsolicitedPackets)

                End If
            End If
        Catch ex As Exception
            Throw New Exception("Connect: " & ex.Message)
        End Try

    End Sub
    Public Sub RequestSystemStatus()

        Dim r As New HAI_Shared.clsOL2MsgRequestSystemStatus(HAC.Connection)
        HAC.Connection.Send(r, AddressOf HandleRequestSystemStatus)

    End Sub

    Private Sub HandleRequestSystemStatus(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean)
        'Called by the handler registered by the .Connection.Send() in .RequestSystemStatus()
        Dim x As New clsOL2MsgSystemStatus(HAC.Connection, B)
        Me.panelTime = New Date(2000 + x.Year, x.Month, x.Day, x.Hour, x.Minute, x.Second)
        Me.panelDaylightSavings = x.DaylightSaving
        Me.systemTime = Now
        Util.Log("Panel time is: [" & Me.panelTime & "] " & Me.panelDaylightSavings, Util.LogType.LOG_TYPE_DEBUG)
    End Sub

    Public Sub AreaTester()

        Dim b() As Byte = Nothing
        Dim x As New HAI_Shared.clsOL2MsgStatus(HAC.Connection, b)
        For i As Integer = 0 To x.AreaCount - 1
            HAC.Areas.CopyStatus(x, i)
        Next i

    End Sub

    ''' <summary>
    ''' Sends one independent request per area, 1 to x; nothing here waits for the replies.
    ''' </summary>
    Public Sub GetAllAreas(ByVal x As Integer)
        'This example just uses the Areas.Count (assuming it's correct).
        '   A more robust (and readable) way is to use Do-Loop with .IsLast
        '   to determine the last occupied area. Read the helpfile for
        '   clsOL2MsgObjectProperties for more information.
        For i As Integer = 1 To x
            Me.getSingleArea(i)
        Next i

    End Sub

    ''' <summary>
    ''' The Integer from GetAllAreas is narrowed to UInt16 here, so an area number below 0 or above
    ''' 65535 raises OverflowException before any request is sent.
    ''' </summary>
    Public Sub getSingleArea(ByVal i As UInt16)

        'Send the request, which attaches a handler to be called when the message
        '   comes in. Code execution here subsequently returns to the caller,
        '   entering a waiting state. When the message is received (or times out),
        '   the attached handler "wakes up" and runs, since a message queue
        '   item has appeared in the protocol's input queue.
        Dim r As New HAI_Shared.clsOL2MsgRequestProperties(HAC.Connection)
        'The preset below is OL2 (implied by class), but does not hurt to specify in 
        '   case you copied code from OL1.
        r.ObjectType = enuObjectType.Area
        '   IndexNumber for OL2 can be 1 - 65535; use the one specified, not the 1 ... above.
        'Use the appropriate member of InputArray to send the index in OL1 connections.
        r.IndexNumber = i
        HAC.Connection.Send(r, AddressOf HandleGetSingleArea)

    End Sub

    ''' <summary>
    ''' Never assigns a return value, so it always returns False. Only OmniLink2 Properties replies
    ''' longer than three bytes are handled; anything else is ignored.
    ''' </summary>
    Private Function HandleGetSingleArea(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean) As Boolean
        'Handles the _PROPERTIES responses when the property returned was the ModeAlarms.
        If ((B.Length > 3) AndAlso (B(0) = enuOmniLinkMessageType.OmniLink2)) Then
            Select Case CType(B(2), enuOmniLink2MessageType)
                Case enuOmniLink2MessageType.Properties
                    Dim AP As New clsOL2MsgProperties(HAC.Connection, B)
                    HAC.Areas.CopyProperties(AP)

                    Dim area As clsArea
                    ' Read after CopyProperties, so the name and mode are the values just
                    ' received.
                    area = HAC.Areas(AP.ObjectNumber)

                    RaiseEvent GotSingleArea(AP.ObjectNumber, area.Name, area.AreaMode.ToString())

            End Select
        End If

    End Function

    Public Sub EnableNotifications()
        'Tell the controller to send us all status changes.
        Try

            Dim eah As clsOL2EnableNotifications = New clsOL2EnableNotifications(HAC.Connection, True)
            ' No reply handler is given, so the controller's answer to this request is not
            ' processed.
            HAC.Connection.Send(eah, CType(Nothing, HandleReceivedPacketDelegate))

        Catch ex As Exception
            Throw New Exception("EnableNotifications: " & ex.Message)
        End Try

    End Sub


    Private Sub Disconnect()
        'Again, control passes here immediately when calling .Connection.Disconnect().
        '   The process polls the system regularly and determines that the user
        '   wants to disconnect. It closes the socket, and notifies us via registered
        '   handlers (if any).
        If ((Not Me.HAC Is Nothing)) Then
            ' A call when already Offline does nothing.
            If (Me.HAC.Connection.ConnectionState <> enuOmniLinkConnectionState.Offline) Then
                'No need to shutdown here; .Disconnect() takes care of that internally.
                Me.HAC.Connection.Disconnect()
            End If
        End If
    End Sub
    Private Sub HandleConnectStatus(ByVal CS As enuOmniLinkCommStatus)

        Select Case CS

            Case enuOmniLinkCommStatus.NoReply
                'Controller didn't respond to our session request.
                Util.Log("CONNECTION STATUS: No Reply", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnrecognizedReply
                'Didn't like our reply to its session request response.
                Util.Log("CONNECTION STATUS: Unrecognized Reply", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnsupportedProtocol
                'TCP by itself probably. Or, conceivably, HLC found a
                '   WAN connection and is trying to force the use of
                '   encryption. USR no longer supports port sharing
                '   (HLC-rules-enabled redirection), so this shouldn't 
                '   happen.
                Util.Log("CONNECTION STATUS: Unsupported Protocol", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.ClientSessionTerminated
                'The connection is up and running, and the user wants
                '   to disconnect. (Or at least has called
                '   .Connection.Disconnected())
                Util.Log("CONNECTION STATUS: Client Session Terminated", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.ControllerSessionTerminated
                'Self explanatory.
                Util.Log("CONNECTION STATUS: Controller Session Terminated", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.CannotStartNewSession
                'Too many active connections. Compatible (2.2/2.3 or better)
                '   Omni-family controllers allow up to four independant
                '   connections (IP or Serial). Limit-1 HLC's allow two.
                '   Unlimited-HLC's allow up to eight.
                Util.Log("CONNECTION STATUS: Cannot Start New Session", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.LoginFailed
                'User or installer code is incorrect. Either supplied
                '   in an IP password message, or in the encryption
                '   key generated in the first (plaintext) exchange.
                Util.Log("CONNECTION STATUS: Login Failed", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnableToOpenSocket
                'Think 10035 (NOINITIALIZED) and 10044+ (SOCK_xxx, 
                '   FAMILY_xxx, etc. not supported)
                Util.Log("CONNECTION STATUS: Unable To Open Socket", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnableToConnect
                'Looks like it's pretty obvious when you look at enuErrors.
                Util.Log("CONNECTION STATUS: Unable To Connect", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.SocketClosed
                'Also a pretty obvious RFC-compliant socket error return.
                Util.Log("CONNECTION STATUS: Socket Closed", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnexpectedError
                'Exception thrown and not cached. Bug in code.
                Util.Log("CONNECTION STATUS: Unexpected Error", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.UnableToCreateSocket
                'Just like it says...
                Util.Log("CONNECTION STATUS: Unable To Create Socket", Util.LogType.LOG_TYPE_DEBUG)

            Case enuOmniLinkCommStatus.Retrying
                'Connection status will be DISCONNECTED (and .Connection.IsOnLine() = FALSE).
                Util.Log("CONNECTION STATUS: Retrying", Util.LogType.LOG_TYPE_DEBUG)

            ' enuErrors values share this Select with the comm status codes and are compared by
            ' number. FALSE here means the session came up, so the controller is identified next.
            Case enuErrors.FALSE
                'Again, pretty obvious.
                isConnected = True

                Util.Log("Panel Connected.", Util.LogType.LOG_TYPE_DEBUG)

                IdentifyController()

            Case enuErrors.CONNECTING
                'In the middle of attaching to an open socket (UDP in particular).
                Util.Log("CONNECTION STATUS: Connecting", Util.LogType.LOG_TYPE_DEBUG)

            Case enuErrors.DISCONNECTED   'NOTE: This is the same as MBUTTON.
                'A .Connection.Disconnect() command has been issued and the
                '   system is shutting down the process.
                Util.Log("CONNECTION STATUS: Disconnected", Util.LogType.LOG_TYPE_DEBUG)

            Case enuErrors.WSAEINTR

                Util.Log("CONNECTION STATUS: Interrupted Function Call", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEACCES
                'Probably happens on restricted shared-access cells. I can't
                '   actually test for this, however, so..
                Util.Log("CONNECTION STATUS: Permission Denied", Util.LogType.LOG_TYPE_DEBUG)

            Case enuErrors.WSAEFAULT
                'Can be this for invalid IP address.
                Util.Log("CONNECTION STATUS: Bad Address", Util.LogType.LOG_TYPE_DEBUG)

            Case enuErrors.WSAEINVAL
                'Might happen for genuine winsock IP problems.
                Util.Log("CONNECTION STATUS: Invalid Argument", Util.LogType.LOG_TYPE_DEBUG)

            Case enuErrors.WSAEMFILE
                Util.Log("CONNECTION STATUS: Too Many Open Files", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEWOULDBLOCK
                'Actually a lib "resource temporarily unavailable" (Hopefully
                '   available the next time we call it..)
                Util.Log("CONNECTION STATUS: Resource Temporarily Unavailable", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEINPROGRESS
                'This is actually a blocking call. Winsock version of #3.
                Util.Log("CONNECTION STATUS: Operation Now In Progress", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEALREADY
                'This is actually a blocking call. Winsock version of #3.
                Util.Log("CONNECTION STATUS: Operation Already In Progress", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENOTSOCK
                'Probably nothing will come of this, since I check the socket
                '   state before trying anything...
                Util.Log("CONNECTION STATUS: Socket Operation On Non Socket", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEDESTADDRREQ
                Util.Log("CONNECTION STATUS: Destination Address Required", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEMSGSIZE
                Util.Log("CONNECTION STATUS: Message Too Long", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEPROTOTYPE
                Util.Log("CONNECTION STATUS: Wrong Protocol Type", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENOPROTOOPT
                Util.Log("CONNECTION STATUS: Bad Protocol Option", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEPROTONOSUPPORT
                Util.Log("CONNECTION STATUS: Protocol Not Supported", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAESOCKTNOSUPPORT
                Util.Log("CONNECTION STATUS: Socket Type Not Supported", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEOPNOTSUPP
                Util.Log("CONNECTION STATUS: Operation Not Supported", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEPFNOSUPPORT
                Util.Log("CONNECTION STATUS: Protocol Family Not Supported", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEAFNOSUPPORT
                Util.Log("CONNECTION STATUS: Address Family Not Supported", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEADDRINUSE
                Util.Log("CONNECTION STATUS: Address In Use", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEADDRNOTAVAIL
                Util.Log("CONNECTION STATUS: Address Not Available", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENETDOWN
                Util.Log("CONNECTION STATUS: Network Is Down", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENETUNREACH
                Util.Log("CONNECTION STATUS: Network Is Unreachable", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENETRESET
                Util.Log("CONNECTION STATUS: Network Reset", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAECONNABORTED
                Util.Log("CONNECTION STATUS: Connection Aborted", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAECONNRESET
                Util.Log("CONNECTION STATUS: Connection Reset By Peer", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENOBUFS
                Util.Log("CONNECTION STATUS: No Buffer Space Available", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEISCONN
                Util.Log("CONNECTION STATUS: Already Connected", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAENOTCONN
                Util.Log("CONNECTION STATUS: Not Connected", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAESHUTDOWN
                Util.Log("CONNECTION STATUS: Cannot Send After Shutdown", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAETIMEDOUT
                Util.Log("CONNECTION STATUS: Connection Timed Out", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAECONNREFUSED
                Util.Log("CONNECTION STATUS: Connection Refused", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEHOSTDOWN
                Util.Log("CONNECTION STATUS: Host Is Down", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEHOSTUNREACH
                Util.Log("CONNECTION STATUS: Host Unreachable", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEPROCLIM
                Util.Log("CONNECTION STATUS: Too Many Processes", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSASYSNOTREADY
                Util.Log("CONNECTION STATUS: Network Subsystem Is Unavailable", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAVERNOTSUPPORTED
                Util.Log("CONNECTION STATUS: Unsupported Version", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSANOTINITIALISED
                Util.Log("CONNECTION STATUS: Not Initialized", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAEDISCON
                Util.Log("CONNECTION STATUS: Shutdown In Progress", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSA_E_CLASS_TYPE_NOT_FOUND
                Util.Log("CONNECTION STATUS: Class Type Not Found", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSAHOST_NOT_FOUND
                Util.Log("CONNECTION STATUS: Host Not Found", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSATRY_AGAIN
                Util.Log("CONNECTION STATUS: Host Not Found Try Again", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSANO_RECOVERY
                Util.Log("CONNECTION STATUS: Non Recoverable Error", Util.LogType.LOG_TYPE_DEBUG)
            Case enuErrors.WSANO_DATA
                Util.Log("CONNECTION STATUS: No Data Of Requested Type", Util.LogType.LOG_TYPE_DEBUG)
            ' Any status not listed is ignored apart from the offline check below.
            Case Else

        End Select

        ' Runs after every status, so any status that leaves the connection Offline, including
        ' ones ignored above, marks the plugin off line.
        If Me.HAC Is Nothing OrElse _
          Me.HAC.Connection.ConnectionState = enuOmniLinkConnectionState.Offline Then
            SetOnLineStatus(False)
        End If
    End Sub

    'Handles HAI Keypad/Panel Initiated Commands.
    Private Function HandleUnsolicitedPackets(ByVal B() As Byte) As Boolean

        ' B(0) holds the message family and B(2) the OmniLink2 message type; buffers of three
        ' bytes or fewer are skipped.
        If ((B.Length > 3) AndAlso (B(0) = enuOmniLinkMessageType.OmniLink2)) Then

            Util.Log("UNSOLICITED: " & CType(B(2), enuOmniLink2MessageType).ToString(), Util.LogType.LOG_TYPE_DEBUG)

            Select Case CType(B(2) And &HFF, enuOmniLink2MessageType)

                ' These cases have empty bodies, and Visual Basic Select Case never falls through.
                ' Every message type listed down to AudioZones is received and dropped; only
                ' ExtendedStatus is acted on.
                Case enuOmniLink2MessageType.ZoneStatusChange
                Case enuOmniLink2MessageType.AreaStatusChange
                Case enuOmniLink2MessageType.UnitStatusChange
                Case enuOmniLink2MessageType.SystemStatusChange
                Case enuOmniLink2MessageType.AudioStatusChange
                Case enuOmniLink2MessageType.ButtonStatusChange
                Case enuOmniLink2MessageType.SecurityCodeAccepted
                Case enuOmniLink2MessageType.SecurityCodeRejected
                Case enuOmniLink2MessageType.temperaturesReply
                Case enuOmniLink2MessageType.Properties
                Case enuOmniLink2MessageType.Acknowledge
                Case enuOmniLink2MessageType.Control
                Case enuOmniLink2MessageType.Status
                Case enuOmniLink2MessageType.zoneNames
                Case enuOmniLink2MessageType.areaNames
                Case enuOmniLink2MessageType.unitNames
                Case enuOmniLink2MessageType.buttonNames
                Case enuOmniLink2MessageType.thermostatNames
                Case enuOmniLink2MessageType.audioZoneNames
                Case enuOmniLink2MessageType.AudioSourceNames
                Case enuOmniLink2MessageType.Macros
                Case enuOmniLink2MessageType.AlarmTriggers
                Case enuOmniLink2MessageType.Users
                Case enuOmniLink2MessageType.normalUserNames
                Case enuOmniLink2MessageType.systemInformation
                Case enuOmniLink2MessageType.SystemFeatures
                Case enuOmniLink2MessageType.Keypads
                Case enuOmniLink2MessageType.eventLogs
                Case enuOmniLink2MessageType.Thermostats
                Case enuOmniLink2MessageType.thermostatSetback '   Note: Case is Control Type.
                Case enuOmniLink2MessageType.temperatureStrings
                Case enuOmniLink2MessageType.Outdoor
                Case enuOmniLink2MessageType.AudioSources
                Case enuOmniLink2MessageType.AudioZones
                Case enuOmniLink2MessageType.ExtendedStatus
                    Dim x As New HAI_Shared.clsOL2MsgExtendedStatus(HAC.Connection, B)
                    Select Case x.ObjectType
                        Case enuObjectType.Zone
                            Dim zsc As Byte = x.ZoneStatusCount()

                            Util.Log("-->Unsolicited: zsc=" & zsc, Util.LogType.LOG_TYPE_DEBUG)

                            Dim z As clsZone
                            ' With zsc = 0 the upper bound is -1 and the loop body never runs.
                            For i As Integer = 0 To (zsc - 1) Step 1
                                HAC.Zones.CopyExtendedStatus(x, i)
                                z = HAC.Zones(x.ObjectNumber(i))

                                Try
                                    Util.Log("-->Unsolicited: getting zone object number [" & x.ObjectNumber(i) & "]  zone=[" & z.Number & "]", Util.LogType.LOG_TYPE_DEBUG)

                                    Dim zoneC As Classes.Zone
                                    ' colZones holds no entry for a zone left out of the config
                                    ' read because it was unnamed; such a zone is passed over.
                                    zoneC = Main.colZones.Item(z.Number)
                                    If zoneC Is Nothing Then Continue For

                                    ' The previous status is kept before overwriting, so handlers
                                    ' of GotZoneStatusChange can compare old and new.
                                    zoneC.lastStatus = zoneC.status
                                    zoneC.lastStatusText = zoneC.statusText

                                    zoneC.statusText = z.StatusText()
                                    zoneC.status = z.Status
                                    ' The flag is only ever set in this class; clearing it is left
                                    ' to whoever reads it.
                                    zoneC.zoneChanged = True
                                    zoneC.statusLastChangeDate = Now

                                    Util.Log("-->Unsolicited: updating zone collection...", Util.LogType.LOG_TYPE_DEBUG)

                                    SyncLock Main.colZones
                                        Main.colZones.Remove(z.Number)
                                        Main.colZones.Add(z.Number, zoneC)
                                    End SyncLock

                                    Util.Log("-->Unsolicited: raising event for zone " & z.Number, Util.LogType.LOG_TYPE_DEBUG)

                                    'Raise the status change event.
                                    RaiseEvent GotZoneStatusChange(z.Number)

                                Catch ex As Exception
                                    Util.Log("-->Unsolicited Exception: " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
                                    Throw New Exception("Zone Extended Status [" & z.Number & "]: " & ex.Message)
                                End Try

                            Next i

                        Case enuObjectType.Area
                            For i As Integer = 0 To x.AreaStatusCount() - 1
                                HAC.Areas.CopyExtendedStatus(x, i)
                            Next i
                            Util.Log("Area change event raised...", Util.LogType.LOG_TYPE_DEBUG)

                            ' Events go out for areas 1 through 8 on every area message, whichever
                            ' area actually changed. Handlers of GotAreaSecurityStatusChange
                            ' therefore see repeats with unchanged modes.
                            Dim a As clsArea
                            'Raise the status change events.
                            a = HAC.Areas.Item(1)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(2)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(3)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(4)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(5)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(6)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(7)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)

                            a = HAC.Areas.Item(8)

                            'Raise the status change event.
                            RaiseEvent GotAreaSecurityStatusChange(a.Number, a.Name, a.AreaMode.ToString)
                        Case enuObjectType.Unit
                        Case enuObjectType.Button
                        Case enuObjectType.ButtonLED
                        Case enuObjectType.Thermostat
                        Case enuObjectType.Message
                        Case enuObjectType.Alarm
                        Case enuObjectType.AudioZone
                        Case enuObjectType.DupAudioZone
                        Case enuObjectType.AudioSource
                        Case enuObjectType.DupAudioSource
                        Case enuObjectType.UnKnown
                    End Select
            End Select

        End If

        ' Always reports the packet as handled, including the types ignored above.
        Return (True)

    End Function

    Private Sub IdentifyController()
        'Call this from User1(prior), the Connect button(now, 11/14/03), or when the connection status changes
        '   to 100 (UNKNOWN) or 200 (FALSE).
        Util.Log("Identifying Controller...", Util.LogType.LOG_TYPE_DEBUG)
        'Identify the panel.
        If ((Not HAC Is Nothing) AndAlso _
          ((HAC.Connection.ConnectionState = enuOmniLinkConnectionState.Online) OrElse (HAC.Connection.ConnectionState = enuOmniLinkConnectionState.Connected))) Then
            'If we don't check for state before sending a properties request, we run the risk
            '   of getting numerous redundant properties messages (and therefore responses).
            If (HAC.Connection.ConnectionProtocol = enuOmniLinkProtocol.OmniLink1) Then
                ' The request class must match the connection protocol, OmniLink1 or OmniLink2, or
                ' the controller will not recognise it.
                HAC.Connection.Send(New clsOLMsgRequestSystemInformation(HAC.Connection), AddressOf HandleIdentifyController)
            Else
                HAC.Connection.Send(New clsOL2MsgRequestSystemInformation(HAC.Connection), AddressOf HandleIdentifyController)
            End If
        Else
            Util.Log("ERROR: Not On Line.", Util.LogType.LOG_TYPE_DEBUG)
        End If


    End Sub
    ''' <summary>
    ''' On a model match GotControllerInfo is raised with the controller's model and version
    ''' and the handler returns; otherwise the connection is dropped and GotControllerInfo is
    ''' still raised at the end with what HAC holds.
    ''' </summary>
    Private Sub HandleIdentifyController(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean)
        'Handles the response from our code in the previous Sub. How we respond to
        '   the result is a matter of our own problem solving code. Your system may differ.
        If (HAC.Connection.ConnectionProtocol = enuOmniLinkProtocol.OmniLink1) Then
            If ((B.Length > 3) AndAlso (B(2) = enuOmniLinkMessageType.SystemInformation)) Then
                Dim SI As New clsOLMsgSystemInformation(HAC.Connection, B)
                If (HAC.Model = SI.ModelNumber) Then
                    HAC.CopySystemInformation(SI)
                    Util.Log("CONTROLLER IS: " & HAC.GetModelText() & " (" & HAC.GetVersionText() & ")", Util.LogType.LOG_TYPE_DEBUG)
                    SetOnLineStatus(True)
                    RaiseEvent GotControllerInfo(HAC.GetModelText(), HAC.GetVersionText())
                    Return
                End If
            End If
            'Perform error checking.
            HAC.Connection.Disconnect()
        Else
            If ((B.Length > 3) AndAlso (B(2) = enuOmniLink2MessageType.SystemInformation)) Then
                Dim SI As New clsOL2MsgSystemInformation(HAC.Connection, B)
                If (HAC.Model = SI.ModelNumber) Then
                    HAC.CopySystemInformation(SI)
                    Util.Log("CONTROLLER IS: " & HAC.GetModelText() & " (" & HAC.GetVersionText() & ")", Util.LogType.LOG_TYPE_DEBUG)
                    SetOnLineStatus(True)
                    RaiseEvent GotControllerInfo(HAC.GetModelText(), HAC.GetVersionText())
                    Return
                End If
            End If
            'Perform error checking.
            HAC.Connection.Disconnect()
        End If

        RaiseEvent GotControllerInfo(HAC.GetModelText(), HAC.GetVersionText())

    End Sub

    Private Sub btnRetrieveSetup1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub btnSendCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Public Sub ArmAway(ByVal area As Integer)
        Util.Log("ArmAway: " & area, Util.LogType.LOG_TYPE_DEBUG)
        ' The area number goes to the panel unchecked. Every arm and disarm mode below uses the
        ' same call shape with only the command changed.
        HAC.SendCommand(enuUnitCommand.ArmToAway, 1, area)
    End Sub

    Public Sub Disarm(ByVal area As Integer)
        Util.Log("Disarm: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.DisarmToOff, 1, area)
    End Sub

    Public Sub ArmDay(ByVal area As Integer)
        Util.Log("ArmDay: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.ArmToDay, 1, area)
    End Sub

    Public Sub ArmNight(ByVal area As Integer)
        Util.Log("ArmNight: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.ArmToNight, 1, area)
    End Sub

    Public Sub ArmVacation(ByVal area As Integer)
        Util.Log("ArmVacation: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.ArmToVacation, 1, area)
    End Sub

    Public Sub ArmDayInstant(ByVal area As Integer)
        Util.Log("ArmDayInstant: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.ArmToDayInstant, 1, area)
    End Sub

    Public Sub ArmNightDelayed(ByVal area As Integer)
        Util.Log("ArmNightDelayed: " & area, Util.LogType.LOG_TYPE_DEBUG)
        HAC.SendCommand(enuUnitCommand.ArmToNightDelayed, 1, area)
    End Sub

    Public Function ValidateUserCode(ByVal code As String) As Boolean

        Dim isValid As Boolean = False

        'Instantiate the message class, and perform the request on the member of the CodeBuffer array.
        Dim r As New HAI_Shared.clsOL2MsgRequestValidateCode(HAC.Connection)
        'Where we are in the buffer in OL2 is irrelevant; so we removed that property from 
        '   the code.
        'Use the class prop only for the Area prop in OL2.
        r.Area = 1
        'CodeBuffer now consists of the actual digits. We have the array pre-sized in code but
        '   you can just as easily .Redim() and add % digit %-type expressions.
        'See the properties for each versio,n for specifics.
        r.Digit1 = 1
        r.Digit2 = 1
        r.Digit3 = 1
        r.Digit4 = 1

        'Send the request, which attaches a handler to be called when the message
        '   comes in. Code execution here subsequently returns to the caller,
        '   entering a waiting state. When the message is received (or times out),
        '   the attached handler "wakes up" and runs, since a message queue
        '   item has appeared in the protocol's input queue.
        HAC.Connection.Send(r, AddressOf handleValidateUserCode)

        Return (isValid)

    End Function

    ''' <summary>
    ''' AddressOf can bind this parameterless Sub to the Send handler because Visual Basic relaxed
    ''' delegate conversion drops the unused arguments.
    ''' </summary>
    Public Sub handleValidateUserCode()

        'a blank method that seems to be needed (but probably should not be for HAI_Shared )

    End Sub

    ''' <summary>
    ''' Declared without a return type and never assigns one, so it returns Nothing as Object. The
    ''' outcome is seen only through the Send callback.
    ''' </summary>
    Public Function SetPanelClock()
        Dim panelNewTime As Date

        Dim serverTime As Date = Now()
        Dim serverTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim serverTimeUTC As Date = System.DateTime.UtcNow

        Util.Log("-->Server time is: [" & serverTime & "]", Util.LogType.LOG_TYPE_DEBUG)

        Util.Log("-->Server timezone is: [" & serverTimeZone.GetUtcOffset(serverTime).ToString & "]", Util.LogType.LOG_TYPE_DEBUG)
        Util.Log("-->Server daylight savings is: [" & serverTimeZone.IsDaylightSavingTime(serverTime) & "]", Util.LogType.LOG_TYPE_DEBUG)
        Util.Log("-->Panel  timezone/daylight savings is: [" & HAC.TimeZone & "] " & Me.panelDaylightSavings, Util.LogType.LOG_TYPE_DEBUG)
        Util.Log("-->UTC date is: [" & serverTimeUTC & "]", Util.LogType.LOG_TYPE_DEBUG)

        ' Panel time is UTC shifted back by HAC.TimeZone hours. With UTC at 18:00 and HAC.TimeZone
        ' of 5, the panel is set to 13:00. The server's own zone and daylight state above are
        ' logged only and do not enter the calculation.
        panelNewTime = DateAdd(DateInterval.Hour, (-1 * HAC.TimeZone), serverTimeUTC)
        Util.Log("-->Calculated new time for panel: [" & panelNewTime & "]", Util.LogType.LOG_TYPE_DEBUG)

        Try

            Dim st As New clsOL2MsgSetTime(HAC.Connection)


            ' Only the last two digits of the year are sent.
            st.Year = CInt(panelNewTime.ToString("yy"))
            st.Month = panelNewTime.Month()
            st.Day = panelNewTime.Day
            ' Uses .NET numbering, with Sunday = 0 through Saturday = 6.
            st.DayOfWeek = CByte(panelNewTime.DayOfWeek())
            ' No seconds are sent, so the panel clock is set to the minute.
            st.Hour = panelNewTime.Hour()
            st.Minute = panelNewTime.Minute()
            ' The daylight flag comes from panelDaylightSavings, which is 0 unless set elsewhere,
            ' not from the server's daylight state.
            st.DaylightSaving = Me.panelDaylightSavings

            Util.Log("-->Sending...", Util.LogType.LOG_TYPE_DEBUG)

            HAC.Connection.Send(st, AddressOf SetPanelClockDelegate)
        Catch ex As Exception
            Util.Log("SetPanelClock: " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
        End Try

    End Function

    Public Sub SetPanelClockDelegate(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean)

        Util.Log("-->Panel clock set.", Util.LogType.LOG_TYPE_DEBUG)
    End Sub

    ''' <summary>
    ''' Input is matched in lower case. A null s throws, and an unknown key returns Nothing.
    ''' </summary>
    Public Function GetAlarmModeText(ByVal s As String) As String

        Dim alarmModeText As String

        Select Case (s.ToLower())
            Case "off"
                alarmModeText = "Disarm"
            Case "day"
                alarmModeText = "Day"
            Case "night"
                alarmModeText = "Arm Night"
            Case "away"
                alarmModeText = "Arm Away"
            Case "vacation"
                alarmModeText = "Arm Vacation"
            Case "dayinst"
                alarmModeText = "Arm Day Instant"
            Case "nightdly"
                alarmModeText = "Arm Night Delayed"
        End Select

        Return (alarmModeText)

    End Function

    ''' <summary>
    ''' Returns 0 for an unknown key. The values 1 to 7 are the same numbers used by
    ''' GetAlarmCommandText and GetAlarmCommandList.
    ''' </summary>
    Public Function GetAlarmMode(ByVal s As String) As Integer

        Dim alarmMode As Integer
        Select Case (s.ToLower())
            Case "off"
                alarmMode = 1
            Case "day"
                alarmMode = 2
            Case "night"
                alarmMode = 3
            Case "away"
                alarmMode = 4
            Case "vacation"
                alarmMode = 5
            Case "dayinst"
                alarmMode = 6
            Case "nightdly"
                alarmMode = 7
        End Select

        Return (alarmMode)
    End Function
    Public Function GetAlarmCommandText(ByVal i As Integer) As String
        Select Case i
            Case 1
                Return "Disarm"
            Case 2
                Return "Arm Day"
            Case 3
                Return "Arm Night"
            Case 4
                Return "Arm Away"
            Case 5
                Return "Arm Vacation"
            Case 6
                Return "Arm Day Instant"
            Case 7
                Return "Arm Night Delayed"
        End Select
        ' Any number outside 1 to 7 yields Nothing.
        Return Nothing
    End Function

    Public Function GetAlarmCommandList() As List(Of String)
        Dim modes As List(Of String) = New List(Of String)
        ' Each entry has the form "number,label", e.g. "4,Arm Away"; the numbers match
        ' GetAlarmMode.
        modes.Add(1 & ",Disarm")
        modes.Add(2 & ",Arm Day")
        modes.Add(3 & ",Arm Night")
        modes.Add(4 & ",Arm Away")
        modes.Add(5 & ",Arm Vacation")
        modes.Add(6 & ",Arm Day Instant")
        modes.Add(7 & ",Arm Night Delayed")
        Return modes

    End Function

    Private Sub SetOnLineStatus(ByVal OnLine As Boolean)

        'This is called after a connection is established, and after the connection is lost.
        'The IsOnline collection object in the HAC is the better way to handle this
        '   in your code. This shows how to set and retrieve HomeVision units.
        'A timeout may not be the error you think it is: it may be due to an incompatible
        '   firmware version that causes the system not to respond to the request.

        If (OnLine) Then

            'Retrieve the unit configuration (OL2 only) and set the id prop appropriately.
            'Loop ALL indexes (1 - 255) looking for units.
            '   If you want to speed up the somewhat-long-winded zone, area, and unit
            '   retrieval process, you can keep or setup a properites INI file to
            '   feed these configuration items into the application before initializing.
            '   See the .ReadConfig of each of the following:
            '       HAC.Units.ReadConfig
            '       HAC.Areas.ReadConfig
            '       HAC.Zones.ReadConfig
            'See also my ArmAway sub that checks for area 1 armAway mode.
            For i As Integer = 1 To HAC.Units.Count
                'Retrieve the name and the status of the unit if present, and set values
                '   for the on-click events and any pictures you might want to display.
                'If the unit isn't present (HAC.Units.IsPresent(i) = False) then you
                '   can always request their status but the controller will respond with
                '   an error (the library's error handler will be called in this case).

            Next i
        Else
            'Possible alerting and handler removal code here.
            'NOTE: Remember, as with the code above, the connection handler will
            '   make this change automatically and you need not check here.
        End If

        Return

    End Sub

    ''' <summary>
    ''' Called only when the INI file is missing at construction, so existing settings are never
    ''' overwritten by these defaults.
    ''' </summary>
    Private Sub CreateNewINIFile()

        Util.hs.SaveINISetting("config", "hai_interface", "", INIFILE)
        Util.hs.SaveINISetting("config", "hai_address", "", INIFILE)
        Util.hs.SaveINISetting("config", "hai_port", "4369", INIFILE)
        Util.hs.SaveINISetting("config", "hai_key1", "", INIFILE)
        Util.hs.SaveINISetting("config", "hai_key2", "", INIFILE)
        ' "TCP" matches the branch Connect takes for any protocol value other than "UDP".
        Util.hs.SaveINISetting("config", "hai_protocol", "TCP", INIFILE)
        Util.hs.SaveINISetting("config", "useMySQL", "False", INIFILE)

        Util.hs.SaveINISetting("config", "useTimeSynch", "False", INIFILE)

        Util.hs.SaveINISetting("config", "mysql_dbName", "hai", INIFILE)
        Util.hs.SaveINISetting("config", "mysql_dbHost", "127.0.0.1", INIFILE)
        Util.hs.SaveINISetting("config", "mysql_dbPort", "3306", INIFILE)
        Util.hs.SaveINISetting("config", "mysql_dbUser", "hai", INIFILE)
        Util.hs.SaveINISetting("config", "mysql_dbPass", "hai", INIFILE)
        Util.hs.SaveINISetting("config", "mysql_dbRoot", Crypto.Encrypt("root", "CHANGE_ME_HASH_KEY"), INIFILE)

        Util.hs.SaveINISetting("config", "consoleOutput", "True", INIFILE)
        Util.hs.SaveINISetting("config", "hai_commandWait", "3000", INIFILE)
        Util.hs.SaveINISetting("config", "debugFile", "Logs/HAI.log", INIFILE)
        Util.hs.SaveINISetting("config", "aboutURL", "About.htm", INIFILE)
        Util.hs.SaveINISetting("config", "logToHomeseer", "True", INIFILE)
        Util.hs.SaveINISetting("config", "imageFileLocation", "images/HAI/", INIFILE)

        Util.hs.SaveINISetting("config", "logmode", "DEBUG", INIFILE)
        Util.hs.SaveINISetting("config", "supportLink", "http://board.homeseer.com", INIFILE)
        Util.hs.SaveINISetting("config", "databaseLocation", "Data\HAI\HAI.db", INIFILE)

    End Sub

End Class
