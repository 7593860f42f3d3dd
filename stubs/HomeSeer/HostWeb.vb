' Stand-in for HomeSeer HS3's web server and its device and events pages, reduced to plain HTML/text
' addresses a person or a test can drive with curl:
'   GET  /                          the registered pages and links, the plug-in, its trigger and action types (HTML)
'   GET  /<page>?<query>            the plug-in's GetPagePlugin;  POST /<page> (form) its PostBackProc
'   GET  /devices                   a line a device: ref, name, location, value, string, last change (tabs)
'   POST /devices/<ref>?value=<n>   SetIOMulti with one CAPIControl; answers the device's line
'   POST /devices/<ref>/poll        PollDevice; answers its result's name
'   GET  /search?q=<text>[&regex=True]   Search: a line a result, type, description, value (tabs)
'   POST /function?name=<proc>      PluginFunction with the arg=<v> values in order; answers the result, empty for Nothing
'   GET  /property?name=<p>         PluginPropertyGet;  POST /property?name=<p>&value=<v> PluginPropertySet
'                                   (a value or arg goes as a script passes it: True/False, a whole number, else text)
'   POST /events?name=<name>        makes an event, answers its ref
'   GET  /events                    each event with its trigger, actions and runs
'   GET  /events/<ref>/trigger?type=<n>   sets the trigger (new UID), answers TriggerBuildUI
'   GET  /events/<ref>/trigger      answers TriggerBuildUI of the trigger it has
'   POST /events/<ref>/trigger      (form) TriggerProcessPostUI, answers sResult
'   GET/POST /events/<ref>/action…  the same for an action: ?type=<n> adds one; the rest go to the last
'   POST /events/<ref>/run          runs the actions (HandleAction) and counts the run
'   POST /shutdown                  the plug-in's ShutdownIO, then HomeSeer ends its links and stops
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports Scheduler.Classes

