' Stand-in for HomeSeer HS3's plug-in API (namespace HomeSeerAPI of HomeSeerAPI.dll): the interfaces
' and types that the HAI plug-in's files name, with only the members they use, written from those calls.
Imports System.Collections.Specialized

Namespace HomeSeerAPI

    ''' <summary>
    ''' What a plug-in calls on HomeSeer (the plug-in's Util.hs). HomeSeerHost answers it.
    ''' </summary>
    Public Interface IHSApplication
        Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String
        Sub SaveINISetting(section As String, key As String, value As String, fileName As String)
        Function GetAppPath() As String
        Function NewDeviceRef(name As String) As Integer
        Function GetDeviceByRef(ref As Integer) As Scheduler.Classes.DeviceClass
        Function GetDeviceEnumerator() As Scheduler.Classes.clsDeviceEnumeration
        Function DeleteDevice(ref As Integer) As Boolean
        Function DeviceName(ref As Integer) As String
        Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean)
        Sub SetDeviceString(ref As Integer, text As String, reset As Boolean)
        Sub SetDeviceLastChange(ref As Integer, lastChange As Date)
        Function DeviceVSP_AddPair(ref As Integer, pair As VSVGPairs.VSPair) As Boolean
        Function DeviceVGP_AddPair(ref As Integer, pair As VSVGPairs.VGPair) As Boolean
        Function GetNextVirtualCode() As String
        Sub SaveEventsDevices()
        Sub WriteLog(logType As String, message As String)
        Sub WaitSecs(secs As Double)
        Function RegisterPage(pageName As String, plugInName As String, plugInInstance As String) As String
        Function GetPageHeader(pageName As String, title As String, extraMeta As String, onLoad As String, excludeNavLinks As Boolean, noHeader As Boolean) As String
        Function GetPageFooter(noEndTags As Boolean) As String
    End Interface

    ''' <summary>
    ''' HomeSeer's calls for plug-ins (the plug-in's Util.callback): links, event callbacks and triggers.
    ''' </summary>
    Public Interface IAppCallbackAPI
        ''' <summary>Starts the plug-in: InitIO runs on a thread of its own. Returns "" or why it can't.</summary>
        Function Connect(plugInName As String, plugInInstance As String) As String
        Sub RegisterConfigLink(wpd As WebPageDesc)
        Sub RegisterLink(wpd As WebPageDesc)
        Sub RegisterEventCB(evType As Enums.HSEvent, plugInName As String, plugInInstance As String)
        Function GetTriggers(plugInName As String) As IPlugInAPI.strTrigActInfo()
        Function TriggerMatches(plugInName As String, TANumber As Integer, SubTANumber As Integer) As IPlugInAPI.strTrigActInfo()
        Sub TriggerFire(plugInName As String, info As IPlugInAPI.strTrigActInfo)
    End Interface

    ''' <summary>
    ''' What HomeSeer calls on a plug-in: exactly the members the plug-in's HSPI class implements.
    ''' </summary>
    Public Interface IPlugInAPI

        ''' <summary>A trigger or action of an event, as HomeSeer stores it for the plug-in.</summary>
        <Serializable>
        Structure strTrigActInfo
            Public evRef As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public UID As Integer
            Public DataIn As Byte()
        End Structure

        ''' <summary>A post's answer: sResult "" for success, the data to keep and the trigger/action info.</summary>
        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        ''' <summary>
        ''' Only OK is defined here. HomeSeer's enumeration also has levels for information,
        ''' warnings and errors.
        ''' </summary>
        Enum enumInterfaceStatus
            OK = 0
        End Enum

        ''' <summary>
        ''' Only the status code is here. HomeSeer's structure also carries a status text.
        ''' </summary>
        Structure strInterfaceStatus
            Public intStatus As enumInterfaceStatus
        End Structure

        ''' <summary>
        ''' Only Device_Not_Found is defined here. HomeSeer's enumeration has more results, OK among
        ''' them.
        ''' </summary>
        Enum enumPollResult
            Device_Not_Found = 1
        End Enum

        Structure PollResultInfo
            Public Result As enumPollResult
        End Structure

        Function Search(SearchString As String, RegEx As Boolean) As SearchReturn()
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function PluginFunction(proc As String, parms() As Object) As Object
        Function PluginPropertyGet(proc As String, parms() As Object) As Object
        Sub PluginPropertySet(proc As String, value As Object)
        ReadOnly Property Name As String
        Function Capabilities() As Integer
        Function AccessLevel() As Integer
        ReadOnly Property SupportsHS2 As Boolean
        ReadOnly Property HSCOMPort As Boolean
        Function SupportsMultipleInstances() As Boolean
        Function InstanceFriendlyName() As String
        Function InitIO(port As String) As String
        Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        Function GenPage(link As String) As String
        Function PagePut(data As String) As String
        Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Sub HSEvent(EventType As Enums.HSEvent, parms() As Object)
        Function InterfaceStatus() As strInterfaceStatus
        Function PollDevice(dvref As Integer) As PollResultInfo
        Function RaisesGenericCallbacks() As Boolean
        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsAddDevice() As Boolean
        Function ActionCount() As Integer
        Property ActionAdvancedMode As Boolean
        Function ActionBuildUI(sUnique As String, ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ActInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(ActInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function ActionFormatUI(ActInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(ActionNumber As Integer) As String
        Function ActionProcessPostUI(PostData As NameValueCollection, ActInfoIN As strTrigActInfo) As strMultiReturn
        Function HandleAction(ActInfo As strTrigActInfo) As Boolean
        Property Condition(TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property TriggerCount As Integer
        ReadOnly Property TriggerName(TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String
        Function TriggerBuildUI(sUnique As String, TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(TrigInfo As strTrigActInfo) As Boolean
        Function TriggerReferencesDevice(TrigInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function TriggerFormatUI(TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As strTrigActInfo) As strMultiReturn
        Function TriggerTrue(TrigInfo As strTrigActInfo) As Boolean
    End Interface

    ''' <summary>The enumerations the plug-in names.</summary>
    Public Class Enums
        ''' <summary>
        ''' Only CA_IO is here. HomeSeer's enumeration also names security, thermostat, music and
        ''' source-switch capabilities.
        ''' </summary>
        Public Enum eCapabilities
            CA_IO = 4
        End Enum

        ''' <summary>
        ''' Only VALUE_CHANGE is defined here. HomeSeer's enumeration has many more event types,
        ''' such as log, string-change and config-change events.
        ''' </summary>
        Public Enum HSEvent
            VALUE_CHANGE = 1
        End Enum

        ''' <summary>
        ''' Only CallbackOnce is here. HomeSeer's enumeration also has answers that save or cancel
        ''' the page, and one that calls back on a timer.
        ''' </summary>
        Public Enum ConfigDevicePostReturn
            CallbackOnce = 1
        End Enum

        ''' <summary>Device flags, ORed together by DeviceClass.MISC_Set.</summary>
        Public Enum dvMISC
            ''' <summary>
            ''' Three flags are defined here. HomeSeer's enumeration has many more.
            ''' </summary>
            NO_LOG = 1
            SHOW_VALUES = 2
            PLUGIN_BUTTONS = 4
        End Enum

        ''' <summary>
        ''' Only these two are here. HomeSeer's enumeration also has Standalone and a value for a
        ''' relationship that is not set.
        ''' </summary>
        Public Enum eRelationship
            Parent_Root = 1
            Child = 2
        End Enum

        ''' <summary>
        ''' Only Values is here. HomeSeer's enumeration has more ways to render a control, such as
        ''' buttons and sliders.
        ''' </summary>
        Public Enum CAPIControlType
            Values = 1
        End Enum
    End Class

    Public Class CAPI
        ''' <summary>One control request: set device Ref to ControlValue (SetIOMulti).</summary>
        Public Class CAPIControl
            ''' <summary>
            ''' Only the device and the value are kept here. HomeSeer's control also carries its
            ''' label, control type and string.
            ''' </summary>
            Public Property Ref As Integer
            Public Property ControlValue As Double
        End Class
    End Class

    Public Enum eSearchReturn
        r_String_Other = 1
        r_URL = 2
        r_Object = 3
    End Enum

    ''' <summary>One search result (a structure: the plug-in sets it to Nothing and then fills it).</summary>
    Public Structure SearchReturn
        Public RType As eSearchReturn
        Public RDescription As String
        Public RValue As String
        Public RObject As Object
    End Structure

    ''' <summary>A link to a plug-in's page, for RegisterConfigLink and RegisterLink.</summary>
    Public Class WebPageDesc
        Public link As String
        Public linktext As String
        Public page_title As String
        Public plugInName As String
        Public plugInInstance As String
    End Class

    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    Public Class VSVGPairs
        ''' <summary>
        ''' Only SingleValue is here. HomeSeer's enumeration also has a range type.
        ''' </summary>
        Public Enum VSVGPairType
            SingleValue = 1
        End Enum

        ''' <summary>The graphic a device shows at a value.</summary>
        <Serializable>
        Public Class VGPair
            Public Property PairType As VSVGPairType
            Public Property Set_Value As Double
            Public Property Graphic As String
        End Class

        ''' <summary>The status text a device shows at a value, and whether it is a control.</summary>
        <Serializable>
        Public Class VSPair
            Friend ReadOnly ControlStatus As ePairStatusControl
            Public Property PairType As VSVGPairType
            Public Property Render As Enums.CAPIControlType
            Public Property Value As Double
            Public Property Status As String

            Public Sub New(controlStatus As ePairStatusControl)
                Me.ControlStatus = controlStatus
            End Sub
        End Class
    End Class

    Public Class DeviceTypeInfo_m
        <Serializable>
        Public Class DeviceTypeInfo
            ''' <summary>
            ''' HomeSeer's class also holds the device API and the subtype number, which are not
            ''' kept here.
            ''' </summary>
            Public Property Device_Type As Integer
            Public Property Device_SubType_Description As String = ""
        End Class
    End Class

    Public Class PlugExtraData
        ''' <summary>Named values a plug-in keeps with a device.</summary>
        <Serializable>
        Public Class clsPlugExtraData
            ''' <summary>
            ''' Only named values are kept here. HomeSeer's class also keeps unnamed values, and can
            ''' remove and list its entries.
            ''' </summary>
            Private ReadOnly named As New Dictionary(Of String, Object)

            ''' <summary>Adds a named value; False when the name is already there.</summary>
            Public Function AddNamed(key As String, value As Object) As Boolean
                SyncLock named
                    If named.ContainsKey(key) Then Return False
                    named.Add(key, value)
                    Return True
                End SyncLock
            End Function

            ''' <summary>The named value, or Nothing.</summary>
            Public Function GetNamed(key As String) As Object
                SyncLock named
                    Dim value As Object = Nothing
                    named.TryGetValue(key, value)
                    Return value
                End SyncLock
            End Function
        End Class
    End Class

End Namespace
