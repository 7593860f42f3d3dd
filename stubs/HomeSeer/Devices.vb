' Stand-in for HomeSeer HS3's device classes (namespace Scheduler.Classes of HomeSeerAPI.dll): a device
' and the device enumerator, with the members the HAI plug-in's files use. Every member takes the
' HomeSeer object as its first argument, as HS3's do; here it may be Nothing, the device holds its data.
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>
    ''' A HomeSeer device. GetDeviceByRef hands out the stored device itself, so the plug-in's setters
    ''' change HomeSeer's device; SaveEventsDevices writes it to Data/.
    ''' </summary>
    <Serializable>
    Public Class DeviceClass
        Friend mRef As Integer
        Friend mName As String = ""
        Friend mLocation As String = ""
        Friend mLocation2 As String = ""
        Friend mAddress As String = ""
        Friend mCode As String = ""
        Friend mInterface As String = ""
        Friend mInterfaceInstance As String = ""
        Friend mDeviceTypeString As String = ""
        Friend mImage As String = ""
        Friend mImageLarge As String = ""
        Friend mUserNote As String = ""
        Friend mAdditionalDisplayData As String() = New String() {}
        Friend mLastChange As Date = Now
        Friend mValue As Double
        Friend mString As String = ""
        Friend mMisc As Integer
        Friend mStatusSupport As Boolean
        Friend mRelationship As Enums.eRelationship
        Friend mAssociated As New List(Of Integer)
        Friend mExtraData As PlugExtraData.clsPlugExtraData
        Friend mTypeInfo As New DeviceTypeInfo_m.DeviceTypeInfo
        Friend mVSPairs As New List(Of VSVGPairs.VSPair)
        Friend mVGPairs As New List(Of VSVGPairs.VGPair)

        Public Sub New()
        End Sub

        ''' <summary>A copy with its own lists, taken under the device's lock (for saving).</summary>
        Friend Function Snapshot() As DeviceClass
            SyncLock Me
                Dim copy As DeviceClass = CType(MemberwiseClone(), DeviceClass)
                ' The lists and the display-data array are copied so that the list Save serializes
                ' shares none of them with the live device. The pair, type-info and extra-data
                ' objects themselves are still shared.
                copy.mAssociated = New List(Of Integer)(mAssociated)
                copy.mVSPairs = New List(Of VSVGPairs.VSPair)(mVSPairs)
                copy.mVGPairs = New List(Of VSVGPairs.VGPair)(mVGPairs)
                If mAdditionalDisplayData IsNot Nothing Then copy.mAdditionalDisplayData = CType(mAdditionalDisplayData.Clone(), String())
                Return copy
            End SyncLock
        End Function

        Public ReadOnly Property Ref(hs As IHSApplication) As Integer
            Get
                Return mRef
            End Get
        End Property

        Public Property Name(hs As IHSApplication) As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property

        Public Property Location(hs As IHSApplication) As String
            Get
                Return mLocation
            End Get
            Set(value As String)
                mLocation = value
            End Set
        End Property

        Public Property Location2(hs As IHSApplication) As String
            Get
                Return mLocation2
            End Get
            Set(value As String)
                mLocation2 = value
            End Set
        End Property

        Public Property Address(hs As IHSApplication) As String
            Get
                Return mAddress
            End Get
            Set(value As String)
                mAddress = value
            End Set
        End Property

        Public Property Code(hs As IHSApplication) As String
            Get
                Return mCode
            End Get
            Set(value As String)
                mCode = value
            End Set
        End Property

        ''' <summary>The name of the plug-in that owns the device.</summary>
        Public Property [Interface](hs As IHSApplication) As String
            Get
                Return mInterface
            End Get
            Set(value As String)
                mInterface = value
            End Set
        End Property

        Public Property InterfaceInstance(hs As IHSApplication) As String
            Get
                Return mInterfaceInstance
            End Get
            Set(value As String)
                mInterfaceInstance = value
            End Set
        End Property

        Public Property Device_Type_String(hs As IHSApplication) As String
            Get
                Return mDeviceTypeString
            End Get
            Set(value As String)
                mDeviceTypeString = value
            End Set
        End Property

        Public Property Image(hs As IHSApplication) As String
            Get
                Return mImage
            End Get
            Set(value As String)
                mImage = value
            End Set
        End Property

        Public Property ImageLarge(hs As IHSApplication) As String
            Get
                Return mImageLarge
            End Get
            Set(value As String)
                mImageLarge = value
            End Set
        End Property

        Public Property UserNote(hs As IHSApplication) As String
            Get
                Return mUserNote
            End Get
            Set(value As String)
                mUserNote = value
            End Set
        End Property

        Public Property AdditionalDisplayData(hs As IHSApplication) As String()
            Get
                Return mAdditionalDisplayData
            End Get
            Set(value As String())
                mAdditionalDisplayData = value
            End Set
        End Property

        Public Property Last_Change(hs As IHSApplication) As Date
            Get
                Return mLastChange
            End Get
            Set(value As Date)
                mLastChange = value
            End Set
        End Property

        Public Property Status_Support(hs As IHSApplication) As Boolean
            Get
                Return mStatusSupport
            End Get
            Set(value As Boolean)
                mStatusSupport = value
            End Set
        End Property

        Public Property Relationship(hs As IHSApplication) As Enums.eRelationship
            Get
                Return mRelationship
            End Get
            Set(value As Enums.eRelationship)
                mRelationship = value
            End Set
        End Property

        ''' <summary>Sets a flag (ORed into the device's flags).</summary>
        Public Sub MISC_Set(hs As IHSApplication, misc As Enums.dvMISC)
            SyncLock Me
                mMisc = mMisc Or misc
            End SyncLock
        End Sub

        Public WriteOnly Property DeviceType_Set(hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Set(value As DeviceTypeInfo_m.DeviceTypeInfo)
                mTypeInfo = value
            End Set
        End Property

        Public Function DeviceType_Get(hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Return mTypeInfo
        End Function

        Public WriteOnly Property PlugExtraData_Set(hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Set(value As PlugExtraData.clsPlugExtraData)
                mExtraData = value
            End Set
        End Property

        ''' <summary>The plug-in's extra data, or Nothing when none was set.</summary>
        Public Function PlugExtraData_Get(hs As IHSApplication) As PlugExtraData.clsPlugExtraData
            Return mExtraData
        End Function

        ''' <summary>Associates another device (once).</summary>
        Public Sub AssociatedDevice_Add(hs As IHSApplication, ref As Integer)
            SyncLock Me
                If Not mAssociated.Contains(ref) Then mAssociated.Add(ref)
            End SyncLock
        End Sub

        Public Sub AssociatedDevice_ClearAll(hs As IHSApplication)
            SyncLock Me
                mAssociated.Clear()
            End SyncLock
        End Sub

        ''' <summary>The refs of the associated devices, in the order they were added.</summary>
        Public ReadOnly Property AssociatedDevices(hs As IHSApplication) As Integer()
            Get
                SyncLock Me
                    Return mAssociated.ToArray()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property AssociatedDevices_Count(hs As IHSApplication) As Integer
            Get
                SyncLock Me
                    Return mAssociated.Count
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>Walks the devices HomeSeer had when GetDeviceEnumerator was called, by ref.</summary>
    Public Class clsDeviceEnumeration
        Private ReadOnly devices As List(Of DeviceClass)
        Private index As Integer

        Friend Sub New(devices As List(Of DeviceClass))
            Me.devices = devices
        End Sub

        Public ReadOnly Property Finished As Boolean
            Get
                Return index >= devices.Count
            End Get
        End Property

        ''' <summary>The next device, or Nothing past the last.</summary>
        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            index += 1
            Return devices(index - 1)
        End Function
    End Class

End Namespace
