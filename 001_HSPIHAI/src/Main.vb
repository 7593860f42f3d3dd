Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

''' <summary>
''' The program's start. HomeSeer runs each HS3 plug-in as a program of its own: it connects to
''' HomeSeer through HSCF, hands it the HSPI object and waits until HomeSeer or the plug-in ends.
''' Also holds the trigger, action and zone lists the other files share.
''' </summary>
Module Main

    Public colTrigs As SortedList
    Public colTrigs_Sync As SortedList
    Public colActs As SortedList
    Public colActs_Sync As SortedList
    Public colZones As SortedList

    ''' <summary>
    ''' Arguments: server=&lt;HomeSeer address&gt; (this machine by default) and instance=&lt;name&gt;.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim server As String = "127.0.0.1"
        For Each arg As String In args
            Dim parts() As String = arg.Split("="c)
            If parts.Length = 2 AndAlso parts(0).ToLower = "server" Then server = parts(1)
            If parts.Length = 2 AndAlso parts(0).ToLower = "instance" Then instance = parts(1)
        Next

        Dim plugin As New HSPI
        Dim client = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IHSApplication)(New ScsTcpEndPoint(server, 10400), plugin)
        Dim clientCallback = ScsServiceClientBuilder.CreateClient(Of HomeSeerAPI.IAppCallbackAPI)(New ScsTcpEndPoint(server, 10400), plugin)
        Try
            client.Connect()
            clientCallback.Connect()
        Catch ex As Exception
            Console.WriteLine("Cannot connect to HomeSeer at " & server & ": " & ex.Message)
            Return
        End Try
        hs = client.ServiceProxy
        callback = clientCallback.ServiceProxy
        callback.Connect(IFACE_NAME, instance)

        Do While client.CommunicationState = HSCF.Communication.Scs.Communication.CommunicationStates.Connected And Not HSPI.bShutDown
            Threading.Thread.Sleep(100)
        Loop
        client.Disconnect()
        clientCallback.Disconnect()
    End Sub

End Module
