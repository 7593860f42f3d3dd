' Stands in for the enumerations of HAI's panel library (HAI_Shared): only the members the plug-in names,
' plus the few message types the stand-in link needs. The numbers are this replacement's own.

Public Enum enuOmniLinkMessageType
    SystemInformation = 1
    OmniLink2 = 2
End Enum

Public Enum enuOmniLinkProtocol
    OmniLink1 = 1
    OmniLink2 = 2
End Enum

Public Enum enuOmniLinkConnectionType
    PreferTCP = 0
    ' Uses the same loopback TCP link as PreferTCP.
    UDP1024 = 1
End Enum

Public Enum enuOmniLinkConnectionState
    Offline = 0
    Connecting = 1
    ' The socket is open and the controller key is sent; the panel has not accepted it yet.
    Connected = 2
    Online = 3
End Enum

' Reported through the status handler, together with enuErrors values (compared by number).
Public Enum enuOmniLinkCommStatus
    NoReply = 1
    UnrecognizedReply = 2
    UnsupportedProtocol = 3
    ClientSessionTerminated = 4
    ControllerSessionTerminated = 5
    CannotStartNewSession = 6
    LoginFailed = 7
    UnableToOpenSocket = 8
    UnableToConnect = 9
    SocketClosed = 10
    UnexpectedError = 11
    UnableToCreateSocket = 12
    Retrying = 13
End Enum

' Also passed to the status handler: FALSE when a session is up, the Winsock numbers for socket errors.
Public Enum enuErrors
    UNKNOWN = 100
    [FALSE] = 200
    CONNECTING = 300
    DISCONNECTED = 400
    WSAEINTR = 10004
    WSAEACCES = 10013
    WSAEFAULT = 10014
    WSAEINVAL = 10022
    WSAEMFILE = 10024
    WSAEWOULDBLOCK = 10035
    WSAEINPROGRESS = 10036
    WSAEALREADY = 10037
    WSAENOTSOCK = 10038
    WSAEDESTADDRREQ = 10039
    WSAEMSGSIZE = 10040
    WSAEPROTOTYPE = 10041
    WSAENOPROTOOPT = 10042
    WSAEPROTONOSUPPORT = 10043
    WSAESOCKTNOSUPPORT = 10044
    WSAEOPNOTSUPP = 10045
    WSAEPFNOSUPPORT = 10046
    WSAEAFNOSUPPORT = 10047
    WSAEADDRINUSE = 10048
    WSAEADDRNOTAVAIL = 10049
    WSAENETDOWN = 10050
    WSAENETUNREACH = 10051
    WSAENETRESET = 10052
    WSAECONNABORTED = 10053
    WSAECONNRESET = 10054
    WSAENOBUFS = 10055
    WSAEISCONN = 10056
    WSAENOTCONN = 10057
    WSAESHUTDOWN = 10058
    WSAETIMEDOUT = 10060
    WSAECONNREFUSED = 10061
    WSAEHOSTDOWN = 10064
    WSAEHOSTUNREACH = 10065
    WSAEPROCLIM = 10067
    WSASYSNOTREADY = 10091
    WSAVERNOTSUPPORTED = 10092
    WSANOTINITIALISED = 10093
    WSAEDISCON = 10101
    WSA_E_CLASS_TYPE_NOT_FOUND = 10109
    WSAHOST_NOT_FOUND = 11001
    WSATRY_AGAIN = 11002
    WSANO_RECOVERY = 11003
    WSANO_DATA = 11004
End Enum

' Byte [2] of a message. The layouts are in Wire.vb.
Public Enum enuOmniLink2MessageType
    ' Sent by the library and answered by the panel.
    Login = 1
    RequestSystemInformation = 2
    RequestSystemStatus = 3
    RequestProperties = 4
    RequestExtendedStatus = 5
    Command = 6
    EnableNotifications = 7
    SetTime = 8
    RequestValidateCode = 9
    ' Sent by the panel.
    LoginAccepted = 20
    LoginRefused = 21
    Acknowledge = 22
    NegativeAcknowledge = 23
    EndOfData = 24
    SystemInformation = 25
    SystemStatus = 26
    Properties = 27
    ExtendedStatus = 28
    Status = 29
    ' Named by the plug-in only.
    ZoneStatusChange = 40
    AreaStatusChange
    UnitStatusChange
    SystemStatusChange
    AudioStatusChange
    ButtonStatusChange
    SecurityCodeAccepted
    SecurityCodeRejected
    TemperaturesReply
    Control
    ZoneNames
    AreaNames
    UnitNames
    ButtonNames
    ThermostatNames
    AudioZoneNames
    AudioSourceNames
    Macros
    AlarmTriggers
    Users
    NormalUserNames
    SystemFeatures
    Keypads
    EventLogs
    Thermostats
    ThermostatSetback
    TemperatureStrings
    Outdoor
    AudioSources
    AudioZones
End Enum

Public Enum enuObjectType
    UnKnown = 0
    Zone = 1
    Area = 2
    Unit = 3
    Button = 4
    ButtonLED = 5
    Thermostat = 6
    Message = 7
    Alarm = 8
    AudioZone = 9
    DupAudioZone = 10
    AudioSource = 11
    DupAudioSource = 12
End Enum

' An area's security mode (HAI_v2 reads the names through ToString).
Public Enum enuSecurityMode
    Off = 0
    Day = 1
    Night = 2
    Away = 3
    Vacation = 4
    DayInst = 5
    NightDly = 6
End Enum

Public Enum enuUnitCommand
    DisarmToOff = 1
    ArmToDay = 2
    ArmToNight = 3
    ArmToAway = 4
    ArmToVacation = 5
    ArmToDayInstant = 6
    ArmToNightDelayed = 7
End Enum

Public Enum enuZoneType
    EntryExit = 0
    Perimeter = 1
    NightInterior = 2
    AwayInterior = 3
    Keyswitch = 4
    Fire = 5
    Water = 6
    Auxiliary = 7
End Enum
