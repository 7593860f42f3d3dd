' Stands in for the connection of HAI's panel library (HAI_Shared): the link to the panel.
' The link is one loopback TCP connection to NetworkAddress:NetworkPort. The UDP choice
' (enuOmniLinkConnectionType.UDP1024) uses the same TCP link; only one protocol, OmniLink2, is spoken.
' Message and frame layouts are in Wire.vb. Handlers run on the link's reader thread; an exception a handler throws
' is printed on the console and the link goes on.

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Public Delegate Sub HandleReceivedPacketDelegate(ByVal M As clsOmniLinkMessageQueueItem, ByVal B() As Byte, ByVal Timeout As Boolean)
Public Delegate Sub HandleConnectStatusDelegate(ByVal CS As enuOmniLinkCommStatus)
Public Delegate Function HandleUnsolicitedPacketsDelegate(ByVal B() As Byte) As Boolean

' A request sent and the handler its reply goes to.
Public Class clsOmniLinkMessageQueueItem
    Friend ReadOnly Message As clsOmniLinkMessage
    Friend ReadOnly Handler As HandleReceivedPacketDelegate
    Friend Sub New(ByVal Message As clsOmniLinkMessage, ByVal Handler As HandleReceivedPacketDelegate)
        Me.Message = Message
        Me.Handler = Handler
    End Sub
End Class

Public Class clsOmniLinkConnection

    Public NetworkAddress As String = ""
    Public NetworkPort As Integer
    Public ControllerKey() As Byte = {}
    Public ConnectionType As enuOmniLinkConnectionType = enuOmniLinkConnectionType.PreferTCP

    Private ReadOnly HAC As clsHAC
    Private State As enuOmniLinkConnectionState = enuOmniLinkConnectionState.Offline
    Private Client As TcpClient
    Private Link As Stream
    Private Closing As Boolean
    Private StatusHandler As HandleConnectStatusDelegate
    Private UnsolicitedHandler As HandleUnsolicitedPacketsDelegate
    Private ReadOnly Pending As New Dictionary(Of Integer, clsOmniLinkMessageQueueItem)
    Private LastSequence As Integer

    Friend Sub New(ByVal HAC As clsHAC)
        Me.HAC = HAC
    End Sub

    Public ReadOnly Property ConnectionState As enuOmniLinkConnectionState
        Get
            Return State
        End Get
    End Property

    Public ReadOnly Property ConnectionProtocol As enuOmniLinkProtocol
        Get
            Return enuOmniLinkProtocol.OmniLink2
        End Get
    End Property

    ' Returns at once; a thread connects, logs in with ControllerKey and then reads the link.
    Public Sub Connect(ByVal StatusHandler As HandleConnectStatusDelegate, ByVal UnsolicitedHandler As HandleUnsolicitedPacketsDelegate)
        Me.StatusHandler = StatusHandler
        Me.UnsolicitedHandler = UnsolicitedHandler
        Closing = False
        State = enuOmniLinkConnectionState.Connecting
        Dim t As New Thread(AddressOf Run)
        t.IsBackground = True
        t.Start()
    End Sub

    ' Writes the request; its reply goes to Handler (Nothing: the reply is dropped).
    Public Sub Send(ByVal Message As clsOmniLinkMessage, ByVal Handler As HandleReceivedPacketDelegate)
        Dim B() As Byte = Message.ToBytes()
        SyncLock Pending
            If State <> enuOmniLinkConnectionState.Online Then Throw New InvalidOperationException("Not connected to the panel.")
            LastSequence = LastSequence Mod 255 + 1
            Pending(LastSequence) = New clsOmniLinkMessageQueueItem(Message, Handler)
            Wire.WriteFrame(Link, LastSequence, B)
        End SyncLock
    End Sub

    ' Closes the link; the status handler then gets ClientSessionTerminated.
    Public Sub Disconnect()
        Closing = True
        If Client IsNot Nothing Then Client.Close()
    End Sub

    Private Sub Run()
        Dim seq As Integer
        Dim B() As Byte
        Try
            Client = New TcpClient()
            Client.Connect(NetworkAddress, NetworkPort)
            Link = Client.GetStream()
            State = enuOmniLinkConnectionState.Connected
            Wire.WriteFrame(Link, 0, Wire.Pack(enuOmniLink2MessageType.Login, {}, BitConverter.ToString(ControllerKey).Replace("-", "")))
            B = Wire.ReadFrame(Link, seq)
            If B Is Nothing OrElse B(2) <> enuOmniLink2MessageType.LoginAccepted Then
                Client.Close()
                State = enuOmniLinkConnectionState.Offline
                Report(enuOmniLinkCommStatus.LoginFailed)
                Return
            End If
            HAC.Model = Wire.Field(B, 0)
        Catch ex As SocketException
            State = enuOmniLinkConnectionState.Offline
            Report(CType(ex.SocketErrorCode, enuOmniLinkCommStatus))
            Return
        Catch ex As Exception
            State = enuOmniLinkConnectionState.Offline
            Report(enuOmniLinkCommStatus.UnableToConnect)
            Return
        End Try

        State = enuOmniLinkConnectionState.Online
        Report(CType(enuErrors.FALSE, enuOmniLinkCommStatus))

        Try
            Do
                B = Wire.ReadFrame(Link, seq)
                If B Is Nothing Then Exit Do
                Dispatch(seq, B)
            Loop
        Catch ex As Exception
            ' The socket was closed (Disconnect) or broke.
        End Try

        Client.Close()
        SyncLock Pending
            State = enuOmniLinkConnectionState.Offline
            Pending.Clear()
        End SyncLock
        Report(If(Closing, enuOmniLinkCommStatus.ClientSessionTerminated, enuOmniLinkCommStatus.ControllerSessionTerminated))
    End Sub

    Private Sub Dispatch(ByVal Sequence As Integer, ByVal B() As Byte)
        Try
            If Sequence = 0 Then
                If UnsolicitedHandler IsNot Nothing Then UnsolicitedHandler(B)
                Return
            End If
            Dim item As clsOmniLinkMessageQueueItem = Nothing
            SyncLock Pending
                If Pending.TryGetValue(Sequence, item) Then Pending.Remove(Sequence)
            End SyncLock
            If item IsNot Nothing AndAlso item.Handler IsNot Nothing Then item.Handler(item, B, False)
        Catch ex As Exception
            Console.WriteLine("HAI_Shared: a handler failed: " & ex.Message)
        End Try
    End Sub

    Private Sub Report(ByVal Status As enuOmniLinkCommStatus)
        Try
            If StatusHandler IsNot Nothing Then StatusHandler(Status)
        Catch ex As Exception
            Console.WriteLine("HAI_Shared: the status handler failed: " & ex.Message)
        End Try
    End Sub

End Class

Public Class clsUtil
    ' "0A1B..." to {&H0A, &H1B, ...}.
    Public Shared Function HexString2ByteArray(ByVal Hex As String) As Byte()
        Dim B(Hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To B.Length - 1
            B(i) = Convert.ToByte(Hex.Substring(2 * i, 2), 16)
        Next
        Return B
    End Function
End Class