Namespace HomeSeerAPI

    Partial Friend Class HomeSeerHost

        ''' <summary>The user and rights HomeSeer's pages hand the plug-in.</summary>
        Private Const WebUser As String = "admin"
        Private Const WebUserRights As Integer = 2

        Private Sub Listen()
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = listener.GetContext()
                Catch ex As Exception
                    Exit Do ' stopped
                End Try
                ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
            Loop
        End Sub

        Private Sub Serve(ctx As HttpListenerContext)
            SyncLock flightLock
                inFlight += 1
            End SyncLock
            Dim shutdown As Boolean = False
            Try
                Answer(ctx, shutdown)
            Finally
                SyncLock flightLock
                    inFlight -= 1
                    Monitor.PulseAll(flightLock)
                End SyncLock
            End Try
            If shutdown Then StopHost()
        End Sub

        Private Sub Answer(ctx As HttpListenerContext, ByRef shutdown As Boolean)
            Dim status As Integer = 200
            Dim contentType As String = "text/plain"
            Dim text As String
            Try
                text = Route(ctx.Request, contentType, shutdown)
            Catch ex As HttpError
                status = ex.Status
                text = ex.Message & vbLf
            Catch ex As Exception
                status = 500
                text = "error: " & ex.GetType().Name & ": " & ex.Message & vbLf
                WriteLog("HomeSeer", ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & ": " & ex.ToString)
            End Try
            Try
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(text, ""))
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = contentType & "; charset=utf-8"
                ctx.Response.ContentLength64 = bytes.Length
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Function Route(req As HttpListenerRequest, ByRef contentType As String, ByRef shutdown As Boolean) As String
            Dim method As String = req.HttpMethod.ToUpperInvariant()
            Dim path As String = Uri.UnescapeDataString(req.Url.AbsolutePath).Trim("/"c)
            Dim query As String = req.Url.Query
            If query.StartsWith("?") Then query = query.Substring(1)
            Dim q As NameValueCollection = HttpUtility.ParseQueryString(query)
            Dim body As String = ""
            If req.HasEntityBody Then
                Using r As New StreamReader(req.InputStream, If(req.ContentEncoding, Encoding.UTF8))
                    body = r.ReadToEnd()
                End Using
            End If
            Dim parts As String() = path.Split("/"c)

            If path = "" AndAlso method = "GET" Then
                contentType = "text/html"
                Return IndexPage()
            End If
            If path = "devices" AndAlso method = "GET" Then Return DevicesText()
            If parts.Length = 2 AndAlso parts(0) = "devices" AndAlso method = "POST" Then Return ControlDevice(ToNumber(parts(1)), q("value"))
            If parts.Length = 3 AndAlso parts(0) = "devices" AndAlso parts(2) = "poll" AndAlso method = "POST" Then Return CurrentPlugin().PollDevice(ToNumber(parts(1))).Result.ToString & vbLf
            If path = "search" AndAlso method = "GET" Then Return SearchText(q("q"), If(q("regex"), "").ToLowerInvariant() = "true")
            If path = "function" AndAlso method = "POST" Then
                Dim args() As String = HttpUtility.ParseQueryString(query & "&" & body).GetValues("arg")
                Return AsText(CurrentPlugin().PluginFunction(q("name"), If(args Is Nothing, Nothing, args.Select(AddressOf ScriptValue).ToArray())))
            End If
            If path = "property" AndAlso method = "GET" Then Return AsText(CurrentPlugin().PluginPropertyGet(q("name"), Nothing))
            If path = "property" AndAlso method = "POST" Then
                CurrentPlugin().PluginPropertySet(q("name"), ScriptValue(q("value")))
                Return "PluginPropertySet done" & vbLf
            End If
            If path = "events" AndAlso method = "GET" Then Return EventsText()
            If path = "events" AndAlso method = "POST" Then Return NewEvent(q("name")) & vbLf
            If parts.Length = 3 AndAlso parts(0) = "events" Then
                Dim evRef As Integer = ToNumber(parts(1))
                Select Case parts(2) & " " & method
                    Case "trigger GET" : Return TriggerUI(evRef, q("type"))
                    Case "trigger POST" : Return TriggerPost(evRef, body)
                    Case "action GET" : Return ActionUI(evRef, q("type"))
                    Case "action POST" : Return ActionPost(evRef, body)
                    Case "run POST" : Return RunEvent(evRef)
                End Select
            End If
            If path = "shutdown" AndAlso method = "POST" Then
                CurrentPlugin().ShutdownIO()
                shutdown = True
                Return "ShutdownIO done" & vbLf
            End If

            If parts.Length = 1 AndAlso path <> "" Then
                Dim page As String
                SyncLock storeLock
                    page = pages.Find(Function(p) SameName(p, path))
                End SyncLock
                If page IsNot Nothing Then
                    If method = "GET" Then
                        contentType = "text/html"
                        Return CurrentPlugin().GetPagePlugin(page, WebUser, WebUserRights, query)
                    End If
                    If method = "POST" Then Return CurrentPlugin().PostBackProc(page, body, WebUser, WebUserRights)
                End If
            End If
            Throw New HttpError(404, "not found: " & method & " /" & path)
        End Function

        Private Shared Function ToNumber(text As String) As Integer
            Dim n As Integer
            If Not Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Throw New HttpError(400, "not a number: " & text)
            Return n
        End Function

        ''' <summary>One line of text: tabs and line breaks become spaces.</summary>
        Private Shared Function OneLine(text As String) As String
            Return If(text, "").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ''' <summary>A plug-in call's answer as text, or "(error: …)" when it throws.</summary>
        Private Shared Function Ask(f As Func(Of Object)) As String
            Try
                Return OneLine(CStr(f()))
            Catch ex As Exception
                Return "(error: " & OneLine(ex.Message) & ")"
            End Try
        End Function

        ''' <summary>A value as a script passes it: True/False as a Boolean, a whole number as an Integer, else the text.</summary>
        Private Shared Function ScriptValue(text As String) As Object
            Dim b As Boolean
            Dim n As Integer
            If Boolean.TryParse(text, b) Then Return b
            If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
            Return text
        End Function

        ''' <summary>A plug-in's answer as a line of text, or "" for Nothing.</summary>
        Private Shared Function AsText(value As Object) As String
            If value Is Nothing Then Return ""
            Return OneLine(Convert.ToString(value, CultureInfo.InvariantCulture)) & vbLf
        End Function

        Private Function SearchText(text As String, regex As Boolean) As String
            Dim sb As New StringBuilder
            For Each r As SearchReturn In CurrentPlugin().Search(If(text, ""), regex)
                sb.Append(r.RType.ToString & vbTab & OneLine(r.RDescription) & vbTab & OneLine(r.RValue) & vbLf)
            Next
            Return sb.ToString
        End Function

        Private Function IndexPage() As String
            Dim sb As New StringBuilder
            sb.Append("<html><head><title>HomeSeer</title></head><body>" & vbLf & "<h1>HomeSeer</h1>" & vbLf & "<ul>" & vbLf)
            Dim current As IPlugInAPI
            SyncLock storeLock
                current = plugin
            End SyncLock
            If current IsNot Nothing Then
                ' HomeSeer's plug-in list, and the trigger and action types of its event editor.
                sb.Append("<li>plug-in: " & Scheduler.Enc(Ask(Function() current.Name)) & ", instance " & Scheduler.Enc(Ask(Function() current.InstanceFriendlyName())) &
                          ", capabilities " & Ask(Function() current.Capabilities()) & ", access level " & Ask(Function() current.AccessLevel()) &
                          ", interface status " & Ask(Function() current.InterfaceStatus().intStatus.ToString) & "</li>" & vbLf)
                For n As Integer = 1 To current.TriggerCount
                    Dim number As Integer = n
                    sb.Append("<li>trigger " & n & ": " & Scheduler.Enc(Ask(Function() current.TriggerName(number))) & ", sub-triggers " &
                              Ask(Function() current.SubTriggerCount(number)) & ", has conditions " & Ask(Function() current.HasConditions(number)) & "</li>" & vbLf)
                Next
                For n As Integer = 1 To current.ActionCount()
                    Dim number As Integer = n
                    sb.Append("<li>action " & n & ": " & Scheduler.Enc(Ask(Function() current.ActionName(number))) & "</li>" & vbLf)
                Next
            End If
            SyncLock storeLock
                For Each p In pages
                    sb.Append("<li>page: <a href='/" & Scheduler.Enc(p) & "'>" & Scheduler.Enc(p) & "</a></li>" & vbLf)
                Next
                For Each l In links
                    sb.Append("<li>" & l(0) & ": <a href='/" & Scheduler.Enc(l(1)) & "'>" & Scheduler.Enc(l(2)) & "</a> (" & Scheduler.Enc(l(3)) & ")</li>" & vbLf)
                Next
            End SyncLock
            sb.Append("<li><a href='/devices'>devices</a></li>" & vbLf & "<li><a href='/events'>events</a></li>" & vbLf)
            sb.Append("</ul>" & vbLf & "</body></html>" & vbLf)
            Return sb.ToString
        End Function

        Private Shared Function DeviceLine(d As DeviceClass) As String
            Return d.mRef & vbTab & OneLine(d.mName) & vbTab & OneLine(d.mLocation) & vbTab &
                d.mValue.ToString(CultureInfo.InvariantCulture) & vbTab & OneLine(d.mString) & vbTab &
                d.mLastChange.ToString("yyyy-MM-dd HH:mm:ss") & vbLf
        End Function

        Private Function DevicesText() As String
            Dim sb As New StringBuilder
            SyncLock storeLock
                For Each d In devices.Values
                    sb.Append(DeviceLine(d))
                Next
            End SyncLock
            Return sb.ToString
        End Function

        Private Function ControlDevice(ref As Integer, valueText As String) As String
            Dim value As Double
            If Not Double.TryParse(valueText, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Throw New HttpError(400, "value=<number> is missing")
            If GetDeviceByRef(ref) Is Nothing Then Throw New HttpError(404, "no device " & ref)
            Dim ctl As New CAPI.CAPIControl
            ctl.Ref = ref
            ctl.ControlValue = value
            CurrentPlugin().SetIOMulti(New List(Of CAPI.CAPIControl) From {ctl})
            Dim d As DeviceClass = GetDeviceByRef(ref)
            If d Is Nothing Then Return ""
            SyncLock storeLock
                Return DeviceLine(d)
            End SyncLock
        End Function

        ''' <summary>
        ''' Each event: "event=&lt;ref&gt; name=&lt;name&gt;", then
        ''' "trigger=&lt;UID&gt; type=&lt;n&gt; sub=&lt;n&gt; configured=&lt;True|False&gt; text=&lt;TriggerFormatUI&gt;" when it has one,
        ''' "action=&lt;UID&gt; type=&lt;n&gt; sub=&lt;n&gt; configured=&lt;True|False&gt; text=&lt;ActionFormatUI&gt;" an action,
        ''' "runs=&lt;n&gt;" and an empty line.
        ''' </summary>
        Private Function EventsText() As String
            Dim list As New List(Of EventRecord)
            Dim p As IPlugInAPI
            SyncLock storeLock
                For Each ev In events.Values
                    Dim copy As New EventRecord With {.Ref = ev.Ref, .Name = ev.Name, .Runs = ev.Runs, .Trigger = ev.Trigger}
                    copy.Actions.AddRange(ev.Actions)
                    list.Add(copy)
                Next
                p = plugin
            End SyncLock
            Dim sb As New StringBuilder
            For Each ev In list
                sb.Append("event=" & ev.Ref & " name=" & OneLine(ev.Name) & vbLf)
                If ev.Trigger IsNot Nothing Then
                    Dim info As IPlugInAPI.strTrigActInfo = ev.Trigger.Info
                    sb.Append("trigger=" & info.UID & " type=" & info.TANumber & " sub=" & info.SubTANumber &
                              " configured=" & Ask(Function() p.TriggerConfigured(info)) &
                              " text=" & Ask(Function() p.TriggerFormatUI(info)) & vbLf)
                End If
                For Each a In ev.Actions
                    Dim info As IPlugInAPI.strTrigActInfo = a.Info
                    sb.Append("action=" & info.UID & " type=" & info.TANumber & " sub=" & info.SubTANumber &
                              " configured=" & Ask(Function() p.ActionConfigured(info)) &
                              " text=" & Ask(Function() p.ActionFormatUI(info)) & vbLf)
                Next
                sb.Append("runs=" & ev.Runs & vbLf & vbLf)
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' With a type, sets (trigger) or adds (action) the plug-in's trigger/action of that number with a
        ''' new UID; without, takes the event's trigger / last action. Returns its info and sUnique.
        ''' </summary>
        Private Function PickTrigAct(evRef As Integer, typeText As String, isTrigger As Boolean, ByRef sUnique As String) As IPlugInAPI.strTrigActInfo
            Dim info As IPlugInAPI.strTrigActInfo
            Dim changed As Boolean = False
            SyncLock storeLock
                Dim ev As EventRecord = FindEvent(evRef)
                If typeText IsNot Nothing Then
                    info = New IPlugInAPI.strTrigActInfo
                    info.evRef = evRef
                    info.TANumber = ToNumber(typeText)
                    info.SubTANumber = 0
                    info.UID = nextUID
                    nextUID += 1
                    Dim ta As New TrigAct With {.Plugin = CurrentPluginName(), .Info = info}
                    If isTrigger Then ev.Trigger = ta Else ev.Actions.Add(ta)
                    changed = True
                Else
                    Dim ta As TrigAct = If(isTrigger, ev.Trigger, If(ev.Actions.Count > 0, ev.Actions(ev.Actions.Count - 1), Nothing))
                    If ta Is Nothing Then Throw New HttpError(404, "event " & evRef & " has no " & If(isTrigger, "trigger", "action") & " (use ?type=<n>)")
                    info = ta.Info
                End If
            End SyncLock
            If changed Then Save()
            sUnique = "_" & evRef & "_" & If(isTrigger, "T", "A") & info.UID
            Return info
        End Function

        ''' <summary>
        ''' Keeps the post's DataOut and TrigActInfo (evRef and UID stay HomeSeer's) when sResult is
        ''' empty, as HomeSeer does; answers sResult.
        ''' </summary>
        Private Function KeepPost(evRef As Integer, isTrigger As Boolean, uid As Integer, mr As IPlugInAPI.strMultiReturn) As String
            If String.IsNullOrEmpty(mr.sResult) Then
                SyncLock storeLock
                    Dim ev As EventRecord = FindEvent(evRef)
                    Dim ta As TrigAct = If(isTrigger, ev.Trigger, ev.Actions.Find(Function(a) a.Info.UID = uid))
                    If ta IsNot Nothing AndAlso ta.Info.UID = uid Then
                        Dim info As IPlugInAPI.strTrigActInfo = mr.TrigActInfo
                        info.evRef = evRef
                        info.UID = uid
                        info.DataIn = mr.DataOut
                        ta.Info = info
                    End If
                End SyncLock
                Save()
            End If
            Return If(mr.sResult, "")
        End Function

        Private Function TriggerUI(evRef As Integer, typeText As String) As String
            Dim sUnique As String = ""
            Dim info As IPlugInAPI.strTrigActInfo = PickTrigAct(evRef, typeText, True, sUnique)
            Return CurrentPlugin().TriggerBuildUI(sUnique, info)
        End Function

        Private Function TriggerPost(evRef As Integer, body As String) As String
            Dim sUnique As String = ""
            Dim info As IPlugInAPI.strTrigActInfo = PickTrigAct(evRef, Nothing, True, sUnique)
            Dim mr As IPlugInAPI.strMultiReturn = CurrentPlugin().TriggerProcessPostUI(HttpUtility.ParseQueryString(body), info)
            Return KeepPost(evRef, True, info.UID, mr)
        End Function

        Private Function ActionUI(evRef As Integer, typeText As String) As String
            Dim sUnique As String = ""
            Dim info As IPlugInAPI.strTrigActInfo = PickTrigAct(evRef, typeText, False, sUnique)
            Return CurrentPlugin().ActionBuildUI(sUnique, info)
        End Function

        Private Function ActionPost(evRef As Integer, body As String) As String
            Dim sUnique As String = ""
            Dim info As IPlugInAPI.strTrigActInfo = PickTrigAct(evRef, Nothing, False, sUnique)
            Dim mr As IPlugInAPI.strMultiReturn = CurrentPlugin().ActionProcessPostUI(HttpUtility.ParseQueryString(body), info)
            Return KeepPost(evRef, False, info.UID, mr)
        End Function

    End Class

End Namespace
