' Stand-in for the HomeSeer HS3 program itself: what answers a plug-in's calls on IHSApplication and
' IAppCallbackAPI. Its folder is the current folder when it starts (Config/ for INI files, Logs/, Data/
' for the saved devices and events). Its web pages are in HostWeb.vb. Each host keeps its own state; the
' shared table only finds the host of an address and port.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports Scheduler.Classes
Imports HSCF.Communication.ScsServices.Client

Namespace HomeSeerAPI

    ''' <summary>A trigger or action of an event: the plug-in it belongs to and its info.</summary>
    <Serializable>
    Friend Class TrigAct
        Public Plugin As String
        Public Info As IPlugInAPI.strTrigActInfo
    End Class

    ''' <summary>An event: one trigger, its actions, and how often it ran.</summary>
    <Serializable>
    Friend Class EventRecord
        Public Ref As Integer
        Public Name As String
        Public Runs As Integer
        Public Trigger As TrigAct
        Public Actions As New List(Of TrigAct)
    End Class

    Partial Friend Class HomeSeerHost
        Implements IHSApplication, IAppCallbackAPI

        Private Shared ReadOnly Hosts As New Dictionary(Of String, HomeSeerHost)(StringComparer.OrdinalIgnoreCase)

        Private Const DevicesFile As String = "devices.dat"
        Private Const EventsFile As String = "events.dat"

        Private ReadOnly key As String
        Private ReadOnly address As String
        Private ReadOnly port As Integer
        Private ReadOnly root As String
        ''' <summary>Guards devices, events, counters, links and the plug-in fields.</summary>
        Private ReadOnly storeLock As New Object
        Private ReadOnly iniLock As New Object
        Private ReadOnly devices As New SortedDictionary(Of Integer, DeviceClass)
        Private ReadOnly events As New SortedDictionary(Of Integer, EventRecord)
        Private nextDeviceRef As Integer = 1
        Private nextEventRef As Integer = 1
        Private nextUID As Integer = 1
        Private nextCode As Integer = 1
        Private ReadOnly clients As New List(Of IHostClient)
        Private plugin As IPlugInAPI
        Private pluginName As String = ""
        Private pluginInstance As String = ""
        Private ReadOnly pages As New List(Of String)
        ''' <summary>Registered links: kind ("config link" or "link"), link, text, plug-in.</summary>
        Private ReadOnly links As New List(Of String())
        Private ReadOnly eventCallbacks As New List(Of Enums.HSEvent)
        Private listener As HttpListener
        ''' <summary>How many web requests are being answered.</summary>
        Private inFlight As Integer
        Private ReadOnly flightLock As New Object

        Private Sub New(address As String, port As Integer)
            Me.key = address & ":" & port
            Me.address = address
            Me.port = port
            Me.root = Directory.GetCurrentDirectory()
        End Sub

        ''' <summary>
        ''' The host at address:port for a client, started (folders, saved devices and events, web
        ''' server) if it isn't running yet.
        ''' </summary>
        Friend Shared Function Attach(address As String, port As Integer, clientObject As Object, client As IHostClient) As HomeSeerHost
            Dim host As HomeSeerHost = Nothing
            SyncLock Hosts
                If Not Hosts.TryGetValue(address & ":" & port, host) Then
                    host = New HomeSeerHost(address, port)
                    host.Start()
                    Hosts.Add(host.key, host)
                End If
            End SyncLock
            SyncLock host.storeLock
                host.clients.Add(client)
                ' Only one plug-in is held per host: a later client whose object is a plug-in
                ' replaces the earlier one. HomeSeer keeps every connected plug-in.
                If TypeOf clientObject Is IPlugInAPI Then host.plugin = CType(clientObject, IPlugInAPI)
            End SyncLock
            Return host
        End Function

        ''' <summary>A client leaves; the host stops when it was the last.</summary>
        Friend Sub Detach(client As IHostClient)
            Dim last As Boolean
            SyncLock storeLock
                clients.Remove(client)
                last = clients.Count = 0
            End SyncLock
            ' The host shuts down once no client is left, which HomeSeer itself does not do when
            ' its plug-ins disconnect.
            If last Then StopHost()
        End Sub

        Private Sub Start()
            listener = New HttpListener
            listener.Prefixes.Add("http://" & address & ":" & port & "/")
            listener.Start()
            Try
                For Each folder In {"Config", "Logs", "Data"}
                    Directory.CreateDirectory(Path.Combine(root, folder))
                Next
            Catch
                listener.Close()
                Throw
            End Try
            Load()
            Dim t As New Thread(AddressOf Listen)
            t.IsBackground = True
            t.Name = "HomeSeer web server " & key
            t.Start()
            WriteLog("HomeSeer", "Serving http://" & key & "/ from " & root)
        End Sub

        ''' <summary>
        ''' Once: waits for the web requests being answered, saves, ends every client's link and stops the
        ''' web server.
        ''' </summary>
        Private Sub StopHost()
            SyncLock Hosts
                Dim registered As HomeSeerHost = Nothing
                If Not Hosts.TryGetValue(key, registered) OrElse registered IsNot Me Then Return
                Hosts.Remove(key)
            End SyncLock
            ' Lets the pages being answered finish (such as a /shutdown waiting on ShutdownIO), 30 s at most.
            Dim until As Date = Now.AddSeconds(30)
            SyncLock flightLock
                While inFlight > 0 AndAlso Now < until
                    Monitor.Wait(flightLock, 200)
                End While
            End SyncLock
            Save()
            Dim dropped As List(Of IHostClient)
            SyncLock storeLock
                dropped = New List(Of IHostClient)(clients)
                clients.Clear()
            End SyncLock
            For Each c In dropped
                c.Dropped()
            Next
            Try
                listener.Stop()
                listener.Close()
            Catch ex As Exception
            End Try
            WriteLog("HomeSeer", "Stopped http://" & key & "/")
        End Sub

        Private Function CurrentPlugin() As IPlugInAPI
            SyncLock storeLock
                If plugin Is Nothing Then Throw New HttpError(503, "no plug-in is connected")
                Return plugin
            End SyncLock
        End Function

        ''' <summary>The plug-in's name: as given to Connect, else its Name. Call under storeLock.</summary>
        Private Function CurrentPluginName() As String
            If pluginName = "" AndAlso plugin IsNot Nothing Then pluginName = plugin.Name
            Return pluginName
        End Function

#Region "Saved devices and events (Data/)"
        Private Sub Load()
            Dim bf As New BinaryFormatter
            Try
                Dim p As String = Path.Combine(root, "Data", DevicesFile)
                If File.Exists(p) Then
                    Using fs As New FileStream(p, FileMode.Open, FileAccess.Read)
                        For Each d As DeviceClass In CType(bf.Deserialize(fs), List(Of DeviceClass))
                            devices(d.mRef) = d
                            nextDeviceRef = Math.Max(nextDeviceRef, d.mRef + 1)
                            Dim n As Integer
                            If d.mCode.StartsWith("V") AndAlso Integer.TryParse(d.mCode.Substring(1), n) Then nextCode = Math.Max(nextCode, n + 1)
                        Next
                    End Using
                End If
                p = Path.Combine(root, "Data", EventsFile)
                If File.Exists(p) Then
                    Using fs As New FileStream(p, FileMode.Open, FileAccess.Read)
                        For Each ev As EventRecord In CType(bf.Deserialize(fs), List(Of EventRecord))
                            events(ev.Ref) = ev
                            nextEventRef = Math.Max(nextEventRef, ev.Ref + 1)
                            If ev.Trigger IsNot Nothing Then nextUID = Math.Max(nextUID, ev.Trigger.Info.UID + 1)
                            For Each a In ev.Actions
                                nextUID = Math.Max(nextUID, a.Info.UID + 1)
                            Next
                        Next
                    End Using
                End If
            Catch ex As Exception
                WriteLog("HomeSeer", "Could not read the saved devices and events: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Writes Data/devices.dat and Data/events.dat (BinaryFormatter lists).</summary>
        Private Sub Save()
            Dim bf As New BinaryFormatter
            SyncLock storeLock
                Dim devs As New List(Of DeviceClass)
                For Each d In devices.Values
                    devs.Add(d.Snapshot())
                Next
                Using fs As New FileStream(Path.Combine(root, "Data", DevicesFile), FileMode.Create, FileAccess.Write)
                    bf.Serialize(fs, devs)
                End Using
                Using fs As New FileStream(Path.Combine(root, "Data", EventsFile), FileMode.Create, FileAccess.Write)
                    bf.Serialize(fs, New List(Of EventRecord)(events.Values))
                End Using
            End SyncLock
        End Sub
#End Region

#Region "IHSApplication"
        Private Function IniPath(fileName As String) As String
            Return Path.Combine(root, "Config", fileName)
        End Function

        Private Shared Function SameName(a As String, b As String) As Boolean
            Return String.Equals(If(a, "").Trim(), If(b, "").Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The value of key in [section] of Config/fileName; names match without regard to case.</summary>
        Public Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String Implements IHSApplication.GetINISetting
            SyncLock iniLock
                Dim p As String = IniPath(fileName)
                If Not File.Exists(p) Then Return defaultValue
                Dim inSection As Boolean = False
                For Each raw As String In File.ReadAllLines(p)
                    Dim line As String = raw.Trim()
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        inSection = SameName(line.Substring(1, line.Length - 2), section)
                    ElseIf inSection Then
                        Dim eq As Integer = line.IndexOf("="c)
                        If eq > 0 AndAlso SameName(line.Substring(0, eq), key) Then Return line.Substring(eq + 1).Trim()
                    End If
                Next
            End SyncLock
            Return defaultValue
        End Function

        ''' <summary>Sets key=value in [section] of Config/fileName, adding the section or key if missing.</summary>
        Public Sub SaveINISetting(section As String, key As String, value As String, fileName As String) Implements IHSApplication.SaveINISetting
            SyncLock iniLock
                Dim p As String = IniPath(fileName)
                Dim lines As New List(Of String)
                If File.Exists(p) Then lines.AddRange(File.ReadAllLines(p))
                Dim entry As String = key & "=" & If(value, "")
                Dim inSection As Boolean = False
                Dim lastInSection As Integer = -1
                Dim done As Boolean = False
                For i As Integer = 0 To lines.Count - 1
                    Dim line As String = lines(i).Trim()
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        If inSection Then Exit For
                        inSection = SameName(line.Substring(1, line.Length - 2), section)
                        If inSection Then lastInSection = i
                    ElseIf inSection Then
                        Dim eq As Integer = line.IndexOf("="c)
                        If eq > 0 AndAlso SameName(line.Substring(0, eq), key) Then
                            lines(i) = entry
                            done = True
                            Exit For
                        End If
                        If line <> "" Then lastInSection = i
                    End If
                Next
                If Not done Then
                    If lastInSection >= 0 Then
                        lines.Insert(lastInSection + 1, entry)
                    Else
                        If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then lines.Add("")
                        lines.Add("[" & section & "]")
                        lines.Add(entry)
                    End If
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(p))
                File.WriteAllLines(p, lines)
            End SyncLock
        End Sub

        Public Function GetAppPath() As String Implements IHSApplication.GetAppPath
            ' This is the folder that was current when this host started, not HomeSeer's install
            ' folder.
            Return root
        End Function

        Public Function NewDeviceRef(name As String) As Integer Implements IHSApplication.NewDeviceRef
            SyncLock storeLock
                Dim d As New DeviceClass
                d.mRef = nextDeviceRef
                d.mName = If(name, "")
                nextDeviceRef += 1
                devices.Add(d.mRef, d)
                Return d.mRef
            End SyncLock
        End Function

        ''' <summary>The stored device itself, or Nothing.</summary>
        Public Function GetDeviceByRef(ref As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
            SyncLock storeLock
                Dim d As DeviceClass = Nothing
                devices.TryGetValue(ref, d)
                Return d
            End SyncLock
        End Function

        Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
            SyncLock storeLock
                Return New clsDeviceEnumeration(New List(Of DeviceClass)(devices.Values))
            End SyncLock
        End Function

        Public Function DeleteDevice(ref As Integer) As Boolean Implements IHSApplication.DeleteDevice
            SyncLock storeLock
                Return devices.Remove(ref)
            End SyncLock
        End Function

        Public Function DeviceName(ref As Integer) As String Implements IHSApplication.DeviceName
            Dim d As DeviceClass = GetDeviceByRef(ref)
            Return If(d Is Nothing, "", d.mName)
        End Function

        ''' <summary>
        ''' Sets the value; a changed value also sets the last change and, when the plug-in asked for
        ''' VALUE_CHANGE, calls its HSEvent(VALUE_CHANGE, {VALUE_CHANGE, address, new value, old value, ref})
        ''' on a thread of its own.
        ''' </summary>
        Public Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
            ' The trigger argument is never read here. In HomeSeer it chooses whether the change
            ' may set off events with value-change triggers. A value equal to the old one returns
            ' before the last change is set or any callback is queued.
            Dim old As Double
            Dim addr As String
            Dim p As IPlugInAPI
            SyncLock storeLock
                Dim d As DeviceClass = Nothing
                If Not devices.TryGetValue(ref, d) Then Return
                old = d.mValue
                If old = value Then Return
                d.mValue = value
                d.mLastChange = Now
                addr = d.mAddress
                p = If(eventCallbacks.Contains(Enums.HSEvent.VALUE_CHANGE), plugin, Nothing)
            End SyncLock
            If p IsNot Nothing Then
                ThreadPool.QueueUserWorkItem(
                    Sub()
                        Try
                            p.HSEvent(Enums.HSEvent.VALUE_CHANGE, New Object() {Enums.HSEvent.VALUE_CHANGE, addr, value, old, ref})
                        Catch ex As Exception
                            WriteLog("HomeSeer", "HSEvent: " & ex.Message)
                        End Try
                    End Sub)
            End If
        End Sub

        Public Sub SetDeviceString(ref As Integer, text As String, reset As Boolean) Implements IHSApplication.SetDeviceString
            SyncLock storeLock
                Dim d As DeviceClass = Nothing
                If devices.TryGetValue(ref, d) Then d.mString = If(text, "")
            End SyncLock
        End Sub

        Public Sub SetDeviceLastChange(ref As Integer, lastChange As Date) Implements IHSApplication.SetDeviceLastChange
            SyncLock storeLock
                Dim d As DeviceClass = Nothing
                If devices.TryGetValue(ref, d) Then d.mLastChange = lastChange
            End SyncLock
        End Sub

        Public Function DeviceVSP_AddPair(ref As Integer, pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
            Dim d As DeviceClass = GetDeviceByRef(ref)
            If d Is Nothing OrElse pair Is Nothing Then Return False
            SyncLock d
                d.mVSPairs.Add(pair)
            End SyncLock
            Return True
        End Function

        Public Function DeviceVGP_AddPair(ref As Integer, pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair
            Dim d As DeviceClass = GetDeviceByRef(ref)
            If d Is Nothing OrElse pair Is Nothing Then Return False
            SyncLock d
                d.mVGPairs.Add(pair)
            End SyncLock
            Return True
        End Function

        ''' <summary>A device code not given before: "V1", "V2", … (after the saved devices' codes).</summary>
        Public Function GetNextVirtualCode() As String Implements IHSApplication.GetNextVirtualCode
            SyncLock storeLock
                nextCode += 1
                Return "V" & (nextCode - 1)
            End SyncLock
        End Function

        Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
            Save()
        End Sub

        ''' <summary>Prints "yyyy-MM-dd HH:mm:ss  type  message".</summary>
        Public Sub WriteLog(logType As String, message As String) Implements IHSApplication.WriteLog
            ' Only the console gets the line. HomeSeer keeps its own log and shows it on its log
            ' page.
            Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & logType & "  " & message)
        End Sub

        Public Sub WaitSecs(secs As Double) Implements IHSApplication.WaitSecs
            If secs > 0 Then Thread.Sleep(CInt(secs * 1000))
        End Sub

        ''' <summary>Serves pageName at /pageName (GetPagePlugin, PostBackProc).</summary>
        Public Function RegisterPage(pageName As String, plugInName As String, plugInInstance As String) As String Implements IHSApplication.RegisterPage
            SyncLock storeLock
                If Not pages.Exists(Function(p) SameName(p, pageName)) Then pages.Add(pageName)
            End SyncLock
            Return ""
        End Function

        Public Function GetPageHeader(pageName As String, title As String, extraMeta As String, onLoad As String, excludeNavLinks As Boolean, noHeader As Boolean) As String Implements IHSApplication.GetPageHeader
            ' Only a bare page head is built here. HomeSeer's header brings its own styling and
            ' navigation menu, so the plug-in's pages look different there.
            Dim s As String = "<html><head><title>" & Scheduler.Enc(title) & "</title>" & extraMeta & "</head>" &
                If(String.IsNullOrEmpty(onLoad), "<body>", "<body onload=""" & onLoad & """>")
            If Not noHeader Then s &= "<h1>" & Scheduler.Enc(title) & "</h1>"
            If Not excludeNavLinks Then s &= "<p><a href='/'>Home</a> <a href='/devices'>Devices</a> <a href='/events'>Events</a></p>"
            Return s
        End Function

        Public Function GetPageFooter(noEndTags As Boolean) As String Implements IHSApplication.GetPageFooter
            Return If(noEndTags, "", "</body></html>")
        End Function
#End Region

#Region "IAppCallbackAPI"
        ''' <summary>Calls the plug-in's InitIO on a thread of its own and prints what it returned.</summary>
        Public Function Connect(plugInName As String, plugInInstance As String) As String Implements IAppCallbackAPI.Connect
            Dim p As IPlugInAPI
            SyncLock storeLock
                pluginName = If(plugInName, "")
                pluginInstance = If(plugInInstance, "")
                p = plugin
            End SyncLock
            If p Is Nothing Then Return "no plug-in object was given to the client"
            Dim t As New Thread(
                Sub()
                    Try
                        Dim result As String = p.InitIO("")
                        WriteLog("Plug-In", "InitIO of " & plugInName & " returned """ & result & """")
                    Catch ex As Exception
                        WriteLog("Plug-In", "InitIO of " & plugInName & " threw " & ex.GetType().Name & ": " & ex.Message)
                    End Try
                End Sub)
            t.IsBackground = True
            t.Name = "InitIO " & plugInName
            t.Start()
            Return ""
        End Function

        Private Sub AddLink(kind As String, wpd As WebPageDesc)
            If wpd Is Nothing Then Return
            SyncLock storeLock
                links.RemoveAll(Function(l) l(0) = kind AndAlso SameName(l(1), wpd.link))
                links.Add(New String() {kind, If(wpd.link, ""), If(wpd.linktext, ""), If(wpd.plugInName, "")})
            End SyncLock
        End Sub

        Public Sub RegisterConfigLink(wpd As WebPageDesc) Implements IAppCallbackAPI.RegisterConfigLink
            AddLink("config link", wpd)
        End Sub

        Public Sub RegisterLink(wpd As WebPageDesc) Implements IAppCallbackAPI.RegisterLink
            AddLink("link", wpd)
        End Sub

        Public Sub RegisterEventCB(evType As Enums.HSEvent, plugInName As String, plugInInstance As String) Implements IAppCallbackAPI.RegisterEventCB
            SyncLock storeLock
                ' The plug-in name and instance are not used: one list serves the single stored
                ' plug-in, and of its types only VALUE_CHANGE is ever raised here (by
                ' SetDeviceValueByRef). HomeSeer keeps each registration for the plug-in that made
                ' it.
                If Not eventCallbacks.Contains(evType) Then eventCallbacks.Add(evType)
            End SyncLock
        End Sub

        Public Function GetTriggers(plugInName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggers
            Return TriggerMatches(plugInName, -1, -1)
        End Function

        ''' <summary>The plug-in's stored triggers of that number and sub-number (-1: any), DataIn their data.</summary>
        Public Function TriggerMatches(plugInName As String, TANumber As Integer, SubTANumber As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatches
            Dim found As New List(Of IPlugInAPI.strTrigActInfo)
            SyncLock storeLock
                For Each ev In events.Values
                    If ev.Trigger Is Nothing OrElse Not SameName(ev.Trigger.Plugin, plugInName) Then Continue For
                    Dim info As IPlugInAPI.strTrigActInfo = ev.Trigger.Info
                    If TANumber <> -1 AndAlso info.TANumber <> TANumber Then Continue For
                    If SubTANumber <> -1 AndAlso info.SubTANumber <> SubTANumber Then Continue For
                    If info.DataIn IsNot Nothing Then info.DataIn = CType(info.DataIn.Clone(), Byte())
                    found.Add(info)
                Next
            End SyncLock
            Return found.ToArray()
        End Function

        ''' <summary>Runs the actions of the event whose trigger this is, and counts the run.</summary>
        Public Sub TriggerFire(plugInName As String, info As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
            Dim ev As EventRecord = Nothing
            SyncLock storeLock
                If Not events.TryGetValue(info.evRef, ev) OrElse ev.Trigger Is Nothing OrElse ev.Trigger.Info.UID <> info.UID Then ev = Nothing
            End SyncLock
            If ev Is Nothing Then
                WriteLog("HomeSeer", "TriggerFire from " & plugInName & ": no event " & info.evRef & " with trigger " & info.UID)
                Return
            End If
            ' RunEvent runs the actions at once on the calling thread and checks no conditions.
            ' HomeSeer evaluates an event's conditions before its actions run.
            RunEvent(ev.Ref)
        End Sub
#End Region

#Region "Events"
        Private Function FindEvent(ref As Integer) As EventRecord
            Dim ev As EventRecord = Nothing
            If Not events.TryGetValue(ref, ev) Then Throw New HttpError(404, "no event " & ref)
            Return ev
        End Function

        Private Function NewEvent(name As String) As Integer
            Dim ev As New EventRecord
            SyncLock storeLock
                ev.Ref = nextEventRef
                nextEventRef += 1
                ev.Name = If(name, "")
                events.Add(ev.Ref, ev)
            End SyncLock
            Save()
            Return ev.Ref
        End Function

        ''' <summary>
        ''' Runs the event's actions (HandleAction with each stored info), then counts the run. Answers
        ''' "action=&lt;UID&gt; result=&lt;True|False|(error: …)&gt;" a line, then "runs=&lt;n&gt;".
        ''' </summary>
        Private Function RunEvent(ref As Integer) As String
            Dim infos As New List(Of IPlugInAPI.strTrigActInfo)
            Dim name As String
            Dim p As IPlugInAPI
            SyncLock storeLock
                Dim ev As EventRecord = FindEvent(ref)
                name = ev.Name
                For Each a In ev.Actions
                    infos.Add(a.Info)
                Next
                p = plugin
            End SyncLock
            WriteLog("Event", "Running event " & ref & " """ & name & """")
            Dim sb As New Text.StringBuilder
            For Each info In infos
                Dim result As String
                If p Is Nothing Then
                    result = "(error: no plug-in is connected)"
                Else
                    Try
                        result = p.HandleAction(info).ToString
                    Catch ex As Exception
                        result = "(error: " & ex.Message & ")"
                    End Try
                End If
                WriteLog("Event", "Event " & ref & " action " & info.UID & ": HandleAction " & result)
                sb.Append("action=" & info.UID & " result=" & result & vbLf)
            Next
            Dim runs As Integer
            SyncLock storeLock
                Dim ev As EventRecord = FindEvent(ref)
                ev.Runs += 1
                runs = ev.Runs
            End SyncLock
            Save()
            sb.Append("runs=" & runs & vbLf)
            Return sb.ToString
        End Function
#End Region

    End Class

    ''' <summary>An answer other than 200 for a web request.</summary>
    Friend Class HttpError
        Inherits Exception
        Public ReadOnly Status As Integer

        Public Sub New(status As Integer, message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

End Namespace
