Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports System.IO
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary

Module Util

    Public Const CA_IO = 4
    Public Const ERR_NONE = 0
    Public Const ERR_SEND = 1
    Public Const ERR_INIT = 2
    Public Const ADDRESS As String = "HAI"      'address used in clients to identify controllable devices of this interface

    Public hs As HomeSeerAPI.IHSApplication
    Public callback As HomeSeerAPI.IAppCallbackAPI
    Public Const IFACE_NAME As String = "HAI"
    Public Const INIFILE = "HAI.ini"
    Public objHAI As HAI_v2
    Public objDBUtil As DBUtil
    Friend colChildDevices As SortedList

    Friend Enum eTriggerType
        ZoneStatus = 2                  'ZoneTrigger...add other trigger types as you wish
        ClockDrift = 1
        Unknown = 0
    End Enum

    Friend Enum eActionType
        Unknown = 0
        AreaAction = 1
        PanelClockAction = 2
    End Enum

    Public Enum enuDBLogTypes
        Normal = 100
        TimeChange = 200
    End Enum

    Public gUseMYSQL As Boolean = False

    Friend Structure strTrigger
        Dim WhichTrigger As eTriggerType
        Dim TrigObj As Object
        Dim Result As Boolean
    End Structure

    Friend Structure strAction
        Dim WhichAction As eActionType
        Dim ActObj As Object
        Dim Result As Boolean
    End Structure

    Public Enum AlarmCommand
        Disarm = 1
        Arm_Day = 2
        Arm_Night = 3
        Arm_Away = 4
        Arm_Vacation = 5
        Arm_Day_Instant = 6
        Arm_Night_Delayed = 7
    End Enum

    Public Enum LogType
        LOG_TYPE_ERROR = 0      ' This display in red and will ALWAYS be seen by user.
        LOG_TYPE_INFO = 1       ' These will be seen by the user.
        LOG_TYPE_DEBUG = 2      ' These will ONLY be shown to the user if they are running in debug mode.
        LOG_TYPE_CONSOLE = 3    ' These are sent to the debug console listener in real time.  Not logged in windows log.
    End Enum


    Public gEXEPath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
    Public gparentDeviceRef As Integer = -1
    Public MyDevice As Integer = -1
    Public instance As String = ""

    Public childDevices As String = "area1,area2,area3,area4,area5,area6,area7,area8"

