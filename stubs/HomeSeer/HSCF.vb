' Stand-in for HSCF, the library that links an HS3 plug-in program to HomeSeer over TCP. Here the link
' is in-process: the first client that connects to an address and port brings up a stand-in HomeSeer
' (HomeSeerHost) in this process, which serves its web pages with HttpListener on that address and port;
' further clients to the same address and port share it. ServiceProxy is that HomeSeer itself.
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSCF.Communication.Scs.Communication
    Public Enum CommunicationStates
        Disconnected = 0
        Connected = 1
    End Enum
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
    ''' <summary>Where HomeSeer is: address and port.</summary>
    Public Class ScsTcpEndPoint
        Friend ReadOnly Address As String
        Friend ReadOnly Port As Integer

        Public Sub New(ipAddress As String, port As Integer)
            Me.Address = ipAddress
            Me.Port = port
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Service
    ''' <summary>The base of an object HomeSeer calls through the link (the plug-in's HSPI).</summary>
    Public Class ScsService
    End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Client

    ''' <summary>What HomeSeer calls on a client when it ends the link.</summary>
    Friend Interface IHostClient
        Sub Dropped()
    End Interface

    Public NotInheritable Class ScsServiceClientBuilder
        Private Sub New()
        End Sub

        ''' <summary>A client for HomeSeer at endPoint, handing it clientObject (the plug-in).</summary>
        Public Shared Function CreateClient(Of T As Class)(endPoint As ScsTcpEndPoint, clientObject As Object) As ScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    ''' <summary>
    ''' A link to HomeSeer. ServiceProxy is Nothing until Connect. The state turns Disconnected on
    ''' Disconnect or when HomeSeer shuts down (POST /shutdown); HomeSeer stops when its last client leaves.
    ''' </summary>
    Public Class ScsServiceClient(Of T As Class)
        Implements IHostClient

        Private ReadOnly endPoint As ScsTcpEndPoint
        Private ReadOnly clientObject As Object
        Private host As HomeSeerAPI.HomeSeerHost
        Private state As CommunicationStates = CommunicationStates.Disconnected

        Friend Sub New(endPoint As ScsTcpEndPoint, clientObject As Object)
            Me.endPoint = endPoint
            Me.clientObject = clientObject
        End Sub

        ''' <summary>Joins HomeSeer at the end point, bringing it up when it isn't there yet.</summary>
        Public Sub Connect()
            SyncLock Me
                If state = CommunicationStates.Connected Then Return
                host = HomeSeerAPI.HomeSeerHost.Attach(endPoint.Address, endPoint.Port, clientObject, Me)
                state = CommunicationStates.Connected
            End SyncLock
        End Sub

        Public Sub Disconnect()
            Dim h As HomeSeerAPI.HomeSeerHost
            SyncLock Me
                If state <> CommunicationStates.Connected Then Return
                state = CommunicationStates.Disconnected
                h = host
            End SyncLock
            h.Detach(Me)
        End Sub

        Public ReadOnly Property CommunicationState As CommunicationStates
            Get
                Return state
            End Get
        End Property

        ''' <summary>HomeSeer, as T (IHSApplication or IAppCallbackAPI).</summary>
        Public ReadOnly Property ServiceProxy As T
            Get
                Return TryCast(CObj(host), T)
            End Get
        End Property

        Friend Sub Dropped() Implements IHostClient.Dropped
            SyncLock Me
                state = CommunicationStates.Disconnected
            End SyncLock
        End Sub
    End Class

End Namespace
