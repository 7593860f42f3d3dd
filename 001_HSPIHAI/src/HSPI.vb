' Connects HomeSeer to an HAI security panel through HomeSeer's IPlugInAPI, so HomeSeer drives
' startup, web pages, device commands and the event editor through this class. InitIO registers
' the pages, restores stored zone triggers, connects the HAI_v2 object using INI settings and
' wires its events to the display handlers. It then waits until the panel's configuration and zone
' status have loaded before it synchronizes zones and starts the trigger thread. Panel events flow
' back through displayZoneStatusChange and UpdateHomeSeerAreas, which write values onto HomeSeer
' devices found through colZones and colChildDevices. Event editor calls rebuild trigger and
' action objects with GetTrigs and GetActs, apply posted control values decoded by
' U_Get_Control_Info, and serialize the result back into DataOut.
Imports Scheduler
Imports System.Text
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data
Imports System.Collections.Specialized
Imports HomeSeerAPI
Imports Scheduler.clsJQuery

Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI


    ''' <summary>
    ''' Returned unchanged by InstanceFriendlyName.
    ''' </summary>
    Public OurInstanceFriendlyName As String = "HAI"
    ''' <summary>
    ''' Shared by every instance of the class. ShutdownIO sets it True, and so does an exception in
    ''' InitIO. Only a successful pass through the end of InitIO sets it back to False.
    ''' </summary>
    Public Shared bShutDown As Boolean = False

    ''' <summary>
    ''' INI file name passed to every hs.GetINISetting call in InitIO, for the panel address, keys,
    ''' wait time and database settings.
    ''' </summary>
    Public Const INIFILE As String = "HAI.ini"
    Public DATABASE As String = "" 'default, may be overridden below by setting in INI file

    ''' <summary>
    ''' Stays Nothing until InitIO assigns it on its first line. GetPagePlugin and PostBackProc both
    ''' hand their work to this object.
    ''' </summary>
    Public pluginpage As WebPage
    ''' <summary>
    ''' Upper bound for the area numbers used by the plug-in. InitIO requests areas up to this count
    ''' from the panel, and ActionBuildUI lists the child devices "area1" through "area" &amp;
    ''' MAXAREAS.
    ''' </summary>
    Public MAXAREAS As Integer = 8
	
	''' <summary>
	''' Six slots, indexes 0 to 5. Search reads slot 4 as the value of its first result.
	''' </summary>
	Private Zone(5) As String
	''' <summary>
	''' Device object that Search returns as the object of its device result, together with the
	''' device's name.
	''' </summary>
	Private OneOfMyDevices As New Scheduler.Classes.DeviceClass
	Private configcalls As Integer


    ''' <summary>
    ''' Filled by U_Get_Control_Info from a posted control name. Every numeric field starts at -1,
    ''' and Decoded stays False unless the name contained an underscore.
    ''' </summary>
    Public Structure EventWebControlInfo
        Public Decoded As Boolean
        Public EventTriggerGroupID As Integer
        Public GroupID As Integer
        Public EvRef As Integer
        Public TriggerORActionID As Integer
        Public Name_or_ID As String
        Public Additional As String
    End Structure

    ''' <summary>
    ''' colTrigs and colActs are synchronized wrappers around the _Sync lists, so concurrent callers
    ''' should go through the wrappers. colZones is a plain SortedList, which is why
    ''' displayZoneStatusChange locks it before reading.
    ''' </summary>
    Public Sub New()
        colTrigs_Sync = New SortedList
        colTrigs = SortedList.Synchronized(colTrigs_Sync)
        colActs_Sync = New SortedList
        colActs = SortedList.Synchronized(colActs_Sync)
        colZones = New SortedList
    End Sub

    '---------------------------------------------------------------------------
    ' HAI PLUGIN PROCEDURES
    '---------------------------------------------------------------------------
	
    Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
    End Sub

    ''' <summary>
    ''' Returns the same three entries whatever SearchString and RegEx hold: a string result, a URL
    ''' result pointing at this plug-in's page name, and an object result for OneOfMyDevices.
    ''' </summary>
    Public Function Search(SearchString As String, RegEx As Boolean) As SearchReturn() Implements HomeSeerAPI.IPlugInAPI.Search
        Dim Results As New List(Of SearchReturn)
        Dim oneResult As New SearchReturn
        
		'build your search result listing.  add as many results to the list as you see fit.

        'this is the most basic result you can send back.  can include more detail.
        oneResult = Nothing
        oneResult.RType = eSearchReturn.r_String_Other
        oneResult.RDescription = "Found in the zone description for zone 4"
        oneResult.RValue = Zone(4)
        Results.Add(oneResult)

        'fake a result with a possible URL so the user can be taken directly to the match
        oneResult = Nothing
        oneResult.RType = eSearchReturn.r_URL 'if result goes off to an external site, use this
        ' Builds the same page name that InitIO registers, "HAI" followed by the instance name, so
        ' the URL result opens the plug-in page.
        oneResult.RValue = "HAI" & Util.instance
        Results.Add(oneResult)

        'fake a result that points to a device in homeseer.  clicking on the search result will
        'take user directly to that device
        oneResult = Nothing
        oneResult.RType = eSearchReturn.r_Object
        oneResult.RDescription = "Found in a device."
        ' Ref(hs) resolves the device's reference number, and DeviceName turns that reference into
        ' the name shown as the result text.
        oneResult.RValue = Util.hs.DeviceName(Me.OneOfMyDevices.Ref(Util.hs))
        oneResult.RObject = Me.OneOfMyDevices
        Results.Add(oneResult)

        Return Results.ToArray
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    '''<Summary>
    '''Pulgin function gets the value of the property named proc and passes in the parms values
    '''</Summary>

    Public Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginFunction
        Try
            Dim mi As System.Reflection.MethodInfo
            Dim t As Type

            t = Me.GetType()

            ' GetMethod with only a name matches public instance or static methods, and the match
            ' is case-sensitive. A name shared by several overloads throws
            ' AmbiguousMatchException, which the Catch below turns into a logged error.
            mi = t.GetMethod(proc)
            If mi Is Nothing Then
                Log("Method " & proc & " does not exist in this plugin.", LogType.LOG_TYPE_ERROR)
                Return Nothing
            End If
            Return mi.Invoke(Me, parms)
        Catch ex As Exception
            Log("Error in PluginProc: " & ex.Message, LogType.LOG_TYPE_ERROR)
        End Try
        Return Nothing
    End Function
    
    '''<Summary>
    '''Returns the value of a property named proc for this plugin
    '''</Summary>

    Public Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginPropertyGet
        Try
            Dim pi As System.Reflection.PropertyInfo
            Dim t As Type

            t = Me.GetType()

            pi = t.GetProperty(proc)
            If pi Is Nothing Then
                Log("Method " & proc & " does not exist in this plugin.", LogType.LOG_TYPE_ERROR)
                Return Nothing
            End If
            ' Passes no index arguments, so only properties without parameters can be read.
            ' Indexed properties such as ActionName or TriggerName throw here and end up in the
            ' Catch.
            Return pi.GetValue(Me, Nothing)
        Catch ex As Exception
            Log("Error in PluginProc: " & ex.Message, LogType.LOG_TYPE_ERROR)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes value into the public property named by proc. A read-only property, such as Name,
    ''' makes SetValue throw, and the error is logged rather than raised.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements HomeSeerAPI.IPlugInAPI.PluginPropertySet
        Try
            Dim pi As System.Reflection.PropertyInfo
            Dim t As Type

            t = Me.GetType()

            pi = t.GetProperty(proc)
            If pi Is Nothing Then
                Log("Property " & proc & " does not exist in this plugin.", LogType.LOG_TYPE_ERROR)
                Exit Sub
            End If
            pi.SetValue(Me, value, Nothing)
        Catch ex As Exception
            Log("Error in PluginPropertySet: " & ex.Message, LogType.LOG_TYPE_ERROR)
        End Try
    End Sub

    Public ReadOnly Property Name() As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            ' The same text is used as the plug-in name in RegisterPage, the page descriptors and
            ' callback.GetTriggers, so these names have to stay in step.
            Name = "HAI"
        End Get
    End Property

    Public Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function

    Public Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        Return 1
    End Function

    Public ReadOnly Property SupportsHS2() As Boolean Implements IPlugInAPI.SupportsHS2
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HSCOMPort() As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    Public Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements HomeSeerAPI.IPlugInAPI.InstanceFriendlyName
        ' Hands back the field set at construction, "HAI" unless something changes it before
        ' HomeSeer asks.
        Return OurInstanceFriendlyName
    End Function

    Private Sub AccessPlugin()
    End Sub


    ''' <summary>
    ''' Returns "" when startup succeeds and also when no panel is connected. Only an exception
    ''' produces a non-empty result, which carries the error text back to HomeSeer. The steps run in
    ''' a fixed order: pages and links, restored triggers, devices, panel connection, configuration
    ''' load, zone synchronization, trigger thread, and finally the value-change callback.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IPlugInAPI.InitIO
        Try
            ' **** IMPORTANT INFORMATION FOR INTEGRATION WITH HAI
            ' **** HAI communication is asynchronous, so requests and often empty immediately without data
            ' **** results are returned through the appropriate HSPI.xxx events.
            ' **** Debugging in plugin requires inserting Msgbox("xxx") inside the event handler.

            pluginpage = New WebPage("HAI")

            ' With no instance name the page is registered as plain "HAI". Otherwise the instance
            ' name is appended, so each instance gets its own page name, matching the wpd.link
            ' values set below.
            If (instance = "") Then
                hs.RegisterPage("HAI", "HAI", instance)
            Else
                hs.RegisterPage("HAI" & instance, "HAI", instance)
            End If

            ' config link
            Dim wpd As HomeSeerAPI.WebPageDesc = New HomeSeerAPI.WebPageDesc()
            ' The config link and the plug-in page link below both use "HAI" & instance as their
            ' link. Both menu entries therefore open the same registered page, which GetPagePlugin
            ' serves.
            wpd.link = "HAI" & instance
            If (instance <> "") Then
                wpd.linktext = "HAI Config instance " & instance
            Else
                wpd.linktext = "HAI Config"
            End If
            wpd.page_title = "HAI Config"
            wpd.plugInName = "HAI"
            wpd.plugInInstance = instance

            callback.RegisterConfigLink(wpd)


            ' page link
            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.link = "HAI" & instance
            If (instance <> "") Then
                wpd.linktext = "HAI Page instance " & instance
            Else
                wpd.linktext = "HAI Plugin Page"
            End If
            wpd.page_title = "HAI Plugin Page"
            wpd.plugInName = "HAI"
            wpd.plugInInstance = instance

            callback.RegisterLink(wpd)

            ' restore any triggers used by this plugin
            Dim Trig As Classes.ZoneTrigger = Nothing
            Dim TrigInfos() As HomeSeerAPI.IPlugInAPI.strTrigActInfo
            ' A failure to fetch the stored triggers is treated the same as having none, so
            ' startup carries on.
            Try
                TrigInfos = callback.GetTriggers("HAI")
            Catch ex As Exception
                TrigInfos = Nothing
            End Try
            If Not TrigInfos Is Nothing AndAlso TrigInfos.Count > 0 Then
	          
				' Each stored trigger is rebuilt only if ValidTrigInfo accepts it, which requires
				' evRef above 0 and TANumber 1. GetTrigs then reconstructs the ZoneTrigger, and
				' Add_Update_Trigger files it in colTrigs under "K" followed by its UID.
				For Each triggerInfo As IPlugInAPI.strTrigActInfo In TrigInfos
                    ' Every stored trigger is logged under the "HAI Warning" heading, including
                    ' ones that are later rejected.
                    hs.WriteLog("HAI Warning", "Got Trigger: EvRef=" & triggerInfo.evRef.ToString & ", Trig/SubTrig=" & triggerInfo.TANumber.ToString & "/" & triggerInfo.SubTANumber.ToString & ", UID=" & triggerInfo.UID.ToString)
					If ValidTrigInfo(triggerInfo) = True Then
                        Dim rTrig As New Util.strTrigger
                        rTrig = GetTrigs(triggerInfo, triggerInfo.DataIn)
                        If rTrig.Result = True Then
                            If rTrig.WhichTrigger <> Util.eTriggerType.Unknown Then
                                If rTrig.WhichTrigger = Util.eTriggerType.ZoneStatus Then
                                    Try
                                        ' The assignment converts the Object held in TrigObj to
                                        ' ZoneTrigger at run time. Any other type throws, and the
                                        ' Catch leaves Trig as Nothing so nothing gets stored.
                                        Trig = rTrig.TrigObj
                                    Catch ex As Exception
                                        Trig = Nothing
                                    End Try
                                    If Not Trig Is Nothing Then
                                        Add_Update_Trigger(Trig)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
			
			
            ' Runs whether or not a panel is configured, before the parent device reference is
            ' looked up and before the HAI object exists.
            Find_Create_Devices()

            ' Done handling triggers

            gparentDeviceRef = findParentDeviceRef()
			
			'Create instance of HAI object
            objHAI = New HAI_v2

            ' With a new, unconfigured setup, no handlers are attached and no connection is
            ' attempted.
            If objHAI.bNewConfiguration = True Then
                Log("No panels are configured. Configure your panel, then restart the plugin...", LogType.LOG_TYPE_DEBUG)
            Else
                ' The handlers are attached before Connect, so events the panel raises during the
                ' handshake and the area requests below already reach the display methods.
                AddHandler objHAI.GotControllerInfo, AddressOf displayControllerInfo
                AddHandler objHAI.gotLog, AddressOf displayLog
                AddHandler objHAI.GotSingleArea, AddressOf displayArea
                AddHandler objHAI.GotAreaSecurityStatusChange, AddressOf displayAreaSecurityStatusChange
                AddHandler objHAI.GotZoneStatusChange, AddressOf displayZoneStatusChange

                'changes to the HAI.ini file MUST be done through the config setup page in HS plugins
                ' hai_commandWait is only to be toggled in the INI if your panel is old and slow 
                objHAI.Connect(hs.GetINISetting("config", "hai_address", "", INIFILE), _
                               CInt(hs.GetINISetting("config", "hai_port", "0", INIFILE)), _
                               hs.GetINISetting("config", "hai_key1", "", INIFILE), _
                               hs.GetINISetting("config", "hai_key2", "", INIFILE), _
                               hs.GetINISetting("config", "hai_protocol", "TCP", INIFILE))
                ' this will wait for various communication handshakes to complete between HomeSeer and the HAI panel before continuing
                Threading.Thread.Sleep(CInt(hs.GetINISetting("config", "hai_commandWait", "3000", INIFILE)))

                ' The connection state is checked only after the first wait has passed. When
                ' connected, notifications are enabled, and then areas 1 to MAXAREAS are
                ' requested. Their replies arrive asynchronously through GotSingleArea and
                ' displayArea.
                If objHAI.isConnected = True Then
                    objHAI.EnableNotifications()
                    ' this will wait for various communication handshakes to complete between HomeSeer and the HAI panel before continuing
                    Threading.Thread.Sleep(CInt(hs.GetINISetting("config", "hai_commandWait", "3000", INIFILE)))

                    objHAI.GetAllAreas(MAXAREAS)
                    ' this will wait for various communication handshakes to complete between HomeSeer and the HAI panel before continuing
                    Threading.Thread.Sleep(CInt(hs.GetINISetting("config", "hai_commandWait", "3000", INIFILE)))
                Else
                    Log("Panel setup is missing from config file (HAI.ini). Configure your panel in the HS Plugins page, then restart the plugin.", LogType.LOG_TYPE_DEBUG)
                End If

                'changes to the HAI.ini file MUST be done through the config setup page in HS plugins
                If hs.GetINISetting("config", "useMySQL", "False", INIFILE).ToUpper = "TRUE" Then
                    ' Arguments are database name, host, port, user and password, each with the
                    ' default shown. The last one is the mysql_dbroot setting passed through
                    ' Crypto.Decrypt, and its default is the Crypto.Encrypt form of "root" made
                    ' with the same key.
                    objDBUtil = New DBUtil(hs.GetINISetting("config", "mysql_dbName", "hai", INIFILE), _
                                           hs.GetINISetting("config", "mysql_dbHost", "127.0.0.1", INIFILE), _
                                           hs.GetINISetting("config", "mysql_dbPort", "3306", INIFILE), _
                                           hs.GetINISetting("config", "mysql_dbUser", "hai", INIFILE), _
                                           hs.GetINISetting("config", "mysql_dbPass", "hai", INIFILE), _
                                           Crypto.Decrypt(hs.GetINISetting("config", "mysql_dbroot", Crypto.Encrypt("root", "CHANGE_ME_HASH_KEY"), INIFILE), "CHANGE_ME_HASH_KEY"))

                    ' Global flag that tells the rest of the plug-in that a DBUtil has been
                    ' created.
                    gUseMYSQL = True

                End If
            End If

            ' With no panel configured, or one that can't be reached or refuses the key, nothing
            ' will load: the reason is logged above and the plug-in goes on serving its page.
            If objHAI.isConnected = False Then Return ""

            Log("Requesting Configuration info from HAI Panel...", LogType.LOG_TYPE_DEBUG)
            ' ReadConfig only sends the request; HAI_v2 fills in the configuration asynchronously.
            ' The empty loop keeps InitIO from returning until HAI_v2 sets isPanelConfigLoaded.
            objHAI.ReadConfig()
            While objHAI.isPanelConfigLoaded = False
                '-- pause until HAI panel is connected and all config info is loaded
            End While

            Log("Configuration retrieved.", LogType.LOG_TYPE_DEBUG)
            Log("Synchronizing HAI zones with HomeSeer...", LogType.LOG_TYPE_DEBUG)
            ' Zone status is requested only after the panel configuration has loaded, and InitIO
            ' again waits until HAI_v2 sets isZoneConfigLoaded.
            objHAI.RequestZoneStatus()
            While objHAI.isZoneConfigLoaded = False
                '-- pause until HAI panel and all zone status details are loaded
            End While

            ' SynchronizeZones runs only after both loading loops have finished, so the zone
            ' details it works from are complete.
            SynchronizeZones()
            Log("Synchronization complete.", LogType.LOG_TYPE_DEBUG)


            'Start the HAI trigger handling thread
            Log("Starting trigger thread...", LogType.LOG_TYPE_DEBUG)
            ' The trigger thread starts only after the zones are synchronized.
            Trig_Start()
            Log("Trigger thread started.", LogType.LOG_TYPE_DEBUG)

            ' Asks HomeSeer to call HSEvent on device value changes. HSEvent takes no action on
            ' them as written.
            callback.RegisterEventCB(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, "HAI", "")
        Catch ex As Exception
            bShutDown = True
            Console.WriteLine("InitIO: " & ex.Message)
            Log("InitIO: " & ex.Message, LogType.LOG_TYPE_DEBUG)
            Return "Error on InitIO: " & ex.Message
        End Try
        bShutDown = False
        Return ""
    End Function

    ''' <summary>
    ''' Handler for GotZoneStatusChange. Only the one HomeSeer device mapped to this zone is
    ''' updated.
    ''' </summary>
    Public Sub displayZoneStatusChange(ByVal zoneNumber As Integer)
        Log("--> Zone " & zoneNumber & " changed status.  Updating Homeseer...", LogType.LOG_TYPE_DEBUG)
        ' only update the matching zone device in  Homeseer

        Dim aZone As Classes.Zone

        SyncLock colZones
            ' The SortedList indexer looks up by key, so zoneNumber must match the key under which
            ' the zone was stored in colZones. The lock covers only the lookup; the zone's fields
            ' are read after the lock is released.
            aZone = colZones(zoneNumber)
        End SyncLock

        ' Writes the numeric status, then the display text, then a last-change time of Now, all on
        ' the device whose reference is stored on the zone object.
        hs.SetDeviceValueByRef(aZone.hsDeviceRef, aZone.status, True)
        hs.SetDeviceString(aZone.hsDeviceRef, aZone.statusText, True)
        hs.SetDeviceLastChange(aZone.hsDeviceRef, Now())
    End Sub

    ''' <summary>
    ''' Shared by displayArea and displayAreaSecurityStatusChange. The child-device key is built as
    ''' "area" plus the number, so area 3 maps to "area3". An area without a child device is only
    ''' logged.
    ''' </summary>
    Public Sub UpdateHomeSeerAreas(ByVal areaNumber As Integer, ByVal areaName As String, ByVal areaMode As String)

        Dim x As String = "area" & areaNumber
        If colChildDevices.ContainsKey(x) Then
            ' The panel mode is written twice: as text from GetAlarmModeText and as the numeric
            ' value from GetAlarmMode.
            hs.SetDeviceString(colChildDevices(x), objHAI.GetAlarmModeText(areaMode), True)
            hs.SetDeviceValueByRef(colChildDevices(x), objHAI.GetAlarmMode(areaMode), True)
            ' The panel's area name becomes the device's Location. ActionBuildUI and
            ' ActionFormatUI later read it back as the area's display name. SaveEventsDevices
            ' persists the change.
            CType(hs.GetDeviceByRef(colChildDevices(x)), Scheduler.Classes.DeviceClass).Location(hs) = areaName
            hs.SaveEventsDevices()
        Else
            Log("there was no key found for [" & x & "]", LogType.LOG_TYPE_DEBUG)
        End If

    End Sub
        
    Public Sub displayAreaSecurityStatusChange(ByVal areaNumber As Integer, ByVal areaName As String, ByVal areaMode As String)
        UpdateHomeSeerAreas(areaNumber, areaName, areaMode)
    End Sub

    Public Sub displayArea(ByVal areaNumber As Integer, ByVal areaName As String, ByVal areaMode As String)
        UpdateHomeSeerAreas(areaNumber, areaName, areaMode)
    End Sub

    ''' <summary>
    ''' Handler for gotLog. The log text it receives is discarded.
    ''' </summary>
    Public Sub displayLog(ByVal s1 As String)
    End Sub

    ''' <summary>
    ''' Writes the model text and the version text, joined by one space, onto the parent device
    ''' found during InitIO.
    ''' </summary>
    Public Sub displayControllerInfo(ByVal modelText As String, ByVal versionText As String)
        Util.updateParentDeviceRef(gparentDeviceRef, modelText & " " & versionText, True)
    End Sub

    'Returns the HTML configuration page for a given HAI device in HomeSeer
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements HomeSeerAPI.IPlugInAPI.ConfigDevice
        Dim stb As New StringBuilder

        Log("ConfigDevice called...", LogType.LOG_TYPE_DEBUG)
        'this function should return the html needed to configure a device. whether it is used or not depends on the setting of the flag 'supportsconfigdevice'.
        'look at the examples to see how to make some standard controls that will give you a pleasing look when building the config page. if you don't use the standard controls,
        'once homeseer windows configuration is phased out, this page will look out of place.
        Return stb.ToString
    End Function

    ''' <summary>
    ''' The posted data is logged and parsed into parts, but no value is taken from it. CallbackOnce
    ''' is returned for every post.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost
        Log("ConfigDevicePost: " & data, LogType.LOG_TYPE_INFO)
        Dim parts As NameValueCollection = HttpUtility.ParseQueryString(data)

        Return HomeSeerAPI.Enums.ConfigDevicePostReturn.CallbackOnce
    End Function

    Public Function GenPage(ByVal link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage
        ' not currently called
        Return "Generated from GenPage in plugin HAI"
    End Function

    Public Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        ' currently not called
        Return ""
    End Function

    ''' <summary>
    ''' The page name, user, rights and query string are passed through to the WebPage created in
    ''' InitIO.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        Return pluginpage.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    ''' <summary>
    ''' Logs the posted data, then lets the WebPage built in InitIO handle the post and produce the
    ''' reply.
    ''' </summary>
    Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc
        Log("PostBackProc: " & data, LogType.LOG_TYPE_DEBUG)
        Return pluginpage.postBackProc(pageName, data, user, userRights)
    End Function

    ''' <summary>
    ''' Both branches are empty, so the VALUE_CHANGE callback registered at the end of InitIO has no
    ''' effect.
    ''' </summary>
    Public Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        Select Case EventType
            Case HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE
            Case Else
        End Select
        ' custom event handling for plugin events like watching for device changes,
        'setstatus, string_action (only valid for interface types not used here) or
        ' enable/disable events (older method not supported in hs3 anymore)
    End Sub

    ''' <summary>
    ''' Reports OK on every call, whatever the state of the panel connection.
    ''' </summary>
    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        Dim es As New HomeSeerAPI.IPlugInAPI.strInterfaceStatus 'return status
        es.intStatus = HomeSeerAPI.IPlugInAPI.enumInterfaceStatus.OK
        Return es  'return ok
    End Function

    ''' <summary>
    ''' Reports Device_Not_Found for every reference. Device values are set by the panel event
    ''' handlers instead.
    ''' </summary>
    Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IPlugInAPI.PollDevice
        Log("PollDevice", LogType.LOG_TYPE_INFO)
        ' not used in this plug-in
        Dim res As HomeSeerAPI.IPlugInAPI.PollResultInfo
        res.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Not_Found
        Return res
        'HAI plug-in has no pollable devices.
        ' device updates are acheived via incoming keypad events from the HAI system via serial
        ' no polling required.
    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function


    ''' <summary>
    ''' Called when a user controls a plug-in device. For each control, the value and its command
    ''' text are written to the device before any command goes to the panel. Then the matching arm
    ''' or disarm call is sent for the area.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of HomeSeerAPI.CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti

        ' sends a set command from HomeSeer to the device managed by this plug-in
        ' runs through everything the toggle list of commands to HAI
        ' any additional commands need coded here

        For Each ctr As CAPI.CAPIControl In colSend
            Log("SetIOMulti set value: " & ctr.ControlValue.ToString & "->ref:" & ctr.Ref.ToString, LogType.LOG_TYPE_DEBUG)
            ' The device's name supplies the area number in the calls below.
            Dim oDev As Scheduler.Classes.DeviceClass = CType(hs.GetDeviceByRef(ctr.Ref), Scheduler.Classes.DeviceClass)
            hs.SetDeviceValueByRef(ctr.Ref, ctr.ControlValue, True)
            hs.SetDeviceString(ctr.Ref, objHAI.GetAlarmCommandText(CInt(ctr.ControlValue)), True)

            ' The area number is the device name's last character, so a device named "... 3"
            ' targets area 3. Only areas 1 to 9 can be named this way, and a name ending in a
            ' non-digit makes CInt throw. A value matching no command still updates the device but
            ' sends nothing to the panel.
            Select Case CInt(ctr.ControlValue)
                Case Enums.eHAI_ALARM_COMMAND.AWAY
                    Call objHAI.ArmAway(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.DISARM
                    Call objHAI.Disarm(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.DAY
                    Call objHAI.ArmDay(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.DAYINSTANT
                    Call objHAI.ArmDayInstant(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.NIGHT
                    Call objHAI.ArmNight(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.NIGHTDELAYED
                    Call objHAI.ArmNightDelayed(CInt(Right(oDev.Name(hs), 1)))
                Case Enums.eHAI_ALARM_COMMAND.VACATION
                    Call objHAI.ArmVacation(CInt(Right(oDev.Name(hs), 1)))
            End Select

        Next
    End Sub

    ''' <summary>
    ''' Raises the shared shutdown flag, then waits 15 seconds through hs.WaitSecs before returning
    ''' to HomeSeer.
    ''' </summary>
    Public Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO

        'called when homeseer is shutting down and also when a plugin is manually stopped or homeseer is restarting/shutting down.
        ' wait for any active events to clear 
        HSPI.bShutDown = True
        hs.WaitSecs(15)
    End Sub

    Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
        Return True
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return True
    End Function


    ''' <summary>
    ''' ActionName names actions 1 and 2. ValidAct also accepts 3, which ActionBuildUI renders as a
    ''' zone list.
    ''' </summary>
    Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
        'returns the number of different types of actions that. if you don't provide at least one, the whole plugin will not appear in the actions list.
        Return 2
        'how many different (unique) action message can this plug-in send
        ' how many commands can you execute from the system events page for this plug-in
    End Function

    ''' <summary>
    ''' Value stored by HomeSeer in mvarActionAdvanced. Nothing else in this class reads it.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionAdvancedMode
        'advanced mode means that in the ui generated, all devices are shown, otherwise only devices associated with this plugin are shown
        Get
            Return mvarActionAdvanced
        End Get
        Set(ByVal value As Boolean)
            mvarActionAdvanced = value
        End Set
    End Property
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' Control IDs are a base name followed by sUnique. U_Get_Control_Info later treats the text
    ''' before the first underscore as the name matched in ActionProcessPostUI, so these base names
    ''' must not contain underscores. The action object comes from GetActs, so stored selections
    ''' reappear.
    ''' </summary>
    Public Function ActionBuildUI(sUnique As String, ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionBuildUI
        Dim stb As New Text.StringBuilder

        If ValidAct(ActInfo.TANumber) Then

            Select Case ActInfo.TANumber
                ' Zones are listed only while ZoneId is unset; a configured zone action renders an
                ' empty drop list. Each entry shows the zone name and posts the zone ID.
                Case Is = 3
                    Dim ac As Util.strAction = GetActs(ActInfo, ActInfo.DataIn)
                    Dim act As Classes.ZoneAction = Nothing
                    Dim z As Classes.Zone = Nothing
                    act = ac.ActObj
                    Dim drpZoneList As New clsJQuery.jqDropList("ZoneActionList" & sUnique, "Events", True)
                    If act.ZoneId <= 0 Then
                        drpZoneList.AddItem("(Not Set)", "0", True)
                        For ZoneIndex As Integer = 0 To colZones.Count - 1
                            z = colZones.Item(ZoneIndex)
                            drpZoneList.AddItem(z.name, z.zoneId, False)
                        Next
                    End If

                    stb.Append(drpZoneList.Build)
                ' The box is checked when the stored Drift is 1. ActionProcessPostUI sets Drift to
                ' 1 only when the posted value is "checked".
                Case Is = 2
                    Dim ac2 As Util.strAction = GetActs(ActInfo, ActInfo.DataIn)
                    Dim act As Classes.PanelClockAction = Nothing
                    act = ac2.ActObj
                    Dim tt As New clsJQuery.jqToolTip("Synch your panel with the system clock.  The timezone in the panel will be used.")
                    Dim cb As New clsJQuery.jqCheckBox("PanelSynch" & sUnique, "Synch panel clock with system clock?", "Events", True, True)
                    If act.Drift = 1 Then
                        cb.checked = True
                    Else
                        cb.checked = False
                    End If
                    stb.Append(cb.Build & "&nbsp;&nbsp;" & tt.build)
                Case Is = 1
                    Dim ac1 As Util.strAction = GetActs(ActInfo, ActInfo.DataIn)
                    ' The area and command lists are rendered only when GetActs succeeded with an
                    ' AreaAction; otherwise this case adds nothing.
                    If ac1.Result AndAlso ac1.WhichAction = Util.eActionType.AreaAction AndAlso Not ac1.ActObj Is Nothing Then
                        Dim DropListAction As New clsJQuery.jqDropList("AreaActionList" & sUnique, "Events", True)
                        Dim DropListCommand As New clsJQuery.jqDropList("AreaCommandList" & sUnique, "Events", True)

                        Dim act As Classes.AreaAction = Nothing
                        act = ac1.ActObj
                        If act.AreaId <= 0 Then
                            'HomeSeer presently shows events with unconfigured or misconfigured devices on the events page
                            'including the plugin first action which is designated as Configure or WANTS Confirm these events
                            'may need to be cleared but shouldn’t be are not given focus in homeseer and user can clearly see what 
                            'is yet to be configured
                            DropListAction.AddItem("(Not Set)", "0", True)
                            ' Each area that has a child device is listed under its Location,
                            ' which UpdateHomeSeerAreas sets to the panel's area name, and posts
                            ' its number. An area 2 device located "Upstairs" gives the entry
                            ' "Upstairs" with value "2".
                            For i As Integer = 1 To MAXAREAS
                                'instead of always using the area# as the reference a friendly name can be displayed while saving the area# as the value
                                Dim x As String = "area" & i
                                If colChildDevices.ContainsKey(x) Then
                                    '-- pull the device id from the child device array and from that pull the device name.
                                    Dim dd As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(colChildDevices(x))
                                    DropListAction.AddItem(dd.Location(hs), CStr(i), False)
                                End If
                            Next i
                            stb.Append("Select an Area:" & DropListAction.Build)
                        Else
                            DropListAction.AddItem("(Not Set)", "0", False)
                            For i As Integer = 1 To MAXAREAS
                                'instead of always using the area# as the reference a friendly name can be displayed while saving the area# as the value
                                Dim x As String = "area" & i
                                If colChildDevices.ContainsKey(x) Then
                                    Dim dd As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(colChildDevices(x))
                                    ' The entry whose number equals the stored AreaId is marked as
                                    ' selected.
                                    DropListAction.AddItem(dd.Location(hs), CStr(i), i = act.AreaId)
                                End If
                            Next i
                            stb.Append("Select an Area:" & DropListAction.Build)
                        End If
                        If act.AreaCommand <= 0 Then
                            DropListCommand.AddItem("(Not Set)", "0", True)
                            ' The posted values come from eHAI_ALARM_COMMAND. The trailing numbers
                            ' give the values HandleAction and SetIOMulti expect: Disarm 1 through
                            ' Arm Night Delayed 7.
                            DropListCommand.AddItem("Disarm", CStr(Enums.eHAI_ALARM_COMMAND.DISARM), False) '1
                            DropListCommand.AddItem("Arm Day", CStr(Enums.eHAI_ALARM_COMMAND.DAY), False) '2
                            DropListCommand.AddItem("Arm Night", CStr(Enums.eHAI_ALARM_COMMAND.NIGHT), False) '3
                            DropListCommand.AddItem("Arm Away", CStr(Enums.eHAI_ALARM_COMMAND.AWAY), False) '4
                            DropListCommand.AddItem("Arm Vacation", CStr(Enums.eHAI_ALARM_COMMAND.VACATION), False) '5
                            DropListCommand.AddItem("Arm Day Instant", CStr(Enums.eHAI_ALARM_COMMAND.DAYINSTANT), False) '6
                            DropListCommand.AddItem("Arm Night Delayed", CStr(Enums.eHAI_ALARM_COMMAND.NIGHTDELAYED), False) '7
                            stb.Append("<br>Select Alarm Command:" & DropListCommand.Build)
                        Else
                            DropListCommand.AddItem("(Not Set)", "0", True)
                            DropListCommand.AddItem("Disarm", CStr(Enums.eHAI_ALARM_COMMAND.DISARM), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.DISARM) '1
                            DropListCommand.AddItem("Arm Day", CStr(Enums.eHAI_ALARM_COMMAND.DAY), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.DAY) '2
                            DropListCommand.AddItem("Arm Night", CStr(Enums.eHAI_ALARM_COMMAND.NIGHT), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.NIGHT) '3
                            DropListCommand.AddItem("Arm Away", CStr(Enums.eHAI_ALARM_COMMAND.AWAY), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.AWAY) '4
                            DropListCommand.AddItem("Arm Vacation", CStr(Enums.eHAI_ALARM_COMMAND.VACATION), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.VACATION) '5
                            DropListCommand.AddItem("Arm Day Instant", CStr(Enums.eHAI_ALARM_COMMAND.DAYINSTANT), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.DAYINSTANT) '6
                            DropListCommand.AddItem("Arm Night Delayed", CStr(Enums.eHAI_ALARM_COMMAND.NIGHTDELAYED), act.AreaCommand = Enums.eHAI_ALARM_COMMAND.NIGHTDELAYED) '7
                            stb.Append("<br>Select Alarm Command:" & DropListCommand.Build)
                        End If
                    End If
            End Select
        Else
            ' Returned for any action number outside 1 to 3.
            Return "Error, Action number for plug-in HAI was not set."
        End If
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Judges the action from TANumber and SubTANumber alone and never reads the stored data.
    ''' Action 2 counts as configured when SubTANumber is 1, which ActionProcessPostUI sets when the
    ''' box is checked. Action 1 counts when SubTANumber is above 0. Action 3 never counts as
    ''' configured.
    ''' </summary>
    Public Function ActionConfigured(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
        ' return true if all conditions are met and the action is completely configured by the user
        ' on the generated UI in ActionBuildUI
        Dim stat As Boolean = False
        If ValidAct(ActInfo.TANumber) Then
            ' In ValidSubAct, And binds tighter than Or, so the test reads (2 and sub = 1) or (1
            ' and sub > 0).
            stat = ValidSubAct(ActInfo.TANumber, ActInfo.SubTANumber)
        Else
            stat = False
        End If
        Log("ActionConfigured TANumber=[" & ActInfo.TANumber & "]  SubTANumber=[" & ActInfo.SubTANumber & "]  b=[" & stat & "]", LogType.LOG_TYPE_DEBUG)
        Return stat
    End Function

    ''' <summary>
    ''' The ActInfo argument is not consulted; only the device reference held in MyDevice makes this
    ''' return True.
    ''' </summary>
    Public Function ActionReferencesDevice(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
        'return true if the device is used by this action
        Log("ActionReferencesDevice called dvref=[" & dvRef & "]  MyDevice=[" & MyDevice & "]", LogType.LOG_TYPE_DEBUG)
        If dvRef = MyDevice Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Text for the events page, built from the action rebuilt by GetActs. Any action number other
    ''' than 1 or 2 gives an empty string.
    ''' </summary>
    Public Function ActionFormatUI(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
        'Returns a description that is used to describe the current event action/s

        Dim stb As New Text.StringBuilder
        Dim act As New Util.strAction
        Dim strDeviceName As String
        Log("ActionFormatUI: TANumber=[" & ActInfo.TANumber & "]", LogType.LOG_TYPE_DEBUG)
        If ActInfo.TANumber = 2 Then
            act = GetActs(ActInfo, ActInfo.DataIn)
            Dim a As Classes.PanelClockAction = Nothing
            a = act.ActObj
            ' A stored Drift of 0, which is what an unchecked box saves, produces the "Invalid
            ' drift value." text.
            If a.Drift > 0 Then
                stb.Append("Synch panel clock with server clock. Panel timezone will be used.")
            Else
                stb.Append("Invalid drift value.")
            End If
        End If
        If ActInfo.TANumber = 1 Then
            act = GetActs(ActInfo, ActInfo.DataIn)
            Dim a As Classes.AreaAction = Nothing
            a = act.ActObj
            ' The area and command parts are appended independently, so a half-configured action
            ' reads "Set <area>" or " to <command>". The area device is looked up in
            ' colChildDevices under "area" & AreaId; an area with no device is left out.
            If a.AreaId > 0 AndAlso colChildDevices.ContainsKey("area" & a.AreaId) Then
                strDeviceName = "area" & a.AreaId
                Dim oDev As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(colChildDevices(strDeviceName))
                stb.Append("Set " & oDev.Location(hs))
            End If
            If a.AreaCommand > 0 Then
                ' GetAlarmCommandText turns the stored command number into its wording. With
                ' AreaId 2 located "Upstairs" and command 4, the text reads "Set Upstairs to "
                ' followed by the text for Away.
                stb.Append(" to " & objHAI.GetAlarmCommandText(a.AreaCommand))
            End If
            If a.AreaId <= 0 And a.AreaCommand <= 0 Then
                stb.Append("No panel actions have been set yet.")
            End If
        End If
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Action 3 passes ValidAct but has no name here, so it gets "".
    ''' </summary>
    Public ReadOnly Property ActionName(ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
        Get
            If Not ValidAct(ActionNumber) Then Return ""
            Select Case ActionNumber
                Case Is = 1
                    Return "HAI: Arm/Disarm Area"
                Case Is = 2
                    Return "HAI: Synch Panel Clock"
            End Select
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Takes the values the event editor posted and returns updated action data. DataOut starts as
    ''' the incoming DataIn, so a post that changes nothing keeps the stored bytes. A blank sResult
    ''' signals success, and any text in it is an error message.
    ''' </summary>
    Public Function ActionProcessPostUI(PostData As NameValueCollection, ActInfoIN As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.ActionProcessPostUI
        Log("ActionProcessPostUI", LogType.LOG_TYPE_DEBUG)
        Dim mr As New HomeSeerAPI.IPlugInAPI.strMultiReturn
        mr.sResult = "" 'return a blank string to indicate success
        mr.DataOut = ActInfoIN.DataIn
        mr.TrigActInfo = ActInfoIN
        Dim idx As Integer
        Dim sKey As String
        Dim sValue As String
        Dim sbErr As Text.StringBuilder
        Dim ac As Classes.AreaAction
        Dim acz As Classes.PanelClockAction
        Dim err As String
        Dim ctrl As EventWebControlInfo
        Dim aa As Util.strAction
        If PostData Is Nothing Then Return mr
        If PostData.Count < 1 Then Return mr

        sbErr = New Text.StringBuilder
        ac = Nothing
        acz = Nothing
        err = ""
        Dim HAIactionNumber As Integer = -1
        Dim areaNumber As Integer = -1
        Dim DRIFTItemIncr As Integer
        Try

            For idx = 0 To PostData.Count - 1
                sKey = PostData.GetKey(idx)
                sValue = PostData.Item(sKey).Trim

                If sKey Is Nothing Then Continue For
                If String.IsNullOrEmpty(sKey.Trim) Then Continue For

                ' For a key of "id", the control name is in the value, so the value is decoded
                ' instead of the key.
                If sKey.Trim = "id" Then
                    ctrl = U_Get_Control_Info(sValue.Trim)
                Else
                    ctrl = U_Get_Control_Info(sKey.Trim)
                End If

                If ctrl.Decoded = False Then Continue For

                ' Only controls belonging to this event are applied. A name without a numeric part
                ' keeps EvRef at -1, so it never matches a saved event here.
                If ctrl.EvRef <> ActInfoIN.evRef Then Continue For

                Select Case ctrl.Name_or_ID


                    Case Is = "PanelSynch"
                        If sValue = "checked" Then
                            mr.TrigActInfo.SubTANumber = 1
                            DRIFTItemIncr = 1
                        End If
                    Case Is = "AreaCommandList"
                        ' The area list and the command list both write SubTANumber, so it ends up
                        ' holding whichever of the two came later in the post. HAIactionNumber and
                        ' areaNumber keep the two values apart; a list missing from the post
                        ' leaves its variable at -1.
                        mr.TrigActInfo.SubTANumber = Convert.ToInt32(Val(sValue.Trim))
                        HAIactionNumber = Convert.ToInt32(Val(sValue.Trim))
                    Case Is = "AreaActionList"
                        ' Val reads the leading number of the text, so "3" gives 3 and non-numeric
                        ' text gives 0.
                        mr.TrigActInfo.SubTANumber = Convert.ToInt32(Val(sValue.Trim))
                        areaNumber = Convert.ToInt32(Val(sValue.Trim))
                End Select


            Next


            ' The updated SubTANumber goes to GetActs along with the old DataIn, so any field not
            ' in this post keeps its stored value.
            aa = GetActs(mr.TrigActInfo, ActInfoIN.DataIn)

            ' Without an action object, DataOut is cleared and the reason is returned as the error
            ' text.
            If aa.Result = False Then
                mr.DataOut = Nothing
                mr.sResult = "No action object was created by HAI - not enough information provided."
                Return mr
            End If
            If aa.WhichAction = Util.eActionType.PanelClockAction AndAlso Not aa.ActObj Is Nothing Then
                Try
                    acz = CType(aa.ActObj, Classes.PanelClockAction)
                Catch ex As Exception
                    acz = Nothing
                End Try
                ' Drift is overwritten only for action 2. An unchecked or absent box saves 0.
                If mr.TrigActInfo.TANumber = 2 Then
                    acz.Drift = DRIFTItemIncr
                End If
                If Not acz Is Nothing Then

                    ' A serialization failure is reported through sResult and returned at once,
                    ' without clearing the error text.
                    If Util.SerializeObject(acz, mr.DataOut) = False Then
                        mr.sResult = "HAI Error, Action type 2 was modified but serialization failed."
                        Return mr
                    End If
                End If
            End If
            If aa.WhichAction = Util.eActionType.AreaAction AndAlso Not aa.ActObj Is Nothing Then
                Try
                    ac = CType(aa.ActObj, Classes.AreaAction)
                Catch ex As Exception
                    ac = Nothing
                End Try
                ' Only a posted list replaces its value, so a post of one list keeps the other's
                ' stored value.
                If areaNumber >= 0 Then
                    ' When both lists are posted, both values are stored. SetTo ends up as
                    ' CommandSet, because the command check runs second.
                    ac.SetTo = Classes.AreaAction.eSetTo.AreaSet
                    ac.AreaId = areaNumber
                End If
                If HAIactionNumber >= 0 Then
                    ac.SetTo = Classes.AreaAction.eSetTo.CommandSet
                    ac.AreaCommand = HAIactionNumber
                End If

                If Not ac Is Nothing Then
                    If Util.SerializeObject(ac, mr.DataOut) = False Then
                        mr.sResult = "HAI Error, Action type 1 was modified but serialization failed."
                        Return mr
                    End If
                End If

            End If


        Catch ex As Exception
            ' Any exception while applying the post is caught and returned as the error text.
            mr.sResult = "ERROR, Exception in Action UI of HAI: " & ex.Message
            Return mr
        End Try
        mr.sResult = ""
        Return mr
    End Function

    ''' <summary>
    ''' Runs a configured action when its event fires. Action 2 sets the panel clock with no other
    ''' checks. Action 1 sends the stored arm or disarm command to the stored area. False is
    ''' returned only for an area action missing its area or command.
    ''' </summary>
    Public Function HandleAction(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction
        ' only called when an action is used (part of an event)

        Dim ac As New Util.strAction
        Log("HandleAction has been called ActInfo.TANumber=[" & ActInfo.TANumber & "]  SubTANumber=[" & ActInfo.SubTANumber & "]", LogType.LOG_TYPE_DEBUG)
        If ActInfo.TANumber = 2 Then
            Log("--> Synching panel clock...", LogType.LOG_TYPE_DEBUG)
            objHAI.SetPanelClock()
        End If


        If ActInfo.TANumber = 1 Then
            ac = GetActs(ActInfo, ActInfo.DataIn)

            Dim ActionCode As Classes.AreaAction = Nothing

            ActionCode = CType(ac.ActObj, Classes.AreaAction)

            ' Both fields must be above 0. An action saved with only one list chosen ends here and
            ' sends nothing.
            If ActionCode.AreaId <= 0 Or ActionCode.AreaCommand <= 0 Then
                Log("--This event has invalid values for the panel.  AreaId=[" & ActionCode.AreaId & "]  AreaCommand=[" & ActionCode.AreaCommand & "]", LogType.LOG_TYPE_DEBUG)
                Return False
            Else
                Log("--AreaId=[" & ActionCode.AreaId & "]  AreaCommand=[" & ActionCode.AreaCommand & "]", LogType.LOG_TYPE_DEBUG)
                ' A command number outside the listed cases matches nothing, sends nothing, and
                ' still returns True.
                Select Case ActionCode.AreaCommand
                    Case Is = Enums.eHAI_ALARM_COMMAND.AWAY
                        objHAI.ArmAway(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.DISARM
                        objHAI.Disarm(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.DAY
                        objHAI.ArmDay(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.DAYINSTANT
                        objHAI.ArmDayInstant(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.NIGHT
                        objHAI.ArmNight(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.NIGHTDELAYED
                        objHAI.ArmNightDelayed(ActionCode.AreaId)
                    Case Is = Enums.eHAI_ALARM_COMMAND.VACATION
                        objHAI.ArmVacation(ActionCode.AreaId)
                End Select

            End If


        End If

        'Return the status of the event action.

        Return True

    End Function

    ''' <summary>
    ''' Files a ZoneTrigger in colTrigs under "K" plus its UID, so UID 17 becomes "K17". Other types
    ''' and UIDs below 1 are ignored. Removing an existing key first lets a repeated UID replace the
    ''' old entry, since SortedList.Add throws on a duplicate key.
    ''' </summary>
    Public Sub Add_Update_Trigger(Trig As Object)
        If Trig Is Nothing Then Exit Sub
        Log("Add_Update_Trigger: " & Trig.GetType().ToString, LogType.LOG_TYPE_DEBUG)
        Dim sKey As String = ""
        If TypeOf Trig Is Classes.ZoneTrigger Then
            Dim ev As Classes.ZoneTrigger = Nothing
            Try
                ev = CType(Trig, Classes.ZoneTrigger)
            Catch ex As Exception
                ev = Nothing
            End Try
            If Not ev Is Nothing Then
                If ev.TriggerUID < 1 Then Exit Sub

                sKey = "K" & ev.TriggerUID.ToString

                If colTrigs.ContainsKey(sKey) Then
                    colTrigs.Remove(sKey)
                End If
                colTrigs.Add(sKey, ev)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always reports False, and a value written to it is discarded.
    ''' </summary>
    Public Property Condition(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Only trigger 2 is reported as having conditions; every other number gives False.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
        Get
            Select Case TriggerNumber
                Case Is = 1
                    Return False
                Case Is = 2
                    Return True
                Case Is = 3
                    Return False
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' TriggerName names triggers 1 and 2 and ValidTrig accepts both. ValidTrigInfo, TriggerBuildUI
    ''' and GetTrigs build objects only for trigger 1.
    ''' </summary>
    Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
        Get
            'returns the number of different types of triggers that we have.
            'if you don't provide at least one, the whole plugin and all its triggers won't appear
            'in the editor trigger list.
            Return 2
        End Get
    End Property

    Public ReadOnly Property TriggerName(TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
        Get
            Dim sToReturn As String = Nothing

            Select Case TriggerNumber
                Case Is = 1
                    sToReturn = "HAI: Zone Status"
                Case Is = 2
                    sToReturn = "HAI: Zone Analog Value"
            End Select

            Return sToReturn
        End Get
    End Property

    ''' <summary>
    ''' With 0 sub-triggers reported, SubTriggerName returns Nothing for any input.
    ''' </summary>
    Public ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
        Get
            Dim sToReturn As String = Nothing

            Return sToReturn
        End Get
    End Property

    Public Function TriggerBuildUI(sUnique As String, TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI
        'REQUIRED: The HomeSeer system has built-in logic that handles triggers including Interface triggers
        ' The external plugin must provide all controls and information in this function so
        ' no entry is necessary in the TrigAct.xml file.  The displayed UI must include all
        ' necessary controls that are on the configuration webpage
        ' including on/off checkboxes, dropdown selectors, etc.
        ' if the trigger you are presenting has conditions which make sense (optional), those are 
        ' shown here as well.  The TriggerProcessPostUI function handles interpreting the
        ' post from HomeSeer's events pages.  Error handling here is recommended in the processing
        ' of the subroutine so errors are handled gracefully on the client side. A string is returned
        ' created by the plug-in for display on the client's side.
        ' if an errors occur a trigger or non-existant trigger is pretreated, it should return a
        ' string as well defining the problem.  This string is returned to the client (SendPostBack2) 
        ' and is displayed in the div area (render2). do NOT return a blank string!!!

        Dim PTTrig As New Text.StringBuilder
        ' The base names "ZoneStatus", "ZoneStatusTrigger", "FromZoneStatusTrigger" and "ZoneId"
        ' are the names TriggerProcessPostUI matches. Like the action controls, they contain no
        ' underscore.
        Dim ZoneState As New clsJQuery.jqDropList("ZoneStatus" & sUnique, "Events", True)
        Dim ZoneStatusTrigger As New clsJQuery.jqDropList("ZoneStatusTrigger" & sUnique, "Events", True)
        Dim FromZoneStatusTrigger As New clsJQuery.jqDropList("FromZoneStatusTrigger" & sUnique, "Events", True)
        Dim ZoneId As New clsJQuery.jqDropList("ZoneId" & sUnique, "Events", True)
        Dim ZoneHasbeenTS As New clsJQuery.jqTimeSpanPicker("HasBeen" & sUnique, "", "Events", True)
        Dim z As New Classes.Zone

        Log("TriggerBuildUI: TANumber=" & TrigInfo.TANumber & " TrigInfo=" & TrigInfo.ToString, LogType.LOG_TYPE_DEBUG)
        If ValidTrig(TrigInfo.TANumber) Then

            ' Only trigger 1 produces controls. Trigger 2 passes ValidTrig but returns an empty
            ' string.
            If TrigInfo.TANumber = 1 Then
                Dim rTrig As Util.strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If Not rTrig.TrigObj Is Nothing Then

                    Dim trig As Classes.ZoneTrigger = Nothing
                    trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)

                    ' Each IIf marks the entry matching the stored value as selected. The state
                    ' list is shown when ZoneStatus is at least 0.
                    ZoneState.AddItem("(Not Set)", CStr(Enums.eZoneTrigger.NOTSET), IIf(trig.ZoneStatus = Enums.eZoneTrigger.NOTSET, True, False))
                    ZoneState.AddItem("A Zone changes and becomes...", CStr(Enums.eZoneTrigger.BECOMES), IIf(trig.ZoneStatus = Enums.eZoneTrigger.BECOMES, True, False))
                    ZoneState.AddItem("A Zone changed from/to...", CStr(Enums.eZoneTrigger.CHANGEFROMTO), IIf(trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO, True, False))
                    If trig.ZoneStatus >= 0 Then PTTrig.Append(ZoneState.Build)

                    FromZoneStatusTrigger.AddItem("(Not Set)", CStr(Enums.eZoneSensor.NOTSET), IIf(trig.FromZoneStatusTrigger = Enums.eZoneSensor.NOTSET, True, False))
                    FromZoneStatusTrigger.AddItem("NOT READY", CStr(Enums.eZoneSensor.NOTREADY), IIf(trig.FromZoneStatusTrigger = Enums.eZoneSensor.NOTREADY, True, False))
                    FromZoneStatusTrigger.AddItem("SECURE", CStr(Enums.eZoneSensor.SECURE), IIf(trig.FromZoneStatusTrigger = Enums.eZoneSensor.SECURE, True, False))
                    FromZoneStatusTrigger.AddItem("TROUBLE", CStr(Enums.eZoneSensor.TROUBLE), IIf(trig.FromZoneStatusTrigger = Enums.eZoneSensor.TROUBLE, True, False))
                    ' The "From" list appears only in change-from/to mode, and in that mode the
                    ' second list gets a "To:" label.
                    If trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO Then
                        PTTrig.Append("From: " & FromZoneStatusTrigger.Build)
                    End If

                    ZoneStatusTrigger.AddItem("(Not Set)", CStr(Enums.eZoneSensor.NOTSET), IIf(trig.ZoneStatusTrigger = Enums.eZoneSensor.NOTSET, True, False))
                    ZoneStatusTrigger.AddItem("NOT READY", CStr(Enums.eZoneSensor.NOTREADY), IIf(trig.ZoneStatusTrigger = Enums.eZoneSensor.NOTREADY, True, False))
                    ZoneStatusTrigger.AddItem("SECURE", CStr(Enums.eZoneSensor.SECURE), IIf(trig.ZoneStatusTrigger = Enums.eZoneSensor.SECURE, True, False))
                    ZoneStatusTrigger.AddItem("TROUBLE", CStr(Enums.eZoneSensor.TROUBLE), IIf(trig.ZoneStatusTrigger = Enums.eZoneSensor.TROUBLE, True, False))
                    If trig.ZoneStatus >= 0 Then
                        If trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO Then
                            PTTrig.Append("To: ")
                        End If
                    End If
                    PTTrig.Append(ZoneStatusTrigger.Build)
                    ' Equal from and to values, both set, get a warning in the page.
                    ' TriggerConfigured rejects the same combination.
                    If trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO And (trig.ZoneStatusTrigger = trig.FromZoneStatusTrigger) And trig.ZoneStatusTrigger >= 0 And trig.FromZoneStatusTrigger >= 0 Then
                        PTTrig.Append("From/To values must be different.")
                    End If

                    ZoneId.AddItem("(Not Set)", CStr(Enums.eSystemZone.NOTSET), IIf(trig.ZoneId = Enums.eSystemZone.NOTSET, True, False))

                    For ZoneIndex As Integer = 0 To colZones.Count - 1 'one entry for each zone exist so do all of them
                        'Pull the Zone name and ID
                        z = colZones.GetByIndex(ZoneIndex)
                        ' Zone IDs are padded to three digits in the text, so zone 7 named
                        ' "Kitchen" shows as "007 - Kitchen" and posts "7".
                        ZoneId.AddItem(z.zoneId.ToString("D3") & " - " & z.name, CStr(z.zoneId), IIf(trig.ZoneId = z.zoneId, True, False))
                    Next
                    If trig.ZoneId >= 0 Then PTTrig.Append("<br>Zone: &nbsp;" & ZoneId.Build)

                End If
            End If
        Else
            Return "Error, Trigger number for plug-in HAI was not set."
        End If


        ' return something for the user to see
        Return PTTrig.ToString
    End Function

    ''' <summary>
    ''' A BECOMES trigger is complete when a target state at least 0 and a zone ID above 0 are set.
    ''' A CHANGEFROMTO trigger also needs from and to states that are both at least 0 and differ.
    ''' Any other mode, or a trigger GetTrigs cannot rebuild, gives False.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
        Get
            Dim stat As Boolean
            Dim trig As Classes.ZoneTrigger = Nothing
            stat = False
            Log("TriggerConfigured: " & TrigInfo.TANumber, LogType.LOG_TYPE_DEBUG)
            Dim myTrig As Util.strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
            If myTrig.WhichTrigger = Util.eTriggerType.ZoneStatus Then
                Try
                    trig = CType(myTrig.TrigObj, Classes.ZoneTrigger)
                Catch ex As Exception
                    trig = Nothing
                End Try
                If Not trig Is Nothing Then
                    If trig.ZoneStatus = Enums.eZoneTrigger.BECOMES Then
                        If trig.ZoneStatusTrigger >= 0 And trig.ZoneStatus > 0 And trig.ZoneId > 0 Then
                            stat = True
                        End If
                    End If
                    If trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO Then
                        If trig.ZoneStatus = Enums.eZoneTrigger.CHANGEFROMTO And trig.ZoneId > 0 And (trig.ZoneStatusTrigger <> trig.FromZoneStatusTrigger And trig.ZoneStatusTrigger >= 0 And trig.FromZoneStatusTrigger >= 0) Then
                            stat = True
                        End If
                    End If
                    Return stat
                End If
            End If
            Return stat
        End Get
    End Property

    ''' <summary>
    ''' Linear scan of colZones by position using GetByIndex. An unknown ID gives "", and nothing is
    ''' cached.
    ''' </summary>
    Private Function GetZoneNameById(id As Integer) As String
        Dim z As Classes.Zone
        For ZoneIndex As Integer = 0 To colZones.Count - 1 'one entry for each zone exist so do all of them
            'Pull the Zone name and ID
            z = colZones.GetByIndex(ZoneIndex)
            If id = z.zoneId Then
                Return z.name
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' As with actions, only the device reference held in MyDevice is matched, whatever the trigger
    ''' holds.
    ''' </summary>
    Public Function TriggerReferencesDevice(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerReferencesDevice
        ' return true if the device is used by this trigger
        Log("TriggerReferencesDevice:", LogType.LOG_TYPE_DEBUG)
        If dvRef = MyDevice Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds the events-page sentence from the rebuilt trigger. Zone "Kitchen" with BECOMES and
    ''' SECURE gives "The Zone Kitchen changes and becomes  SECURE ", with two spaces because both
    ''' pieces carry one. An unknown zone ID leaves only "The Zone ".
    ''' </summary>
    Public Function TriggerFormatUI(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI
        ' return a string for the events page to indicate what this trigger does
        Log("TriggerFormatUI:", LogType.LOG_TYPE_DEBUG)
        Dim stb As New Text.StringBuilder("")
        Dim rTrig As Util.strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
        Dim trig As Classes.ZoneTrigger = Nothing
        If rTrig.WhichTrigger <> Util.eTriggerType.Unknown Then
            Try
                trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)
            Catch ex As Exception
                trig = Nothing
            End Try
            If Not trig Is Nothing Then
                stb.Append("The Zone ")
                stb.Append(GetZoneNameById(trig.ZoneId))

                Select Case trig.ZoneStatus
                    Case Enums.eZoneTrigger.BECOMES
                        stb.Append(" changes and becomes ")
                        Select Case trig.ZoneStatusTrigger
                            Case Enums.eZoneSensor.NOTREADY
                                stb.Append(" NOT READY ")
                            Case Enums.eZoneSensor.SECURE
                                stb.Append(" SECURE ")
                            Case Enums.eZoneSensor.TROUBLE
                                stb.Append(" TROUBLE ")
                        End Select
                    ' The TROUBLE mode adds nothing after the zone name.
                    Case Enums.eZoneTrigger.TROUBLE
                        Exit Select
                    Case Enums.eZoneTrigger.CHANGEFROMTO
                        stb.Append(" changed from ")

                        Select Case trig.FromZoneStatusTrigger
                            Case Enums.eZoneSensor.NOTREADY
                                stb.Append(" NOT READY ")
                            Case Enums.eZoneSensor.SECURE
                                stb.Append(" SECURE ")
                            Case Enums.eZoneSensor.TROUBLE
                                stb.Append(" TROUBLE ")
                        End Select

                        stb.Append(" to ")
                        Select Case trig.ZoneStatusTrigger
                            Case Enums.eZoneSensor.NOTREADY
                                stb.Append(" NOT READY ")
                            Case Enums.eZoneSensor.SECURE
                                stb.Append(" SECURE ")
                            Case Enums.eZoneSensor.TROUBLE
                                stb.Append(" TROUBLE ")
                        End Select
                        Exit Select
                End Select

                Return stb.ToString
            Else
                Return "ERROR (A) - Trigger 1 is not properly built yet."
            End If
        Else
            Return "ERROR - The trigger is not properly built yet."
        End If

    End Function

    ''' <summary>
    ''' Makes two passes over the post. The first sets only SubTANumber, from a "SubtriggerSelect"
    ''' control, so that GetTrigs can rebuild the right trigger. The second copies the zone fields
    ''' onto that trigger before it is serialized into DataOut.
    ''' </summary>
    Public Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI
        Dim sKey As String
        Dim sValue As String
        Dim mr As New HomeSeerAPI.IPlugInAPI.strMultiReturn
        Log("TriggerProcessPostUI:", LogType.LOG_TYPE_DEBUG)
        mr.sResult = ""
        mr.DataOut = TrigInfoIn.DataIn
        mr.TrigActInfo = TrigInfoIn
        Dim idx As Integer
        Dim sbErr As Text.StringBuilder
        Dim ctrl As EventWebControlInfo
        Dim rTrig As Util.strTrigger
        Dim trig As Classes.ZoneTrigger
        Dim err As String
        If PostData Is Nothing Then Return mr
        If PostData.Count < 1 Then Return mr
        sbErr = New Text.StringBuilder
        trig = Nothing
        err = ""

        Try


            For idx = 0 To PostData.Count - 1
                sKey = PostData.GetKey(idx)
                sValue = PostData.Item(sKey).Trim

                If sKey Is Nothing Then Continue For
                If String.IsNullOrEmpty(sKey.Trim) Then Continue For

                If sKey.Trim = "id" Then
                    ctrl = U_Get_Control_Info(sValue.Trim)
                Else
                    ctrl = U_Get_Control_Info(sKey.Trim)
                End If

                If ctrl.Decoded = False Then Continue For

                If ctrl.EvRef <> TrigInfoIn.evRef Then Continue For

                Select Case ctrl.Name_or_ID
                    Case Is = "SubtriggerSelect"
                        mr.TrigActInfo.SubTANumber = Val(sValue.Trim)
                End Select

            Next

            ' The old DataIn is passed to GetTrigs, so fields missing from this post keep their
            ' stored values.
            rTrig = GetTrigs(mr.TrigActInfo, TrigInfoIn.DataIn)

            If rTrig.Result = False Then
                mr.DataOut = Nothing
                mr.sResult = "No trigger object was created by HAI - not enough information provided."
                Return mr
            End If

            For idx = 0 To PostData.Count - 1
                sKey = PostData.GetKey(idx)
                sValue = PostData.Item(sKey).Trim

                If sKey Is Nothing Then Continue For

                If String.IsNullOrEmpty(sKey.Trim) Then Continue For

                If sKey.Trim = "id" Then
                    ctrl = U_Get_Control_Info(sValue.Trim)
                Else
                    ctrl = U_Get_Control_Info(sKey.Trim)
                End If

                If ctrl.Decoded = False Then Continue For
                If ctrl.EvRef <> TrigInfoIn.evRef Then Continue For

                Log("  TriggerProcessPostUI: skey=[" & sKey & "] svalue=[" & sValue & "] e.name_or_id=[" & ctrl.Name_or_ID & "]", LogType.LOG_TYPE_DEBUG)

                Select Case ctrl.Name_or_ID
                    Case Is = "ZoneStatus"
                        If Not rTrig.TrigObj Is Nothing Then
                            trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)
                            ' Val returns a Double, which is narrowed into the field; "2" stores
                            ' 2, and non-numeric text stores 0.
                            trig.ZoneStatus = Val(sValue.Trim)
                        End If
                    Case Is = "FromZoneStatusTrigger"
                        If Not rTrig.TrigObj Is Nothing Then
                            trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)
                            trig.FromZoneStatusTrigger = Val(sValue.Trim)
                        End If
                    Case Is = "ZoneStatusTrigger"
                        If Not rTrig.TrigObj Is Nothing Then
                            trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)
                            trig.ZoneStatusTrigger = Val(sValue.Trim)
                        End If
                    Case Is = "ZoneId"
                        If Not rTrig.TrigObj Is Nothing Then
                            trig = CType(rTrig.TrigObj, Classes.ZoneTrigger)
                            trig.ZoneId = Val(sValue.Trim)
                        End If
                    ' Keys already consumed in the first pass, such as "SubtriggerSelect", also
                    ' reach this branch and are logged as unhandled.
                    Case Else
                        hs.WriteLog("HAI Warning", "MyPostData got unhandled key/value of " & ctrl.Name_or_ID & "=" & sValue)
                End Select
            Next

            ' When no zone field was posted, trig stays Nothing and DataOut keeps the incoming
            ' DataIn.
            If Not trig Is Nothing Then
                If Util.SerializeObject(trig, mr.DataOut) = False Then
                    mr.sResult = "HAI Serialization of ZoneTrigger failed."
                    Return mr
                End If
            End If

        Catch ex As Exception
            mr.sResult = "ERROR, Exception in Trigger UI of HAI: " & ex.Message
            Return mr
        End Try

        mr.sResult = ""
        Return mr
    End Function

    ''' <summary>
    ''' Parses text of the form "days.hours:minutes:seconds". "1.02:03:04" splits on "." into "1"
    ''' and "02:03:04", giving 1 day and 2 hours. Splitting on ":" then gives "1.02", "03" and "04",
    ''' so 3 minutes and 4 seconds. Text without a day part, such as "02:03:04", fails CInt and
    ''' yields a zero span.
    ''' </summary>
    Private Function NormalizeTimeSpan(t As String) As TimeSpan
        Try
            Dim sItems = t.Split(".")
            Dim iDay As Integer = CInt(sItems(0))
            Dim iHour As Integer = CInt(sItems(1).Split(":")(0))

            sItems = t.Split(":")
            Dim iMinute As Integer = CInt(sItems(1))
            Dim iSecond As Integer = CInt(sItems(2))

            Return New TimeSpan(iDay, iHour, iMinute, iSecond)
        Catch ex As Exception
            Return New TimeSpan(0)
        End Try
    End Function

    ''' <summary>
    ''' The trigger is looked up first from its info and then from its stored data, but stat and
    ''' trigType never change. Every path ends in Return False.
    ''' </summary>
    Public Function TriggerTrue(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
        Dim stat As Boolean
        Dim rTrig As Util.strTrigger
        stat = False
        Dim trig As Classes.ZoneTrigger = Nothing
        Dim trigType As Util.eTriggerType = Util.eTriggerType.Unknown
        If ValidTrigInfo(TrigInfo) Then
            rTrig = Util.TriggerFromInfo(TrigInfo)
            If rTrig.WhichTrigger <> Util.eTriggerType.Unknown AndAlso rTrig.Result Then
            End If
        End If

        If stat = False Or trigType = Util.eTriggerType.Unknown Then
            If TrigInfo.DataIn IsNot Nothing AndAlso TrigInfo.DataIn.Length > 20 Then
                rTrig = Util.TriggerFromData(TrigInfo.DataIn)
                If rTrig.WhichTrigger <> Util.eTriggerType.Unknown AndAlso rTrig.Result Then
                End If
            End If
        End If

        Return False


    End Function

    ''' <summary>
    ''' Splits a control name on underscores. The first part is the name, a bare number becomes
    ''' EvRef, and parts starting with G, L, T or A followed by a number fill the group and
    ''' trigger/action fields. "AreaActionList_57_L2_A1" gives name "AreaActionList", EvRef 57,
    ''' GroupID 2 and TriggerORActionID 1. A name with no underscore comes back with Decoded False.
    ''' </summary>
    Friend Shared Function U_Get_Control_Info(sIN As String) As EventWebControlInfo
        Dim rCI As New EventWebControlInfo
        Dim sSplit() As String
        rCI.EventTriggerGroupID = -1
        rCI.GroupID = -1
        rCI.EvRef = -1
        rCI.Name_or_ID = ""
        rCI.TriggerORActionID = -1
        rCI.Decoded = False
        rCI.Additional = ""
        If sIN Is Nothing Then Return rCI
        If String.IsNullOrEmpty(sIN.Trim) Then Return rCI
        ' Callers skip any undecoded control, so a posted key with no underscore is never applied.
        If sIN.Contains("_") = False Then Return rCI

        sSplit = sIN.Split(New String() {"_"}, StringSplitOptions.None)

        If sSplit Is Nothing Then Return rCI
        If sSplit.Length < 1 Then Return rCI
        If sSplit.Length = 1 Then
            rCI.Name_or_ID = sSplit(0).Trim
            rCI.Decoded = True
            Return rCI
        End If

        Dim item As String
        For i As Integer = 0 To sSplit.Length - 1

            If sSplit(i) Is Nothing Then Continue For
            If String.IsNullOrEmpty(sSplit(i).Trim) Then Continue For

            If i = 0 Then
                rCI.Name_or_ID = sSplit(0).Trim
                Continue For
            End If

            ' A part that is exactly "ID" is skipped.
            If sSplit(i).Trim = "ID" Then Continue For

            If sSplit(i).Trim.StartsWith("G") Then
                item = sSplit(i).Substring(1).Trim
                If IsNumeric(item) Then
                    rCI.EventTriggerGroupID = Val(item)
                End If
                Continue For
            End If
            If sSplit(i).Trim.StartsWith("L") Then
                item = sSplit(i).Substring(1).Trim
                If IsNumeric(item) Then
                    rCI.GroupID = Val(item)
                End If
                Continue For
            End If
            If sSplit(i).Trim.StartsWith("T") Then
                item = sSplit(i).Substring(1).Trim
                If IsNumeric(item) Then
                    rCI.TriggerORActionID = Val(item)
                End If
                Continue For
            End If
            ' A part starting with one of these letters is consumed even when the rest is not
            ' numeric. For example, "Abc" is dropped rather than added to Additional.
            If sSplit(i).Trim.StartsWith("A") Then
                item = sSplit(i).Substring(1).Trim
                If IsNumeric(item) Then
                    rCI.TriggerORActionID = Val(item)
                End If
                Continue For
            End If

            ' A later numeric part overwrites an earlier one, so the last bare number wins as
            ' EvRef.
            If IsNumeric(sSplit(i).Trim) Then
                rCI.EvRef = Val(sSplit(i).Trim)
                Continue For
            End If

            ' Leftover parts are joined back together with underscores in the order they appeared.
            If String.IsNullOrEmpty(rCI.Additional) Then
                rCI.Additional = sSplit(i).Trim
            Else
                rCI.Additional = rCI.Additional & "_" & sSplit(i).Trim
            End If

        Next

        ' Decoding succeeds even when no event number was found. The callers' EvRef comparison is
        ' what filters such controls out.
        rCI.Decoded = True

        Return rCI

    End Function

    ''' <summary>
    ''' Accepts only trigger 1 on an event with a positive reference. A trigger on an event with no
    ''' reference yet fails here, so GetTrigs falls back to ValidTrig.
    ''' </summary>
    Friend Function ValidTrigInfo(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Dim stat As Boolean = False
        Log("ValidTrigInfo: " & TrigInfo.TANumber, LogType.LOG_TYPE_DEBUG)

        If TrigInfo.evRef <= 0 Then
            stat = False
        Else
            'Trig1 for zone status
            If TrigInfo.TANumber > 0 Then
                If TrigInfo.TANumber = 1 Then
                    stat = True
                End If
            Else
                stat = False
            End If
        End If
        Return stat
    End Function

    ''' <summary>
    ''' Accepts actions 1, 2 and 3 on an event with a positive reference.
    ''' </summary>
    Friend Function ValidActInfo(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Dim stat As Boolean = False
        Log("ValidActInfo: " & ActInfo.TANumber, LogType.LOG_TYPE_DEBUG)
        If ActInfo.evRef <= 0 Then
            stat = False
        Else
            If ActInfo.TANumber > 0 Then
                If ActInfo.TANumber = 1 Then
                    stat = True 'area status action (AreaAction)
                End If
                If ActInfo.TANumber = 2 Then
                    stat = True 'panel time drift action (PanelClockAction)
                End If
                If ActInfo.TANumber = 3 Then
                    stat = True 'panel zone status action (ZoneAction)
                End If
            Else
                stat = False
            End If
        End If
        Return stat
    End Function

    Friend Function ValidTrig(TrigIn As Integer) As Boolean
        Log("ValidTrig: " & TrigIn, LogType.LOG_TYPE_DEBUG)
        ' Trigger numbers 1 and 2 pass; anything else fails.
        If TrigIn > 0 AndAlso TrigIn < 3 Then Return True
        Return False
    End Function

    Friend Function ValidAct(ActIn As Integer) As Boolean
        Log("--ValidAct ActIn=[" & ActIn & "]", LogType.LOG_TYPE_DEBUG)
        If ActIn = 1 Or ActIn = 2 Or ActIn = 3 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Trigger 1 passes for any sub-trigger. Trigger 2 needs sub-trigger 1 or 2.
    ''' </summary>
    Friend Function ValidSubTrig(TrigIn As Integer, SubTrigIn As Integer) As Boolean
        If TrigIn > 0 AndAlso TrigIn < 3 Then
            If TrigIn = 1 Then Return True
            If SubTrigIn > 0 AndAlso SubTrigIn < 3 Then Return True
        End If
        Return False
    End Function

    Friend Function ValidSubAct(ActIn As Integer, SubActIn As Integer) As Boolean
        Log("--ValidSubAct ActIn=[" & ActIn & "]  SubActIn=[" & SubActIn & "]", LogType.LOG_TYPE_DEBUG)
        If ActIn = 2 And SubActIn = 1 Or ActIn = 1 And SubActIn > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds a zone trigger in three tiers. It tries Util.TriggerFromInfo when ValidTrigInfo
    ''' passes, then Util.TriggerFromData on DataIn, and finally creates an empty ZoneTrigger
    ''' carrying the UID and registers it in colTrigs. ok and ttype never change, so each tier is
    ''' tried whenever the one before returned nothing.
    ''' </summary>
    Private Function GetTrigs(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As Util.strTrigger
        Dim tTrig As Util.strTrigger
        Dim ok As Boolean = False
        Dim trig As Classes.ZoneTrigger = Nothing
        Dim ttype As Util.eTriggerType = Util.eTriggerType.Unknown
    
        If ValidTrigInfo(TrigInfo) Then
            tTrig = Util.TriggerFromInfo(TrigInfo)
            If tTrig.WhichTrigger <> Util.eTriggerType.Unknown AndAlso tTrig.Result Then
                If tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus Then
                    trig = CType(tTrig.TrigObj, Classes.ZoneTrigger)

                    If Not trig Is Nothing Then
                        tTrig = New Util.strTrigger
                        tTrig.TrigObj = trig
                        tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus
                        tTrig.Result = True
                        Return tTrig
                    End If
                End If
            End If
        End If

        If ok = False Or ttype = Util.eTriggerType.Unknown Then
            ' Byte arrays of 20 bytes or fewer are treated as holding no stored trigger.
            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then
                tTrig = Util.TriggerFromData(DataIn)
                If tTrig.WhichTrigger <> Util.eTriggerType.Unknown AndAlso tTrig.Result Then
                    If tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus Then
                        trig = CType(tTrig.TrigObj, Classes.ZoneTrigger)

                        If Not trig Is Nothing Then
                            If Not trig Is Nothing Then
                                tTrig = New Util.strTrigger
                                tTrig.TrigObj = trig
                                tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus
                                tTrig.Result = True
                                Return tTrig
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If ok = False Or ttype = Util.eTriggerType.Unknown Then

            ' The first fallback needs a saved event. A trigger number other than 1 ends with
            ' Unknown and Result False.
            If ValidTrigInfo(TrigInfo) Then
                Dim sUID As String = ""
                sUID = "K" & TrigInfo.UID.ToString
                Select Case TrigInfo.TANumber
                    Case 1
                        trig = New Classes.ZoneTrigger
                        ' A UID below 1 is not stored by Add_Update_Trigger, but the new trigger
                        ' is still returned with Result True.
                        trig.TriggerUID = TrigInfo.UID
                        Try
                            Add_Update_Trigger(trig)
                        Catch ex As Exception
                            tTrig = New Util.strTrigger
                            tTrig.TrigObj = trig
                            tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus
                            tTrig.Result = False
                            Return tTrig
                        End Try
                        tTrig = New Util.strTrigger
                        tTrig.TrigObj = trig
                        tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus
                        tTrig.Result = True
                        Return tTrig
                    Case Else
                        tTrig = New Util.strTrigger
                        tTrig.TrigObj = Nothing
                        tTrig.WhichTrigger = Util.eTriggerType.Unknown
                        tTrig.Result = False

                        Return tTrig
                End Select
            End If

            ' Reached when the event has no positive reference. Trigger 1 still gets a fresh
            ' object here, while trigger 2 gets Unknown.
            If ValidTrig(TrigInfo.TANumber) Then
                Select Case TrigInfo.TANumber
                    Case 1
                        trig = New Classes.ZoneTrigger
                        trig.TriggerUID = TrigInfo.UID
                        Try
                            Add_Update_Trigger(trig)
                        Catch ex As Exception

                        End Try
                        tTrig = New Util.strTrigger
                        tTrig.TrigObj = trig
                        tTrig.WhichTrigger = Util.eTriggerType.ZoneStatus
                        tTrig.Result = True
                        Return tTrig
                    Case Else
                        tTrig = New Util.strTrigger
                        tTrig.TrigObj = Nothing
                        tTrig.WhichTrigger = Util.eTriggerType.Unknown
                        tTrig.Result = False
                        Return tTrig
                End Select
            End If

        End If


        ' Reached only when TANumber is neither a valid stored trigger nor 1 or 2.
        tTrig = New Util.strTrigger
        tTrig.TrigObj = Nothing
        tTrig.WhichTrigger = Util.eTriggerType.Unknown
        tTrig.Result = False
        Return tTrig
    End Function

    Private Function GetActs(ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As Util.strAction
        'For use in HandleAction
        '   Get the ActInfo or Dataout and extract the action object from it 
        '   once user has actually configured what they want the plug-in to do.
        '   This stage is completed by HAI but the framework should be left here in case
        '   additional checks or modifications by the programmer are needed.


        Dim tact As Classes.AreaAction = Nothing
        ' Mirrors GetTrigs for actions, covering AreaAction for action 1 and PanelClockAction for
        ' action 2. ValidActInfo accepts action 3, but no tier creates an object for it, so it
        ' comes back Unknown with Result False.
        Dim actPanelClock As Classes.PanelClockAction = Nothing
        Dim ac As Util.strAction
        Dim ok As Boolean = False
        Dim actType As Util.eActionType = Util.eActionType.Unknown
        Log("GetActs:", LogType.LOG_TYPE_DEBUG)
        If ValidActInfo(ActInfo) Then
            ac = Util.ActionFromInfo(ActInfo)
            If ac.WhichAction <> Util.eActionType.Unknown AndAlso ac.Result Then
                If ac.WhichAction = Util.eActionType.AreaAction Then
                    tact = CType(ac.ActObj, Classes.AreaAction)

                    If Not tact Is Nothing Then
                        ac = New Util.strAction
                        ac.ActObj = tact
                        ac.WhichAction = Util.eActionType.AreaAction
                        ac.Result = True
                        Return ac
                    End If
                End If
                If ac.WhichAction = Util.eActionType.PanelClockAction Then
                    actPanelClock = CType(ac.ActObj, Classes.PanelClockAction)

                    If Not actPanelClock Is Nothing Then
                        ac = New Util.strAction
                        ac.ActObj = actPanelClock
                        ac.WhichAction = Util.eActionType.PanelClockAction
                        ac.Result = True
                        Return ac
                    End If
                End If
            End If
        End If

        If ok = False Or actType = Util.eActionType.Unknown Then
            ' As in GetTrigs, DataIn of 20 bytes or fewer is treated as holding no stored action.
            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then
                ac = Util.ActionFromData(DataIn)
                If ac.WhichAction <> Util.eActionType.Unknown AndAlso ac.Result Then
                    If ac.WhichAction = Util.eActionType.AreaAction Then
                        tact = CType(ac.ActObj, Classes.AreaAction)

                        If Not tact Is Nothing Then
                            ac = New Util.strAction
                            ac.ActObj = tact
                            ac.WhichAction = Util.eActionType.AreaAction
                            ac.Result = True
                            Return ac
                        End If
                    End If
                    If ac.WhichAction = Util.eActionType.PanelClockAction Then
                        actPanelClock = CType(ac.ActObj, Classes.PanelClockAction)

                        If Not actPanelClock Is Nothing Then
                            ac = New Util.strAction
                            ac.ActObj = actPanelClock
                            ac.WhichAction = Util.eActionType.PanelClockAction
                            ac.Result = True
                            Return ac
                        End If
                    End If
                End If
            End If
        End If

        If ok = False Or actType = Util.eActionType.Unknown Then

            If ValidActInfo(ActInfo) Then
                Dim sUID As String = ""
                sUID = "K" & ActInfo.UID.ToString
                Select Case ActInfo.TANumber
                    Case 1
                        ' A new AreaAction starts out with no area or command. HandleAction
                        ' therefore refuses to run it, and ActionFormatUI reports that nothing is
                        ' set, until the user posts both lists.
                        tact = New Classes.AreaAction
                        tact.ActionUID = ActInfo.UID
                        Try
                            Util.Add_Update_Action(tact)
                        Catch ex As Exception
                            ac = New Util.strAction
                            ac.ActObj = tact
                            ac.WhichAction = Util.eActionType.AreaAction
                            ac.Result = False
                            Return ac
                        End Try
                        ac = New Util.strAction
                        ac.ActObj = tact
                        ac.WhichAction = Util.eActionType.AreaAction
                        ac.Result = True
                        Return ac
                    Case 2
                        ' A new PanelClockAction starts out with whatever Drift its class gives
                        ' it. ActionProcessPostUI then stores 1 or 0 from the check box.
                        actPanelClock = New Classes.PanelClockAction
                        actPanelClock.ActionUID = ActInfo.UID
                        Try
                            Util.Add_Update_Action(actPanelClock)
                        Catch ex As Exception
                            ac = New Util.strAction
                            ac.ActObj = actPanelClock
                            ac.WhichAction = Util.eActionType.PanelClockAction
                            ac.Result = False
                            Return ac
                        End Try
                        ac = New Util.strAction
                        ac.ActObj = actPanelClock
                        ac.WhichAction = Util.eActionType.PanelClockAction
                        ac.Result = True
                        Return ac
                    Case Else
                        ac = New Util.strAction
                        ac.ActObj = Nothing
                        ac.WhichAction = Util.eActionType.Unknown
                        ac.Result = False
                        Return ac
                End Select
            End If

            ' deal with ValidActInfo failing
            If ValidAct(ActInfo.TANumber) Then
                ' Reached when the event has no positive reference yet. Here a registration
                ' failure is ignored and the new object is returned with Result True.
                Select Case ActInfo.TANumber
                    Case 1
                        tact = New Classes.AreaAction
                        tact.ActionUID = ActInfo.UID
                        Try
                            Util.Add_Update_Action(tact)
                        Catch ex As Exception

                        End Try
                        ac = New Util.strAction
                        ac.ActObj = tact
                        ac.WhichAction = Util.eActionType.AreaAction
                        ac.Result = True
                        Return ac
                    Case 2
                        actPanelClock = New Classes.PanelClockAction
                        actPanelClock.ActionUID = ActInfo.UID
                        Try
                            Util.Add_Update_Action(actPanelClock)
                        Catch ex As Exception

                        End Try
                        ac = New Util.strAction
                        ac.ActObj = actPanelClock
                        ac.WhichAction = Util.eActionType.PanelClockAction
                        ac.Result = True
                        Return ac
                    Case Else
                        ac = New Util.strAction
                        ac.ActObj = Nothing
                        ac.WhichAction = Util.eActionType.Unknown
                        ac.Result = False
                        Return ac
                End Select
            End If
        End If
        ' Reached only when TANumber is outside 1 to 3; the caller gets Unknown with Result False.
        ac = New Util.strAction
        ac.ActObj = Nothing
        ac.WhichAction = Util.eActionType.Unknown
        ac.Result = False
        Return ac

    End Function

End Class