#Region "HS Interfaces"
    ''--------------------------START TRIGGERS ---------------------------------
    Dim Trig_ARE As AutoResetEvent
    Dim Trig_Thread As Thread
    Dim Trig_Interval As Integer

    ''' <summary>
    ''' Begin the trigger thread, which wakes up every X ms and checks triggers
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Trig_Start()
        Dim bRestart As Boolean = False
        Trig_Interval = hs.GetINISetting("config", "triggerInterval", "500", INIFILE) 'thread wakeup timer (includes trigger processing execution time, so should be larger than that!)

        If Trig_ARE Is Nothing Then Trig_ARE = New AutoResetEvent(False) 'signaled forces an immediate thread wakeup (unused currently)

        If Trig_Thread Is Nothing Then
            bRestart = True
        ElseIf Not Trig_Thread.IsAlive Then
            bRestart = True
        End If

        If bRestart = False Then Exit Sub

        Trig_Thread = New Thread(AddressOf Trig_Proc)
        Trig_Thread.Name = "HAI Trigger Thread"
        Trig_Thread.Priority = ThreadPriority.BelowNormal
        Trig_Thread.Start()
    End Sub

    ''' <summary>
    ''' Trigger processing thread
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Trig_Proc()

        Dim pzlock As New Object
        Try
            'continuously check for trigger (or action) conditions
            While (HSPI.bShutDown = False)
                ' A failure while processing is logged and the loop goes on, so later triggers still fire.
                Try

                If Main.colTrigs Is Nothing Then
                    Trig_ARE.WaitOne(10000)
                    If HSPI.bShutDown = True Then Exit While
                    Continue While
                End If
                If Main.colTrigs.Count < 1 Then
                    Trig_ARE.WaitOne(10000)
                    If HSPI.bShutDown = True Then Exit While
                    Continue While
                End If

                If HSPI.bShutDown = True Then Exit While
                Trig_ARE.WaitOne(Trig_Interval)


                Dim objZone As Classes.Zone
                Dim objZoneTrigger As Classes.ZoneTrigger = Nothing



                'ask HS if any of this plug-in's triggers are true
                Dim TrigInfoS() As HomeSeerAPI.IPlugInAPI.strTrigActInfo = Nothing
                Dim TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo = Nothing

                Try
                    TrigInfoS = Nothing
                    TrigInfoS = callback.TriggerMatches(IFACE_NAME, 1, -1)
                Catch ex As Exception

                End Try

                If TrigInfoS Is Nothing Then Continue While
                If TrigInfoS.Count <= 0 Then Continue While
                ' Zones whose change fired a trigger; their flag is cleared once every trigger has
                ' seen the change.
                Dim firedZones As New List(Of Classes.Zone)
                For Each TrigInfo In TrigInfoS
                    Dim myTrig As strTrigger

                    If TrigInfo.DataIn IsNot Nothing Then
                        If TrigInfo.DataIn.Length > 10 Then
                            myTrig = TriggerFromData(TrigInfo.DataIn)
                        Else
                            myTrig = TriggerFromInfo(TrigInfo)
                        End If
                    Else
                        myTrig = TriggerFromInfo(TrigInfo)
                    End If


                    If myTrig.Result = False Then Continue For
                    If myTrig.TrigObj Is Nothing Then Continue For

                    If myTrig.WhichTrigger = eTriggerType.ZoneStatus Then
                        Try
                            objZoneTrigger = myTrig.TrigObj
                        Catch ex As Exception
                            objZoneTrigger = Nothing
                        End Try
                        If objZoneTrigger Is Nothing Then Continue For
                        'Ok...the status thing for a zone is just as follows
                        '1 = Changes and becomes Status
                        '3 = Change from LastStatus to Status
                        'When we use 3 Status is the new status that we want and the LastStatus is, well...lastStatus
                        'Since we already have the trigger from the TM queue we know what we want, so we can just check the zone
                        'objects status versus the trigger status to see if we have a FIRE!!
                        If objZoneTrigger.ZoneStatus = HSPI.Enums.eZoneTrigger.BECOMES Then
                            objZone = colZones(objZoneTrigger.ZoneId)
                            If objZone Is Nothing Then Continue For
                            If objZone.zoneChanged = False Then Continue For
                            If objZone.zoneId <> objZoneTrigger.ZoneId Then Continue For
                            If objZone.status = objZoneTrigger.ZoneStatusTrigger Then
                                Log("FIRE!  Changes and Becomes...", LogType.LOG_TYPE_DEBUG)
                                Log("-->" & objZone.ToString, LogType.LOG_TYPE_DEBUG)
                                Log("-->" & objZoneTrigger.ToString, LogType.LOG_TYPE_DEBUG)
                                callback.TriggerFire(IFACE_NAME, TrigInfo)
                                firedZones.Add(objZone)
                                SyncLock colZones
                                    colZones.Remove(objZoneTrigger.ZoneId)
                                    colZones.Add(objZoneTrigger.ZoneId, objZone)
                                End SyncLock
                            End If
                        End If
                        If objZoneTrigger.ZoneStatus = HSPI.Enums.eZoneTrigger.CHANGEFROMTO Then
                            objZone = colZones(objZoneTrigger.ZoneId)
                            If objZone Is Nothing Then Continue For
                            If objZone.zoneChanged = False Then Continue For
                            If objZone.zoneId <> objZoneTrigger.ZoneId Then Continue For
                            If objZone.status = objZoneTrigger.ZoneStatusTrigger And objZone.lastStatus = objZoneTrigger.FromZoneStatusTrigger Then
                                Log("FIRE!  Changed from xxx to yyy...", LogType.LOG_TYPE_DEBUG)
                                Log("-->" & objZone.ToString, LogType.LOG_TYPE_DEBUG)
                                Log("-->" & objZoneTrigger.ToString, LogType.LOG_TYPE_DEBUG)
                                callback.TriggerFire(IFACE_NAME, TrigInfo)
                                firedZones.Add(objZone)
                                SyncLock colZones
                                    colZones.Remove(objZoneTrigger.ZoneId)
                                    colZones.Add(objZoneTrigger.ZoneId, objZone)
                                End SyncLock
                            End If
                        End If
                    End If
                Next
                For Each objZone In firedZones
                    objZone.zoneChanged = False
                Next

                Catch ex As Exception
                    Log("Exception in Trig_Proc " & ex.Message, LogType.LOG_TYPE_ERROR)
                End Try
            End While

        Catch ex As Exception
            Log("Exception in Trig_Proc " & ex.Message, LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Come here from action and trigger editor when building events in HomeSeer
    ''' </summary>
    ''' <param name="Data">Serialized object</param>
    ''' <returns>TriggerInfo record with a trigger type, and boolean flag of reading was a success</returns>
    ''' <remarks></remarks>
    Friend Function TriggerFromData(ByRef Data() As Byte) As strTrigger
        TriggerFromData.WhichTrigger = eTriggerType.Unknown
        TriggerFromData.Result = False
        If Data Is Nothing Then Exit Function
        If Data.Length < 1 Then Exit Function

        Dim Result As Boolean = False
        Dim objZoneTrigger As New Classes.ZoneTrigger
        Try
            Result = util.DeSerializeObject(Data, objZoneTrigger)
        Catch ex As Exception
            Result = False
        End Try
        If Result = True And Not (objZoneTrigger Is Nothing) Then
            TriggerFromData.WhichTrigger = eTriggerType.ZoneStatus
            TriggerFromData.TrigObj = objZoneTrigger
            TriggerFromData.Result = True
            Exit Function
        End If

        TriggerFromData.WhichTrigger = eTriggerType.Unknown
        TriggerFromData.TrigObj = Nothing
        TriggerFromData.Result = False
        Exit Function
    End Function


    Friend Function TriggerFromInfo(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As strTrigger
        Dim sKey As String = ""
        sKey = "K" & TrigInfo.UID.ToString

        If colTrigs Is Nothing = False Then
            If colTrigs.ContainsKey(sKey) Then
                Dim o As Object = Nothing
                o = colTrigs.Item(sKey)
                If o Is Nothing = False Then
                    TriggerFromInfo.Result = False
                    If TypeOf o Is Classes.ZoneTrigger Then
                        TriggerFromInfo.WhichTrigger = eTriggerType.ZoneStatus
                        TriggerFromInfo.TrigObj = o
                        TriggerFromInfo.Result = True
                        Exit Function
                    End If
                End If
            End If
        End If

        TriggerFromInfo.WhichTrigger = eTriggerType.Unknown
        TriggerFromInfo.Result = False
        TriggerFromInfo.TrigObj = Nothing
        Exit Function
    End Function


#End Region

    Sub Log(ByVal msg As String, ByVal logType As LogType)
        ' Sub used to send customised messages to the HomeSeer log and the Windows event viewer.
        ' Take note of the logType that has to be passed in.

        Try ' Just in case there was a problem with setting the debug mode (because hs wasn't ready if this sub is called early during load)... Just ignore the error.

            Dim debugMode As String = "normal"
            Dim consoleOutput As Boolean = True
            Dim logToHomeseer As Boolean = True


            If msg Is Nothing Then
                msg = "" ' Just in case.
            End If

            If Not [Enum].IsDefined(GetType(LogType), logType) Then ' Check that the logLevel is real.  When I first wrote the plugin I had logTypes of 0,1,2,3... Later I wanted 0,1,2,4, instead of just passing the true constant.
                logType = LogType.LOG_TYPE_INFO 'For compatibility I will test that the logType is a real LogType Enum.  If not then set it to a sane default of the general information constant instead of creating a new log type...
            End If

            If hs Is Nothing = False Then
                If hs.GetINISetting("config", "logmode", "normal", INIFILE).ToLower = "debug" Then debugMode = "debug"
                If hs.GetINISetting("config", "logToHomeseer", "True", INIFILE).ToLower = "false" Then logToHomeseer = False
                If hs.GetINISetting("config", "consoleOutput", "True", INIFILE).ToLower = "false" Then consoleOutput = False

                If debugMode = "debug" Then ' extra log info if debug mode is set... also, I like to timestamp everything.
                    Dim debugFile As String = hs.GetINISetting("config", "debugFile", "Logs/HAI.log", INIFILE)
                    IO.File.AppendAllText(debugFile, vbNewLine & Now & " [" & logType & "]  [" & msg & "]")
                    If consoleOutput Then Console.WriteLine(Now & "--" & msg)
                    If (logToHomeseer And (logType = LogType.LOG_TYPE_ERROR)) Then hs.WriteLog(IFACE_NAME, msg) ' Errors always show.
                Else
                    If (logToHomeseer And (logType <> LogType.LOG_TYPE_DEBUG)) Then hs.WriteLog(IFACE_NAME, msg) ' Only log non debug messages to windows log.
                    If (consoleOutput And (logType <> LogType.LOG_TYPE_DEBUG)) Then Console.WriteLine(msg)
                End If

                If objDBUtil Is Nothing = False Then
                    If gUseMYSQL Then
                        If msg.StartsWith("DBUtil") = False Then
                            objDBUtil.DBLog(enuDBLogTypes.Normal, msg)
                        End If
                    End If
                End If
            Else
                Console.WriteLine("Cant connect to HS!")
            End If
        Catch ex As Exception
            Console.WriteLine("Exception in LOG of HAI: " & ex.Message)
        End Try
    End Sub

    Friend Sub Delete_All_Devices()
        Dim dev As DeviceClass
        Dim data As PlugExtraData.clsPlugExtraData = Nothing
        Dim DevEnum As clsDeviceEnumeration
        DevEnum = hs.GetDeviceEnumerator
        If DevEnum Is Nothing Then
            Throw New Exception("HAI failed to get a device enumerator from HomeSeer.")
        End If

        Do While Not DevEnum.Finished
            dev = DevEnum.GetNext
            If dev Is Nothing Then Continue Do
            If dev.Interface(Nothing) Is Nothing = False Then
                If dev.Interface(Nothing).Trim() = IFACE_NAME Then
                    hs.DeleteDevice(dev.Ref(Nothing))
                    hs.SaveEventsDevices()
                End If
            End If
        Loop

    End Sub

    Friend Function updateParentDeviceRef(ByVal pref As Integer, ByVal s As String, ByVal b As Boolean) As Integer
        Dim ret As Boolean = False
        Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(pref)
        If dv Is Nothing Then Return False
        hs.SetDeviceString(pref, s, b)
        ret = True
        Return ret
    End Function

    Friend Function findParentDeviceRef() As Integer
        Dim dev As DeviceClass
        Dim extraData As PlugExtraData.clsPlugExtraData = Nothing
        Dim devicesFound As Boolean = False
        Dim DevEnum As clsDeviceEnumeration
        Dim mDevice As Integer = -1
        DevEnum = hs.GetDeviceEnumerator
        If DevEnum Is Nothing Then
            Throw New Exception("HAI failed to get a device enumerator from HomeSeer.")
        End If
        devicesFound = False
        Do While Not DevEnum.Finished
            dev = DevEnum.GetNext
            If dev Is Nothing Then Continue Do
            If dev.Interface(Nothing) Is Nothing = False Then
                If dev.Interface(Nothing).Trim() = IFACE_NAME Then
                    extraData = dev.PlugExtraData_Get(hs)
                    If extraData Is Nothing = False Then
                        If extraData.GetNamed("plugin") = IFACE_NAME Then
                            mDevice = dev.Ref(hs)
                            Exit Do
                        End If
                    End If
                End If

            End If
        Loop
        Return mDevice

    End Function


    ''' <summary>
    ''' This subroutine is added by me for HAI.  I think it should have been implemented in the framework,
    ''' but it wasn't.  This searches all of the device names for a name of "HAI" (my name).  If it exists
    ''' then that device is used instead of creating a new one (i.e. your devices are saved).
    ''' If the device does not exist then a parent device is created with a default name of "HAI") and all
    ''' child devices are created right off the bat.
    ''' </summary>
    Friend Sub Find_Create_Devices()

        Dim childDeviceRef As Integer
        Dim chDevices As New List(Of DeviceClass)
        Dim devicesNotFound As Boolean = False
        Dim devicesFound As Boolean = False
        Dim extraData As PlugExtraData.clsPlugExtraData = Nothing
        Dim dtiComp As New DeviceTypeInfo_m.DeviceTypeInfo()
        Dim dev As DeviceClass
        colChildDevices = New SortedList
        Log("Checking root devices for HAI...", LogType.LOG_TYPE_DEBUG)
        Dim DevEnum As clsDeviceEnumeration
        DevEnum = hs.GetDeviceEnumerator
        If DevEnum Is Nothing Then
            Throw New Exception("HAI failed to get a device enumerator from HomeSeer.")
        End If
        devicesFound = False

        Do While Not DevEnum.Finished
            dev = DevEnum.GetNext
            If dev Is Nothing Then Continue Do
            If dev.Interface(Nothing) Is Nothing = False Then
                If dev.Interface(Nothing).Trim() = IFACE_NAME Then
                    extraData = dev.PlugExtraData_Get(hs)
                    If extraData Is Nothing = False Then
                        If extraData.GetNamed("plugin") = IFACE_NAME Then
                            devicesFound = True
                            devicesNotFound = False ' Don't need both, but easier to understand the code if set here too.
                            Exit Do ' Don't really want to exit here as I want to check every device, but HS is hogging the plugExtraData such that only the first item set can be retrieved.... So only the first child device is retrieved. 
                        End If
                    End If

                End If
            End If
        Loop
        If devicesFound = False Then
            Log("--->Could not find parent device for HAI.  Creating parent/children...", LogType.LOG_TYPE_DEBUG)
            Dim myRef As Integer = CreateParentDevice()
            colChildDevices.Add("area1", CreateChildDevice("area1", myRef, "HAI"))
            colChildDevices.Add("area2", CreateChildDevice("area2", myRef, "HAI"))
            colChildDevices.Add("area3", CreateChildDevice("area3", myRef, "HAI"))
            colChildDevices.Add("area4", CreateChildDevice("area4", myRef, "HAI"))
            colChildDevices.Add("area5", CreateChildDevice("area5", myRef, "HAI"))
            colChildDevices.Add("area6", CreateChildDevice("area6", myRef, "HAI"))
            colChildDevices.Add("area7", CreateChildDevice("area7", myRef, "HAI"))
            colChildDevices.Add("area8", CreateChildDevice("area8", myRef, "HAI"))

            devicesNotFound = True
        Else ' If we found the root device then lets see if the children are there...
            Dim childDeviceNames As String() = childDevices.Split(",")
            For i = 0 To childDeviceNames.Length - 1
                devicesFound = False
                Dim x As Integer() = dev.AssociatedDevices(hs)
                For k As Integer = 0 To dev.AssociatedDevices_Count(hs) - 1

                    Dim d As DeviceClass = hs.GetDeviceByRef(x(k))
                    If d Is Nothing Then
                        devicesFound = False
                        GoTo nextDev
                    End If

                    dtiComp = d.DeviceType_Get(hs)
                    childDeviceRef = d.Ref(hs)

                    If dtiComp.Device_SubType_Description = childDeviceNames(i) Then
                        devicesFound = True
                        Exit For
                    End If
nextDev:
                Next
                If devicesFound = False Then 'Did not find device in the current list! Override was successful...
                    Log("----> Child device [" & childDeviceNames(i) & "]  missing.  Adding back to parent device...", LogType.LOG_TYPE_DEBUG)
                    colChildDevices.Add(childDeviceNames(i), CreateChildDevice(childDeviceNames(i), dev.Ref(hs), "HAI"))
                Else
                    colChildDevices.Add(childDeviceNames(i), childDeviceRef)
                End If
            Next
        End If

        Log("Device initialization is complete.", LogType.LOG_TYPE_DEBUG)

    End Sub

    Friend Sub SynchronizeZones()


        Dim mDevice As Integer
        For i = 0 To colZones.Count - 1
            Dim zone As Classes.Zone = colZones.GetByIndex(i)
            Dim zoneId As Integer = zone.zoneId
            mDevice = DeviceExists(gparentDeviceRef, zone.name)
            If mDevice < 0 Then mDevice = CreateChildDevice(zone, gparentDeviceRef, "HAI")
            zone.hsDeviceRef = mDevice
            zone.hsParentRef = gparentDeviceRef
            colZones.Remove(zoneId)
            colZones.Add(zoneId, zone)
            hs.SetDeviceString(mDevice, zone.statusText, True)
            hs.SetDeviceLastChange(mDevice, Now)
        Next

    End Sub

    Public Function DeviceExists(ByVal pRef As Integer, ByVal devName As String) As Integer
        Dim mDevice As Integer = -1
        Dim dtiComp As New DeviceTypeInfo_m.DeviceTypeInfo()
        Dim d As DeviceClass = hs.GetDeviceByRef(pRef)
        Dim x As Integer() = d.AssociatedDevices(hs)
        For j As Integer = 0 To d.AssociatedDevices_Count(hs) - 1
            Dim x1 As DeviceClass = hs.GetDeviceByRef(x(j))
            dtiComp = x1.DeviceType_Get(hs)
            If dtiComp.Device_SubType_Description = devName Then
                mDevice = x1.Ref(hs)
                Exit For
            End If
        Next
        Return mDevice
    End Function

    ''' <summary>
    ''' Creates a child device for a parent interface device.
    ''' </summary>
    ''' <param name="z">Zone of the child device to be created.</param>
    ''' <param name="pRef">Parent Device ID</param>
    ''' <param name="sInterface">Interface of parent device.</param>
    ''' <returns>Returns Integer value of created Child Device.</returns>
    Public Function CreateChildDevice(ByVal z As Classes.Zone, ByVal pRef As Integer, ByVal sInterface As String) As Integer
        Dim addData(1) As String        'Add additional data fields to the child devices
        Dim dtiComp As New DeviceTypeInfo_m.DeviceTypeInfo
        Dim dp As DeviceClass
        Dim pDev As DeviceClass
        Dim imageLocation As String = hs.GetINISetting("config", "imageFileLocation", "images/HAI/", INIFILE)

        Dim lstImages As New List(Of String)
        Dim createdDeviceRef As Integer

        Try
            pDev = hs.GetDeviceByRef(pRef)

            createdDeviceRef = hs.NewDeviceRef(z.name)

            dp = hs.GetDeviceByRef(createdDeviceRef)
            dp.Code(hs) = hs.GetNextVirtualCode

            addData(0) = "HAI"
            addData(1) = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            dp.AdditionalDisplayData(hs) = addData

            dp.Address(hs) = "HAI"
            dp.Device_Type_String(hs) = sInterface
            dtiComp.Device_Type = CA_IO
            dtiComp.Device_SubType_Description = z.name
            dp.DeviceType_Set(hs) = dtiComp

            dp.Interface(hs) = "HAI"
            dp.InterfaceInstance(hs) = ""
            dp.Last_Change(hs) = Now
            dp.Location(hs) = "HAI"
            dp.Location2(hs) = sInterface


            ' Set the graphic
            Dim DVGP_dc As VSVGPairs.VGPair
            DVGP_dc = New VSVGPairs.VGPair
            DVGP_dc.PairType = VSVGPairs.VSVGPairType.SingleValue
            DVGP_dc.Set_Value = 0
            DVGP_dc.Graphic = imageLocation & "doorOpen_64.png"
            hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_dc)

            DVGP_dc = New VSVGPairs.VGPair
            DVGP_dc.PairType = VSVGPairs.VSVGPairType.SingleValue
            DVGP_dc.Set_Value = 1
            DVGP_dc.Graphic = imageLocation & "doorClosed_64.png"
            hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_dc)

            dp.Image(hs) = imageLocation & "hai.jpg"
            dp.ImageLarge(hs) = imageLocation & "hai.jpg"

            dp.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            dp.MISC_Set(hs, Enums.dvMISC.PLUGIN_BUTTONS)
            dp.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dp.Status_Support(hs) = True

            dp.UserNote(hs) = "This device was built by the HAI Plugin v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            hs.SetDeviceString(createdDeviceRef, z.statusText, False)

            pDev.AssociatedDevice_Add(hs, createdDeviceRef)
            dp.AssociatedDevice_ClearAll(hs)

            'Setting up the associted devices to one another...
            dp.AssociatedDevice_Add(hs, pDev.Ref(hs))

            dp.Relationship(hs) = Enums.eRelationship.Child
            pDev.Relationship(hs) = Enums.eRelationship.Parent_Root

            hs.SaveEventsDevices()
        Catch ex As Exception
            Log("createChildDevice zone: " & ex.Message, LogType.LOG_TYPE_DEBUG)
            Throw New Exception("createChildDevice zone: " & ex.Message)
        Finally
            Log("--->Parent [" & sInterface & "]    Child [" & z.name & "] added...", LogType.LOG_TYPE_DEBUG)
        End Try

        Return createdDeviceRef
    End Function

    Public Function CreateChildDevice(ByVal newDeviceName As String, ByVal pRef As Integer, ByVal sInterface As String) As Integer
        Dim valuesSet As Boolean = False
        Dim addData(1) As String
        Dim dtiComp As New DeviceTypeInfo_m.DeviceTypeInfo
        Dim dp As DeviceClass
        Dim pDev As DeviceClass
        Dim imageLocation As String = hs.GetINISetting("config", "imageFileLocation", "images/HAI/", INIFILE)

        Dim lstImages As New List(Of String)
        Dim ctrlPair As VSVGPairs.VSPair
        Dim createdDeviceRef As Integer
        Try
            ' Make the HAI subclass
            Dim tmp As New HAI_v2
            'Connect to the parent device object
            pDev = hs.GetDeviceByRef(pRef)

            'hs.NewDeviceRef creates a new device with the specified name in the HS database
            'and returns a reference value that can be saved by the plugin to recall the device later.
            createdDeviceRef = hs.NewDeviceRef(newDeviceName)
            'hs.GetDeviceByRef() opens a device object that can be accessed. This is used to configure
            'and otherwise change the device. Note that this function may return noting if you call it
            'before the HS database has been initialized.
            dp = hs.GetDeviceByRef(createdDeviceRef)
            'Generates a temp code number for this device for the life of the current
            'HS run.
            dp.Code(hs) = hs.GetNextVirtualCode
            ' Adds a line to the DIsplay y in HOmeSeer. By convention the first line is the 
            ' name of the interface(plugin) and the version
            addData(0) = "HAI"
            addData(1) = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            dp.AdditionalDisplayData(hs) = addData
            'This is an address that is stored with the devices that can be used to identify devices.
            dp.Address(hs) = "HAI"
            dp.Device_Type_String(hs) = sInterface
            dtiComp.Device_Type = CA_IO
            dtiComp.Device_SubType_Description = newDeviceName
            dp.DeviceType_Set(hs) = dtiComp
            'Interface = the plugin name...
            dp.Interface(hs) = "HAI"
            dp.InterfaceInstance(hs) = ""
            dp.Last_Change(hs) = Now
            dp.Location(hs) = "HAI"
            dp.Location2(hs) = sInterface

            Select Case newDeviceName
                Case "area1", "area2", "area3", "area4", "area5", "area6", "area7", "area8"
                    ' Set the graphic
                    Dim DVGP_alarm As VSVGPairs.VGPair
                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 0
                    DVGP_alarm.Graphic = imageLocation & "alarmPlain_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 1
                    DVGP_alarm.Graphic = imageLocation & "alarmDisarmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 2
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 3
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 4
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 5
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 6
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)

                    DVGP_alarm = New VSVGPairs.VGPair
                    DVGP_alarm.PairType = VSVGPairs.VSVGPairType.SingleValue
                    DVGP_alarm.Set_Value = 7
                    DVGP_alarm.Graphic = imageLocation & "alarmArmed_64.png"
                    hs.DeviceVGP_AddPair(createdDeviceRef, DVGP_alarm)


                    ctrlPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    ctrlPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                    ctrlPair.Render = Enums.CAPIControlType.Values
                    ctrlPair.Value = 0
                    ctrlPair.Status = "Alarm Command"

                    hs.DeviceVSP_AddPair(createdDeviceRef, ctrlPair)
                    lstImages = tmp.GetAlarmCommandList()

                    For i = 0 To lstImages.Count - 1
                        Dim ss = Split(lstImages(i), ",")
                        ctrlPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
                        ctrlPair.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ctrlPair.Render = Enums.CAPIControlType.Values
                        ctrlPair.Value = CInt(ss(0))
                        ctrlPair.Status = CStr(ss(1))
                        hs.DeviceVSP_AddPair(createdDeviceRef, ctrlPair)
                    Next
            End Select
            'You must use this routine to change the image associated with an interface device


            dp.Image(hs) = imageLocation & "hai.jpg"
            dp.ImageLarge(hs) = imageLocation & "hai.jpg"
            'address, name, interface and instance should not be changed once set
            'device type info cannot be changed using this method (use dp.DeviceTypeSet())
            'Misc flags can be ORed into the dp to indicate certain basic conditions
            dp.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            dp.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            dp.Status_Support(hs) = True
            'Display data is information that is shown on the device display page.... it is fixed
            'once the device is created. This is a bit different from the Addition display data
            dp.UserNote(hs) = "This device was built by the HAI Plugin v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            hs.SetDeviceString(createdDeviceRef, "Not Set", False)

            pDev.AssociatedDevice_Add(hs, createdDeviceRef)
            dp.AssociatedDevice_ClearAll(hs)

            'Updated this to allow the root device ref to be sent to create child calls.
            dp.AssociatedDevice_Add(hs, pDev.Ref(hs))

            ' Set the device relationships.  This dictates who is the parent and who is the child.  
            ' which as far as I am concerned is backwards in HomeSeer....
            dp.Relationship(hs) = Enums.eRelationship.Child

            pDev.Relationship(hs) = Enums.eRelationship.Parent_Root

            hs.SaveEventsDevices()
        Catch ex As Exception
            Log("createChildDevice: " & ex.Message, LogType.LOG_TYPE_DEBUG)
            Throw New Exception("createChildDevice: " & ex.Message)
        Finally
            Log("--->Parent [" & sInterface & "]    Child [" & newDeviceName & "] added...", LogType.LOG_TYPE_DEBUG)
        End Try

        CreateChildDevice = createdDeviceRef
        Exit Function
    End Function

    Private Function CreateParentDevice() As Integer
        Dim addData(1) As String
        Dim dtiComp As New DeviceTypeInfo_m.DeviceTypeInfo
        Dim pDev As DeviceClass
        Dim imageLocation As String = hs.GetINISetting("config", "imageFileLocation", "images/HAI/", INIFILE)
        Dim extraData As PlugExtraData.clsPlugExtraData = Nothing
        Try

            'hs.NewDeviceRef creates a new device with the specified name in the HS database
            'and returns a reference value that can be saved by the plugin to recall the device later.
            CreateParentDevice = hs.NewDeviceRef("Root Device")
            If CreateParentDevice < 0 Then
                Exit Function
            End If
            ' Things worked....
            hs.SaveEventsDevices() 'Added this to get the device ref created in the database right away.
            'hs.GetDeviceByRef() opens a device object that can be accessed. This is used to configure
            'and otherwise change the device. Note that this function may return noting if you call it
            'before the HS database has been initialized.
            pDev = hs.GetDeviceByRef(CreateParentDevice)
            'Generates a temp code number for this device for the life of the current
            'HS run.
            pDev.Code(hs) = hs.GetNextVirtualCode
            ' Setup the plugext data
            extraData = New PlugExtraData.clsPlugExtraData
            extraData.AddNamed("plugin", IFACE_NAME)
            pDev.PlugExtraData_Set(hs) = extraData

            ' Adds a line to the DIsplay y in HOmeSeer. By convention the first line is the 
            ' name of the interface(plugin) and the version
            addData(0) = "HAI"
            addData(1) = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            pDev.AdditionalDisplayData(hs) = addData
            'This is an address that is stored with the devices that can be used to identify devices.
            pDev.Address(hs) = "HAI"
            pDev.Device_Type_String(hs) = "HAI"
            dtiComp.Device_Type = CA_IO
            dtiComp.Device_SubType_Description = "Root Device"
            pDev.DeviceType_Set(hs) = dtiComp
            'Interface = the plugin name...
            pDev.Interface(hs) = "HAI"
            pDev.InterfaceInstance(hs) = ""
            pDev.Last_Change(hs) = Now
            pDev.Location(hs) = "HAI"
            pDev.Location2(hs) = "HAI"


            pDev.Image(hs) = imageLocation & "hai.jpg"
            pDev.ImageLarge(hs) = imageLocation & "hai.jpg"
            'address, name, interface and instance should not be changed once set
            'device type info cannot be changed using this method (use dp.DeviceTypeSet())
            'Misc flags can be ORed into the dp to indicate certain basic conditions
            pDev.MISC_Set(hs, Enums.dvMISC.NO_LOG)
            pDev.MISC_Set(hs, Enums.dvMISC.PLUGIN_BUTTONS)
            pDev.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)

            'Display data is information that is shown on the device display page.... it is fixed
            'once the device is created. This is a bit different from the Addition display data
            pDev.UserNote(hs) = "This device was built by the HAI"
            hs.SetDeviceString(CreateParentDevice, "Not Set", False)

            'Set the graphic
            Dim DVGP_dc As VSVGPairs.VGPair
            DVGP_dc = New VSVGPairs.VGPair
            DVGP_dc.PairType = VSVGPairs.VSVGPairType.SingleValue
            DVGP_dc.Set_Value = 0
            DVGP_dc.Graphic = imageLocation & "alarmPlain_64.png"
            hs.DeviceVGP_AddPair(CreateParentDevice, DVGP_dc)

        Catch ex As Exception
            Throw New Exception("CreateParentDevice: " & ex.Message)
        End Try
        hs.SaveEventsDevices()
        Log("--->Parent Device for HAI added...", LogType.LOG_TYPE_INFO)
        Exit Function
    End Function

    Public Sub Add_Update_Action(ByVal Act As Object)
        ' I use a SortedList to reference things by index.  In the SortedList I also have a Key.
        ' I can use that Key to see if the ID # exists.  This is used to prevent adding something 
        ' that has already been added.
        If Act Is Nothing Then Exit Sub
        Dim sKey As String = ""
        If TypeOf Act Is Classes.PanelClockAction Then
            Dim obj As Classes.PanelClockAction = Nothing
            Try
                obj = CType(Act, Classes.PanelClockAction)
            Catch ex As Exception
                obj = Nothing
            End Try
            If obj Is Nothing = False Then
                If obj.ActionUID < 1 Then Exit Sub
                sKey = "K" & obj.ActionUID.ToString
                If colActs.ContainsKey(sKey) Then colActs.Remove(sKey)
                colActs.Add(sKey, obj)
            End If
        End If

        If TypeOf Act Is Classes.AreaAction Then
            Dim obj As Classes.AreaAction = Nothing
            Try
                obj = CType(Act, Classes.AreaAction)
            Catch ex As Exception
                obj = Nothing
            End Try
            If obj Is Nothing = False Then
                If obj.ActionUID < 1 Then Exit Sub
                sKey = "K" & obj.ActionUID.ToString
                If colActs.ContainsKey(sKey) Then colActs.Remove(sKey)
                colActs.Add(sKey, obj)
            End If
        End If

    End Sub

    Friend Function ActionFromInfo(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As strAction
        Dim sKey As String = ""
        sKey = "K" & ActInfo.UID.ToString

        If colActs Is Nothing = False Then
            If colActs.ContainsKey(sKey) Then
                Dim o As Object = Nothing
                o = colActs.Item(sKey)
                If o Is Nothing = False Then
                    ActionFromInfo.Result = False
                    If TypeOf o Is Classes.AreaAction Then
                        ActionFromInfo.WhichAction = eActionType.AreaAction
                        ActionFromInfo.ActObj = o
                        ActionFromInfo.Result = True
                        Exit Function
                    End If
                    If TypeOf o Is Classes.PanelClockAction Then
                        ActionFromInfo.WhichAction = eActionType.PanelClockAction
                        ActionFromInfo.ActObj = o
                        ActionFromInfo.Result = True
                        Exit Function
                    End If
                End If
            End If
        End If

        ActionFromInfo.WhichAction = eActionType.Unknown
        ActionFromInfo.Result = False
        ActionFromInfo.ActObj = Nothing
        Exit Function
    End Function


    ''' <summary>
    ''' Come here from action editor when making an event, to get the action info
    ''' </summary>
    ''' <param name="Data">Serialized object</param>
    ''' <returns>ActionInfo record with an action type and boolean flag</returns>
    ''' <remarks>Right now only one type of action is created...add other action types as the object if necessary</remarks>
    Friend Function ActionFromData(ByRef Data() As Byte) As strAction
        ActionFromData.WhichAction = eActionType.Unknown
        ActionFromData.Result = False
        If Data Is Nothing Then Exit Function
        If Data.Length < 1 Then Exit Function

        Dim Result As Boolean = False
        Dim objAreaAction As New Classes.AreaAction
        Try
            Result = util.DeSerializeObject(Data, objAreaAction)
        Catch ex As Exception
            Result = False
        End Try
        If Result = True And Not (objAreaAction Is Nothing) Then
            ActionFromData.WhichAction = eActionType.AreaAction
            ActionFromData.ActObj = objAreaAction
            ActionFromData.Result = True
            Exit Function
        End If

        ActionFromData.WhichAction = eActionType.Unknown
        ActionFromData.ActObj = Nothing
        ActionFromData.Result = False
        Exit Function
    End Function


    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False

        Dim ms As New IO.MemoryStream
        Dim bf As New BinaryFormatter

        Try
            bf.Serialize(ms, ObjIn)
            ReDim bteOut(CInt(ms.Length - 1)) 'redimension as necessary
            bteOut = ms.ToArray
            Return True
        Catch ex As Exception
            Log("HAI Error: Serializing object " & ObjIn.ToString & " :" & ex.Message, LogType.LOG_TYPE_ERROR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serialize an object into hex string stream.  
    ''' </summary>
    ''' <param name="ObjIn">Serializable object</param>
    ''' <param name="HexOut">Hex string output of object</param>
    ''' <returns>True if Ok, else false.  HexOut is initialized to null and lost ups a text counter of Hex values upon completion.</returns>
    ''' <remarks></remarks>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean
        If ObjIn Is Nothing Then Return False

        Dim ms As New IO.MemoryStream
        Dim bf As New BinaryFormatter

        Try
            bf.Serialize(ms, ObjIn)
            Dim bytes(CInt(ms.Length - 1)) As Byte 'redimension as necessary
            bytes = ms.ToArray

            'Implemented to be cross platform...just because I thought of supportig unix in the future...
            'HomeSeer doesn't though (I don't think, unless you use mono, etc.)
            HexOut = ""
            For i = 0 To bytes.Length - 1
                HexOut = HexOut & bytes(i).ToString("x2").ToUpper
            Next
            Return True
        Catch ex As Exception
            Log("HAI Error: Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message, LogType.LOG_TYPE_ERROR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deserialize any binary object to an ObjOut as defined by ObjOut.
    ''' ObjOut IS NOT cleared to Nothing by this function before loading the serialized data. 
    ''' </summary>
    ''' <param name="bteIn">Serialized data in byte array</param>
    ''' <param name="ObjOut">Set to an object that has the same type as the one that was serialized.</param>
    ''' <returns>True if Ok, else false</returns>
    ''' <remarks></remarks>
    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False


        If ObjOut Is Nothing Then
            Return False
        End If

        Dim bnfObj As BinaryFormatter = New BinaryFormatter
        Dim typObj As System.Type
        Dim obj As Object

        Try
            typObj = ObjOut.GetType
            ObjOut = Nothing
            Dim ms As New IO.MemoryStream(bteIn)
            obj = bnfObj.Deserialize(ms)
            If obj Is Nothing Then Return False

            Dim typObj2 As System.Type
            typObj2 = obj.GetType
            If typObj2.Equals(typObj) = False Then Return False

            ObjOut = obj
            If ObjOut Is Nothing Then Return False
            Return True

        Catch ie As InvalidCastException
            Return False
        Catch ex As Exception
            Log("HAI Error: DeSerializing object: " & ex.Message, LogType.LOG_TYPE_ERROR)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deserialize any binary object to an ObjOut as defined by ObjOut, from a string stream
    ''' ObjOut IS NOT cleared to Nothing by this function before loading the serialized data
    ''' </summary>
    ''' <param name="HexIn">Serialized data in Hex String</param>
    ''' <param name="ObjOut">Set to an object that has the same type as the one that was serialized.</param>
    ''' <returns>True if Ok, else false</returns>
    ''' <remarks></remarks>
    Public Function DeSerializeObject(ByRef HexIn As String, ByRef ObjOut As Object) As Boolean
        If HexIn Is Nothing Then Return False
        If String.IsNullOrEmpty(HexIn.Trim) Then Return False


        If ObjOut Is Nothing Then
            Return False
        End If

        Dim bnfObj As BinaryFormatter = New BinaryFormatter
        Dim typObj As System.Type
        Dim obj As Object

        Try
            'Try a MemoryStream form
            Dim cnt As Integer = CInt(HexIn.Length / 2 - 1) 'this is the dimensioned size
            Dim bytes((cnt)) As Byte

            For i = 0 To cnt
                bytes(i) = CByte("&H" & HexIn.Substring(i * 2, 2))
            Next
            typObj = ObjOut.GetType
            ObjOut = Nothing
            Dim ms As New IO.MemoryStream(bytes)
            obj = bnfObj.Deserialize(ms)

            If obj Is Nothing Then Return False

            Dim typObj2 As System.Type
            typObj2 = obj.GetType
            If typObj2.Equals(typObj) = False Then Return False

            ObjOut = obj
            If ObjOut Is Nothing Then Return False
            Return True

        Catch ie As InvalidCastException
            Return False
        Catch ex As Exception
            Log("HAI Error: DeSerializing object: " & ex.Message, LogType.LOG_TYPE_ERROR)
            Return False
        End Try
    End Function
End Module
