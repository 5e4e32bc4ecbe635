' Holds the stored settings of one home-automation device and exposes each setting through two
' layers. The Friend members prefixed HS read and write the private fields directly, and most of
' their setters record the setting's name with ChangedSetting; ChangedSetting_Process later drains
' those names into a comma-separated list. The public members take an IHSApplication. When Local()
' reports a single process they use the same fields. Otherwise they read the device that hs holds
' for this ref and write through hs.DeviceProperty_* calls, falling back to the local fields when
' hs is Nothing or the remote read throws.
Imports System.Reflection
Imports HomeSeerAPI
Imports Scheduler.Classes.Model.Devices

Namespace Classes
    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Partial Public Class DeviceClass

#Region "Variable Declarations"
        ''' <summary>
        ''' Array of extra display strings with no default, so it stays Nothing until assigned.
        ''' Every getter in this class returns it as it is, Nothing included.
        ''' </summary>
        Private mvarAddDisplayData() As String

        ' Variable that will hold our Address
        Private mvarAddress As String = ""

        ''' <summary>
        ''' Attention text; the HS getter turns a Nothing value into an empty string before
        ''' returning it.
        ''' </summary>
        Private mvarAttention As String = ""
        ''' <summary>
        ''' Code part of the address. HSAddress joins it to mvarAddress with a hyphen when both are
        ''' non-blank, and returns whichever one is non-blank otherwise.
        ''' </summary>
        Private mvarCode As String = ""

        ' Variable that holds Relationship (Child, Device/Parent or Root [Un-associated feature])
        Private mvarRelationship As HomeSeerAPI.Enums.eRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set

        ''' <summary>
        ''' Refs of associated devices, created on first use by whichever member needs it.
        ''' HSAssociatedDevice_Add keeps entries positive and unique. HSAssociatedDevice_ClearAll
        ''' and FixRootRelationship replace the whole list with a new empty one, so nothing should
        ''' hold on to the list object itself; HSAssociatedDevices hands out a copied array instead.
        ''' </summary>
        Private mvarAssDevs As List(Of Integer)
        Private mvarbuttons As String = ""
        Private mvarcan_dim As Boolean = False
        Private mvardev_type_string As String = ""
        ''' <summary>
        ''' Starts as Nothing. HSDeviceType creates a default with Device_API set to No_API on first
        ''' read, while DeviceType_Get creates one without setting Device_API.
        ''' </summary>
        Private mvarDeviceType As DeviceTypeInfo_m.DeviceTypeInfo = Nothing
        Private mvarDevString As String = ""
        ''' <summary>
        ''' Current numeric value, read through HSdevValue or devValue; setting it never queues a
        ''' change name.
        ''' </summary>
        Private mvarDevValue As Double
        Private mvarImage As String = ""
        Private mvarImageLarge As String = ""
        Private mvarinterface As String = ""
        Private mvarInterfaceInstance As String = ""
        ''' <summary>
        ''' Assigning Nothing to a Date gives the DateTime default value, which stays until a change
        ''' time is assigned.
        ''' </summary>
        Private mvarLastChange As Date = Nothing
        Private mvarlocation As String = ""
        Private mvarlocation2 As String = ""
        ''' <summary>
        ''' Bit flags that are tested, set and cleared with dvMISC_Check, dvMISC_Set and
        ''' dvMISC_Clear. The field starts at 0 and the constructor then sets IS_LIGHT.
        ''' </summary>
        Private mvarmisc As UInteger = 0
        Private mvarname As String = ""
        Private mvarNewDevString As String = ""
        Private mvarNewDevValue As Double
        Private mvarNewStringOrValue As Boolean
        Private mvarPlugExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
        ''' <summary>
        ''' A value of -1 means no ref has been assigned yet. GetDev rejects any ref below 1, so
        ''' until a real ref is set, every non-local read falls back to this instance's own field.
        ''' </summary>
        Private mvarref As Integer = -1
        Private mvarScaleText As String = ""
        Private mvarSortCode As String = ""
        Private mvarSortString As String = ""
        Private mvarSortTime As String = ""
        Private mvarstatus_support As Boolean
        Private mvarUserNote As String = ""
        ''' <summary>
        ''' Value/graphic pairs; VGPairs creates a new collection whenever this is Nothing.
        ''' </summary>
        Private mvarVGPairs As clsVGPairs = Nothing
        ''' <summary>
        ''' Value/status pairs, filled by HSOLD_values when it converts the old delimited format.
        ''' VSPairs creates a new collection whenever this is Nothing.
        ''' </summary>
        Private mvarVSPairs As clsVSPairs = Nothing
        Private mvarScriptName As String = ""
        Private mvarScriptFunc As String = ""
        ''' <summary>
        ''' Typed as Object. In the non-local path the public setter forwards only a String or a
        ''' String() to hs, and ignores any other type.
        ''' </summary>
        Private mvarStringSelected As Object = Nothing
        Private mvarInvalidValue As Boolean = False
        ''' <summary>
        ''' The default is "Any". The public setter also uses "Any" for a Nothing value, but
        ''' HSUserAccess stores "" in that case.
        ''' </summary>
        Private mvarUserAccess As String = "Any"
        Private mvarLinkedDevice As Integer
        Private mvarVoiceCommand As String = ""
        Private mvarVersion As Double = 3.2
#End Region

#Region "Declarations for Scheduler only"
        ''' <summary>
        ''' Display settings used only by the scheduler, kept in plain fields. Unlike most setters
        ''' in this class, these never queue a change name.
        ''' </summary>
        Private mvarDisplayType As PriorityDisplayType = PriorityDisplayType.DISPLAY_NORMAL
        Friend Property DisplayType() As PriorityDisplayType
            Set(ByVal Value As PriorityDisplayType)
                mvarDisplayType = Value
            End Set
            Get
                Return mvarDisplayType
            End Get
        End Property

        Private mvarDisplayIndex As Integer
        Friend Property DisplayIndex() As Integer
            Set(ByVal Value As Integer)
                mvarDisplayIndex = Value
            End Set
            Get
                Return mvarDisplayIndex
            End Get
        End Property
#End Region

#Region "Declarations - No longer public"
        ''' <summary>
        ''' Plain Friend flags with no accessor logic, so writes to them are never recorded by
        ''' ChangedSetting.
        ''' </summary>
        Friend InvalidValue As Boolean = False
        Friend NEW_InvalidValue As Boolean = False
#End Region

#Region "ButtonsScript Implementation (Unused in Scheduler)"
        ''' <summary>
        ''' Created by the constructor, and created again by ButtonScripts and ButtonScriptsCount if
        ''' it is ever Nothing.
        ''' </summary>
        Private mvarButtonScripts As Hashtable
#End Region

#Region "Setting Changed Process"
        'Setting changed processing
        Private SettingChanged_InProcess As Boolean
        ''' <summary>
        ''' Set to Now by ChangedSetting_Process when it finds the queue empty or returns a
        ''' non-empty list. Left unchanged when every drained entry turned out blank.
        ''' </summary>
        Friend SettingChanged_Time As Date
        ''' <summary>
        ''' Non-generic Queue of setting names in the order they changed. Duplicates are kept, so
        ''' changing Name twice before processing yields "Name,Name".
        ''' </summary>
        Private SettingChanged_What As Queue
#End Region

#Region "HomeSeerAPI.IPlugInAPI.clsDeviceEnumeration.Interface Implementation"

#Region "Property Buttons (retained ONLY for backward compatibility) - Set does nothing"
        ''' <summary>
        ''' The getter always returns an empty string and the setter discards its value.
        ''' </summary>
        Friend Property HSButtons() As String
            Get
                Return ""
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        ''' <summary>
        ''' Declared Default, so obj(hs) reads this property. Like HSButtons, it returns an empty
        ''' string for any hs and ignores assignments.
        ''' </summary>
        Default Public Property Buttons(ByVal hs As IHSApplication) As String
            Get
                Return ""
            End Get
            Set(ByVal value As String)
            End Set
        End Property

#End Region

#End Region

#Region "Internal use Only - Each processs has their own datasets for this"
        ''' <summary>
        ''' Decides which data set the public members use. The in-process fields count as
        ''' authoritative only when gInHomeSeer exists and holds exactly one entry. A Nothing
        ''' collection, a count of 0, or a count of two or more all return False, which sends the
        ''' public members down the hs path.
        ''' </summary>
        Private Function Local() As Boolean
            If gInHomeSeer Is Nothing Then
                'don't know, must query
                Return False
            ElseIf gInHomeSeer.Count = 1 Then
                'single process instance
                Return True
            Else
                'HS still processing, multple processes
                Return False
            End If
        End Function

        ''' <summary>
        ''' Fetches the device object that hs holds for dvRef. It returns Nothing for a ref below 1,
        ''' a Nothing hs, a Nothing result, or an object that cannot be cast to DeviceClass, because
        ''' the cast exception is swallowed. Callers chain a property call on the result inside a
        ''' Try, so Nothing here becomes a NullReferenceException that their Catch turns into the
        ''' local fallback value.
        ''' </summary>
        Private Function GetDev(ByVal dvRef As Integer, ByRef hs As IHSApplication) As DeviceClass
            If dvRef < 1 Then
                GetDev = Nothing
            ElseIf hs Is Nothing Then
                GetDev = Nothing
            Else
                Dim tDev As DeviceClass = Nothing
                Dim tObj As Object = Nothing
                Try
                    tObj = hs.GetDeviceByRef(dvRef)
                    If tObj IsNot Nothing Then
                        ' CType throws when the object hs returns is not a DeviceClass; the Catch
                        ' below maps that to Nothing.
                        tDev = CType(tObj, DeviceClass)
                    End If
                Catch ex As Exception
                    tDev = Nothing
                End Try
                GetDev = tDev
            End If
        End Function
#End Region

#Region "HomeSeerAPI.IPlugInAPI.clsDeviceEnumeration.Property Implementation"

#Region "Backwards compatible property access"

#Region "Properkty Version"
        ''' <summary>
        '''   A version number, useful when the underlying data structure is changed.
        ''' </summary>
        Public Property Version() As Double
            Get
                Version = mvarVersion
            End Get
            Set(ByVal Value As Double)
                mvarVersion = Value
            End Set
        End Property
#End Region

#Region "Property LinkedDevice (Bi-directional reference to another device)"
        ''' <summary>
        ''' Plain access to the linked ref. Unlike HSRef, it never queues a change name.
        ''' </summary>
        Friend Property HSLinkedDevice() As Integer
            Get
                Return mvarLinkedDevice
            End Get
            Set(ByVal Value As Integer)
                mvarLinkedDevice = Value
            End Set
        End Property

        ''' <summary>
        ''' Sets the pattern most public accessors below follow. Local() uses the field. Otherwise,
        ''' with no hs, the field is returned. With hs, the same property is read from the device hs
        ''' holds for mvarref, passing Nothing so that device answers from its own field rather than
        ''' calling hs again.
        ''' </summary>
        Public Property LinkedDevice(ByVal hs As IHSApplication) As Integer
            Get
                If Local() Then
                    LinkedDevice = mvarLinkedDevice
                Else
                    If hs Is Nothing Then
                        Return mvarLinkedDevice
                    End If
                    Try
                        ' If GetDev returns Nothing, for example because mvarref is still -1, the
                        ' member call throws and the Catch returns this instance's field instead.
                        LinkedDevice = GetDev(mvarref, hs).LinkedDevice(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        LinkedDevice = mvarLinkedDevice
                    End Try
                End If
            End Get
            Set(ByVal Value As Integer)
                If Local() Then
                    ' The local branch assigns without queuing a change name, so
                    ' ChangedSetting_Process will not report a linked-device change.
                    mvarLinkedDevice = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' The non-local branch only sends the value to hs. The local field is not
                    ' updated, so a later read with hs Nothing still returns the old value.
                    hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.LinkedDevice, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property devRef - device reference Id"
        ''' <summary>
        ''' Assigns the ref and always queues "Ref", even when the value is unchanged.
        ''' </summary>
        Friend Property HSRef() As Integer
            Get
                Return mvarref
            End Get
            Set(ByVal Value As Integer)
                mvarref = Value
                ChangedSetting("Ref")
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the local field in every mode, because the ref is the key used to
        ''' reach the remote copy.
        ''' </summary>
        Public Property Ref(ByVal hs As IHSApplication) As Integer
            Get
                Return mvarref
            End Get
            Set(ByVal Value As Integer)
                If Local() Then
                    ' This local path does not queue "Ref", unlike HSRef.
                    Me.mvarref = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' The current ref selects which device hs changes and Value is the new ref.
                    ' The local field keeps the old ref afterwards, so further remote calls from
                    ' this instance still address the old ref.
                    hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.Ref, Value)
                End If
            End Set
        End Property

#End Region

#Region "Property: VoiceCommand"
        ''' <summary>
        ''' The getter turns a Nothing field into an empty string in place, so callers never see
        ''' Nothing. The setter stores the value without queuing a change name.
        ''' </summary>
        Friend Property HSVoiceCommand() As String
            Get
                If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
                Return mvarVoiceCommand
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarVoiceCommand = ""
                Else
                    mvarVoiceCommand = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Local reads go through HSVoiceCommand. The non-local fallbacks apply the same repair of
        ''' a Nothing field to an empty string before returning it.
        ''' </summary>
        Public Property VoiceCommand(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    VoiceCommand = HSVoiceCommand
                Else
                    If hs Is Nothing Then
                        If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
                        Return mvarVoiceCommand
                    End If
                    Try
                        VoiceCommand = GetDev(mvarref, hs).VoiceCommand(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
                        Return mvarVoiceCommand
                    End Try
                End If
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string before the comparison, so assigning Nothing to
                ' an already-empty command queues no change.
                If value Is Nothing Then value = ""
                If Local() Then
                    ' Compares before assigning so that only a real change queues "VoiceCommand".
                    ' Setting the same text twice queues it once.
                    If mvarVoiceCommand <> value Then
                        mvarVoiceCommand = value
                        ChangedSetting("VoiceCommand")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.VoiceCommand, value)
                End If
            End Set
        End Property

#End Region

#Region "Property: Attention (string on device pop-up page)"
        ''' <summary>
        ''' Same shape as HSVoiceCommand: the getter repairs Nothing to "", and the setter stores
        ''' the value without queuing a change name.
        ''' </summary>
        Friend Property HSAttention() As String
            Get
                If mvarAttention Is Nothing Then mvarAttention = ""
                Return mvarAttention
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarAttention = ""
                Else
                    mvarAttention = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Follows the LinkedDevice read pattern, except that every local return also repairs a
        ''' Nothing field to "".
        ''' </summary>
        Public Property Attention(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Attention = HSAttention
                Else
                    If hs Is Nothing Then
                        If mvarAttention Is Nothing Then mvarAttention = ""
                        Return mvarAttention
                    End If
                    Try
                        Attention = GetDev(mvarref, hs).Attention(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarAttention Is Nothing Then mvarAttention = ""
                        Return mvarAttention
                    End Try
                End If
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                If Local() Then
                    ' A change name is queued only when the text actually differs from the stored
                    ' value.
                    If mvarAttention <> value Then
                        mvarAttention = value
                        ChangedSetting("Attention")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Attention, value)
                End If
            End Set
        End Property

#End Region

#Region "Property: Additional Display Data (Device Page)"
        ''' <summary>
        ''' Stores the array reference as given, Nothing included, and always queues
        ''' "AdditionalDisplayData" without comparing contents.
        ''' </summary>
        Friend Property HSAdditionalDisplayData() As String()
            Get
                Return mvarAddDisplayData
            End Get
            Set(ByVal value As String())
                mvarAddDisplayData = value
                ChangedSetting("AdditionalDisplayData")
            End Set
        End Property

        ''' <summary>
        ''' The getter may return Nothing, since the field has no default. Callers must check before
        ''' indexing.
        ''' </summary>
        Public Property AdditionalDisplayData(ByVal hs As IHSApplication) As String()
            Get
                If Local() Then
                    AdditionalDisplayData = mvarAddDisplayData
                Else
                    If hs Is Nothing Then
                        Return mvarAddDisplayData
                    End If
                    Try
                        AdditionalDisplayData = GetDev(mvarref, hs).AdditionalDisplayData(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarAddDisplayData
                    End Try
                End If
            End Get
            Set(ByVal value As String())
                If Local() Then
                    mvarAddDisplayData = value
                    ' The local setter also queues a change without comparing, so reassigning the
                    ' same array still produces an entry.
                    ChangedSetting("AdditionalDisplayData")
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' In the non-local path the array goes to hs through the string-array property
                    ' call; the local field is not touched.
                    hs.DeviceProperty_StrArray(mvarref, Enums.eDeviceProperty.AdditionalDisplayData, value)
                End If
            End Set
        End Property

#End Region

#Region "Property: Address"
        ''' <summary>
        ''' Returns the stored address alone, without the code suffix that HSAddress appends.
        ''' </summary>
        Friend ReadOnly Property HSmvarAddress() As String
            Get
                If mvarAddress Is Nothing Then mvarAddress = ""
                Return mvarAddress
            End Get
        End Property

        ''' <summary>
        ''' Builds the address from two fields, treating whitespace-only parts as blank. For
        ''' example, Address "A1" and Code "5" give "A1-5", Code "  " gives "A1", and a blank
        ''' address gives "5". Both fields are repaired from Nothing to "" first, so Trim cannot
        ''' throw.
        ''' </summary>
        Friend Property HSAddress() As String
            Get
                If mvarAddress Is Nothing Then mvarAddress = ""
                If mvarCode Is Nothing Then mvarCode = ""
                If String.IsNullOrEmpty(mvarCode.Trim()) Then
                    HSAddress = mvarAddress
                ElseIf String.IsNullOrEmpty(mvarAddress.Trim()) Then
                    HSAddress = mvarCode
                Else
                    HSAddress = mvarAddress & "-" & mvarCode
                End If
            End Get
            Set(ByVal value As String)
                ' The setter stores only the address part. A combined value read from the getter
                ' and written back would therefore carry the code twice when the code is
                ' non-blank.
                If value Is Nothing Then value = ""
                If mvarAddress <> value Then
                    mvarAddress = value
                    ChangedSetting("Address")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter repairs a Nothing code to "". The setter queues "Code" only when the value
        ''' actually changes.
        ''' </summary>
        Friend Property HSCode() As String
            Get
                If mvarCode Is Nothing Then mvarCode = ""
                Return mvarCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                If mvarCode <> value Then
                    mvarCode = value
                    ChangedSetting("Code")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Non-local reads with no hs, or after a failed remote read, rebuild the same combined
        ''' address as HSAddress from the local fields.
        ''' </summary>
        Public Property Address(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Address = HSAddress
                Else
                    If hs Is Nothing Then
                        If mvarCode Is Nothing Then mvarCode = ""
                        If mvarAddress Is Nothing Then mvarAddress = ""
                        If String.IsNullOrEmpty(mvarCode.Trim()) Then
                            Return mvarAddress
                        ElseIf String.IsNullOrEmpty(mvarAddress.Trim()) Then
                            Return mvarCode
                        Else
                            Return mvarAddress & "-" & mvarCode
                        End If
                    End If
                    Try
                        Address = GetDev(mvarref, hs).Address(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarCode Is Nothing Then mvarCode = ""
                        If mvarAddress Is Nothing Then mvarAddress = ""
                        If String.IsNullOrEmpty(mvarCode.Trim()) Then
                            Return mvarAddress
                        ElseIf String.IsNullOrEmpty(mvarAddress.Trim()) Then
                            Return mvarCode
                        Else
                            Return mvarAddress & "-" & mvarCode
                        End If
                    End Try
                End If
            End Get
            Set(ByVal value As String)
                ' Writes only the address part. The code changes separately through Code or
                ' HSCode.
                If value Is Nothing Then value = ""
                If Local() Then
                    If mvarAddress <> value Then
                        mvarAddress = value
                        ChangedSetting("Address")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Address, value)
                End If
            End Set
        End Property

#End Region

#Region "Property: Code"
        ''' <summary>
        ''' Returns only the code, using the same local, no-hs and remote fallback as Address.
        ''' </summary>
        Public Property Code(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Code = HSCode
                Else
                    If hs Is Nothing Then
                        If mvarCode Is Nothing Then mvarCode = ""
                        Return mvarCode
                    End If
                    Try
                        Code = GetDev(mvarref, hs).Code(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarCode Is Nothing Then mvarCode = ""
                        Return mvarCode
                    End Try
                End If
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                ' Nothing has already been turned into "" here, so assigning Nothing to an empty
                ' code queues no change.
                If Local() Then
                    If mvarCode <> value Then
                        mvarCode = value
                        ChangedSetting("Code")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Code, value)
                End If
            End Set
        End Property
#End Region

#Region "Property: Relationship"
        ''' <summary>
        ''' Local reads go through HSRelationship. With gParentChildFixEnable set, each read can run
        ''' FixRootRelationship and change the stored value before it is returned.
        ''' </summary>
        Public Property Relationship(ByVal hs As IHSApplication) As Enums.eRelationship
            Get
                If Local() Then
                    Relationship = HSRelationship
                Else
                    If hs Is Nothing Then
                        Return mvarRelationship
                    End If
                    Try
                        Relationship = GetDev(mvarref, hs).Relationship(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarRelationship
                    End Try
                End If
            End Get
            Set(ByVal Value As Enums.eRelationship)
                If Local() Then
                    ' Queues "Relationship" only on a real change. The assignment bypasses
                    ' FixRootRelationship, which runs on the next HSRelationship read instead.
                    If mvarRelationship <> Value Then
                        mvarRelationship = Value
                        ChangedSetting("Relationship")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' The enum travels to hs as its integer value through the integer property
                    ' call.
                    hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.Relationship, CInt(Value))
                End If
            End Set
        End Property

#End Region
#End Region

#Region "Getting and setting Top Level property Relationship and bypassing function"

        'WHEN parents/Child fix enabled.... Do Relationship Check
        Private Sub FixRootRelationship()
            ' Reconciles mvarRelationship with the associated-device lists in two stages. First, a
            ' Not_Set value is resolved from those lists. Then the resulting relationship is
            ' checked against the devices it references and corrected. Any exception ends the pass
            ' and is only logged, so the relationship may be left partly corrected.
            Try

                'This will correct any root relationship errors found prior to normal operation
                'Normally it shouldn't have to do anything, but just in case...

                '* Now, some VERY special cases and handlers for changing relationship
                ' if the relationship is unknown, then we determine what it should be for safety
                If mvarRelationship = Enums.eRelationship.Not_Set Then
                    ' determine based on our current settings
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship, attempting to determine type", "", 0, "HomeSeer", 0, True)
                    ' With more than one associated ref, the device is treated as a device parent
                    ' outright. The Parent_Root branch of the second stage then checks each
                    ' referenced device.
                    If Not mvarAssDevs Is Nothing AndAlso mvarAssDevs.Count > 1 Then
                        ' we have multiple features and would have to have at least 1 device parent
                        mvarRelationship = Enums.eRelationship.Parent_Root
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                    ElseIf Not mvarAssDevs Is Nothing AndAlso mvarAssDevs.Count = 1 Then
                        ' we might be a feature or a device parent with one feature
                        Dim tReference As Integer = mvarAssDevs(0)
                        ' With one ref, the role is the opposite of the referenced device's role.
                        ' If that device is neither Parent_Root nor Child, mvarRelationship stays
                        ' Not_Set and reaches the unknown-relationship log at the end of this
                        ' method.
                        If tReference > 0 Then
                            ' has a valid device reference
                            Dim tDev = GetDeviceByRef(tReference)
                            If Not tDev Is Nothing Then
                                ' Reads HSRelationshipRaw rather than HSRelationship so the other
                                ' device's own fix-up is not started from inside this one, since
                                ' that fix-up could read this device again.
                                If tDev.HSRelationshipRaw = Enums.eRelationship.Parent_Root Then
                                    ' the device reference is a device, so we are a feature
                                    mvarRelationship = Enums.eRelationship.Child
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature", "", 0, "HomeSeer", 0, True)
                                ElseIf tDev.HSRelationshipRaw = Enums.eRelationship.Child Then
                                    ' the device reference is a feature, so we are a device parent
                                    mvarRelationship = Enums.eRelationship.Parent_Root
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as Device", "", 0, "HomeSeer", 0, True)
                                End If
                            Else
                                ' A positive ref with no device behind it is treated as a
                                ' standalone legacy device.
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                                mvarRelationship = Enums.eRelationship.Standalone
                            End If
                        Else
                            ' reference of 0 means standalone legacy device
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            mvarRelationship = Enums.eRelationship.Standalone
                        End If
                    Else
                        'special case!!! A device can be a member of a parent but not have an associated feature (a standalone device that is part of a standalone group) - hwever, according to plugin data  (like zwave) this is not clear, normally if a device is part of a plugin's standalone group it WILL have a feature - so how can we tell?
                        'A device featureless device that is also NOT part of a group CANNOT be a device parent
                        Dim tEnum As clsDeviceEnumeration = Nothing
                        ' With no associated refs, every device is enumerated to find one whose
                        ' association list contains this ref. This is a full scan on each call, so
                        ' its cost grows with the number of devices.
                        tEnum = DV_Request(DeviceList_Request.Get_Enumerator, "")

                        '** Now, here is were we really, really, REALLY need an index ;)
                        Dim tParent As DeviceClass
                        Dim tFound As Boolean
                        Try
                            If Not tEnum Is Nothing Then
                                Do While Not tEnum.Finished
                                    tParent = tEnum.GetNext
                                    ' Enumerator entries that are Nothing, or that have no
                                    ' association array, are skipped rather than ending the scan.
                                    If tParent Is Nothing Then Continue Do
                                    If tParent.HSAssociatedDevices Is Nothing Then Continue Do
                                    If tParent.HSAssociatedDevices.Contains(Me.HSRef) Then
                                        'We are associated with this device!
                                        If tParent.HSRelationshipRaw = Enums.eRelationship.Parent_Root Then
                                            ' A Parent_Root that lists this ref makes this device
                                            ' its feature, and that parent's ref is added to our
                                            ' list. A second such parent only changes the log
                                            ' message and is added as well. Our list then holds
                                            ' two refs, and the Child check further down in this
                                            ' same call turns us into Parent_Root.
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found a device (" & tParent.HSRef.ToString & "), so marking as feature", "", 0, "HomeSeer", 0, True)
                                            'This is a parent in reality
                                            mvarRelationship = Enums.eRelationship.Child
                                            If mvarAssDevs Is Nothing OrElse Not mvarAssDevs.Contains(tParent.HSRef) Then
                                                HSAssociatedDevice_Add(tParent.HSRef)
                                                WriteMon("DEV-FEA FIX", "Device " & tParent.HSRef.ToString & " has been added to us as a device reference in associated features", "", 0, "HomeSeer", 0, True)
                                            End If
                                            If tFound Then WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone but we found multiple devices, which is incorrect, marking as feature anyway", "", 0, "HomeSeer", 0, True)
                                            tFound = True
                                        Else
                                            ' A referencing device that is not Parent_Root is only
                                            ' logged, and the relationship is not changed on its
                                            ' account.
                                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was marked as standalone and we found another device that references us, but its not a device parent! ERROR!", "", 0, "HomeSeer", 0, True)
                                        End If
                                    End If
                                Loop
                            End If
                        Catch ex As Exception
                            ' An enumeration error is only printed. tFound keeps whatever was
                            ' found before the error, and the not-found branch below still runs.
                            Console.WriteLine("Error checking all devices for a device parent: " & ex.Message)
                        End Try
                        ' Nothing referenced this device as a parent, so it becomes Standalone.
                        ' Its association list stays empty.
                        If Not tFound Then
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " was set as UNSET, now set as standalone device since no device parent was found and it does not contain any associated features", "", 0, "HomeSeer", 0, True)
                            'not a device parent
                            mvarRelationship = Enums.eRelationship.Standalone
                        End If
                    End If
                End If

                ' Second stage: validates whatever relationship is now set, including one chosen
                ' in the first stage.
                If mvarRelationship = Enums.eRelationship.Parent_Root Then
                    'If we are a device parent, then we either have no associated features (standalone) or features that reference us - a device parent cannot reference devices or be a feature or reference another device parent as a feature ;)
                    If mvarAssDevs Is Nothing Then
                        ' Only a Nothing list demotes the device to Standalone. An empty but
                        ' existing list leaves Parent_Root in place, and the loop below then has
                        ' nothing to check.
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as standalone device", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.Standalone
                    Else
                        'See if the list is only made up of features that reference us
                        For Each tReference As Integer In mvarAssDevs
                            ' Refs of 0 or below, and refs with no device behind them, are
                            ' skipped.
                            If tReference > 0 Then
                                Dim tFeature As DeviceClass = GetDeviceByRef(tReference)
                                Dim tBad As Boolean
                                If Not tFeature Is Nothing Then
                                    'The device reference IS a device, but is it a feature and maybe referencing us or some other device?
                                    If tFeature.HSRelationshipRaw = Enums.eRelationship.Child Then
                                        'We have an associated feature, but is it set up properly - only ONE feature should reference us as an associated device
                                        If tFeature.HSAssociatedDevices Is Nothing Then
                                            ' A referenced device counts as correct only when it
                                            ' is a Child whose association list is exactly this
                                            ' device's ref. With our ref 12, a Child listing {12}
                                            ' passes, while one listing {12, 30}, {30} or nothing
                                            ' fails.
                                            tBad = True
                                        ElseIf tFeature.HSAssociatedDevices.Count = 1 Then
                                            If tFeature.HSAssociatedDevices.ElementAt(0) <> Me.mvarref Then
                                                tBad = True
                                            End If
                                        Else
                                            tBad = True
                                        End If
                                    ElseIf tFeature.HSRelationshipRaw <> Enums.eRelationship.Child Then
                                        tBad = True
                                    End If
                                    If tBad Then
                                        'The device reference IS NOT a feature, it is another device so we cannot be a device parent!
                                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " now set as feature and the device parent has been added as a single associated device", "", 0, "HomeSeer", 0, True)
                                        'reset the featurte associated devices
                                        tFeature.HSRelationshipRaw = Enums.eRelationship.Child
                                        ' The other device is rewritten, not this one. It becomes
                                        ' a Child whose only association is this device's ref. The
                                        ' raw relationship assignment, ClearAll and Add queue no
                                        ' change name on that device.
                                        tFeature.HSAssociatedDevice_ClearAll()
                                        tFeature.HSAssociatedDevice_Add(Me.mvarref)
                                    End If
                                End If
                            End If
                        Next
                    End If
                ElseIf mvarRelationship = Enums.eRelationship.Standalone And (Not mvarAssDevs Is Nothing AndAlso mvarAssDevs.Count > 0) Then
                    'If we are a standalone device let's make sure we HAVE an associated feature and it is a device parent... IF NOT, make us a device parent (legacy plugins expect the device parent to maintain aggregated status - something most of us don't do - but this is about fixing after the fact, so...)
                    'Either we validate one AND only one parent exists, or fackoff
                    If mvarAssDevs.Count = 1 Then
                        ' A standalone device with exactly one associated ref keeps the
                        ' association only if the referenced device lists this ref back. In that
                        ' case the role is flipped against that device's role, as in the Not_Set
                        ' case. In every other case the association list is emptied.
                        Dim tReference As Integer = mvarAssDevs(0)
                        If tReference > 0 Then
                            ' has a valid device reference
                            Dim tParent = GetDeviceByRef(tReference)
                            ' A missing device, or one with no associations, is treated like one
                            ' that does not list this device. The list is then cleared in the Else
                            ' below.
                            If Not tParent Is Nothing AndAlso Not tParent.HSAssociatedDevices Is Nothing AndAlso tParent.HSAssociatedDevices.Count > 0 Then
                                Dim bFound As Boolean
                                For Each vVal As Integer In tParent.HSAssociatedDevices
                                    If vVal = Me.HSRef Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                                If bFound Then
                                    ' Looks up the same ref a second time. When its role is
                                    ' neither Parent_Root nor Child, the relationship stays
                                    ' Standalone and only the association list is dropped.
                                    Dim tDev = GetDeviceByRef(tReference)
                                    If Not tDev Is Nothing Then
                                        If tDev.HSRelationshipRaw = Enums.eRelationship.Parent_Root Then
                                            ' the device reference is a device, so we are a feature
                                            mvarRelationship = Enums.eRelationship.Child
                                        ElseIf tDev.HSRelationshipRaw = Enums.eRelationship.Child Then
                                            ' the device reference is a feature, so we are a device parent
                                            mvarRelationship = Enums.eRelationship.Parent_Root
                                        Else
                                            'unknown or unset 
                                            mvarAssDevs = New List(Of Integer)
                                        End If
                                    End If
                                Else
                                    'We default this to being a parent of a virtual device
                                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has features, removing features", "", 0, "HomeSeer", 0, True)
                                    mvarAssDevs = New List(Of Integer)
                                End If
                            Else
                                'Not a parent device - thus a legacy standalone device - hence not a parent device itself (normal)
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device does not reference us, removing feature", "", 0, "HomeSeer", 0, True)
                                ' Replacing the list leaves the device Standalone with no
                                ' associations, which the Standalone branch accepts on the next
                                ' pass.
                                mvarAssDevs = New List(Of Integer)
                            End If
                        Else
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device and associated device ref is 0, removing feature", "", 0, "HomeSeer", 0, True)
                            mvarAssDevs = New List(Of Integer)
                        End If
                    Else
                        'We have multiple devices for a standalone relationship (all features)
                        Dim bFound As Boolean = True
                        ' The flag starts True. Any associated device whose own list does not have
                        ' exactly one entry sets it False. The scan stops at the first device
                        ' whose single entry is this device's ref, setting it True again.
                        For Each vVal As Integer In mvarAssDevs
                            Dim tAssDev As DeviceClass = GetDeviceByRef(vVal)
                            If Not tAssDev.HSAssociatedDevices Is Nothing AndAlso tAssDev.HSAssociatedDevices.Count = 1 Then
                                If tAssDev.HSAssociatedDevices(0) = Me.HSRef Then
                                    bFound = True
                                    Exit For
                                End If
                            Else
                                bFound = False
                            End If
                        Next
                        If bFound Then
                            'We HAVE to be a parent device if we have multiple features that reference us, but are set as standalone
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as standalone legacy device but has multiple associated features that reference this device, so setting as device parent", "", 0, "HomeSeer", 0, True)
                            ' Only a True flag promotes the device, and the associated devices
                            ' themselves are not modified here.
                            mvarRelationship = Enums.eRelationship.Parent_Root
                        End If
                    End If
                ElseIf mvarRelationship = Enums.eRelationship.Child Then
                    'Now do child features only - should always be associated with a parent or be a non device parent root feature
                    'Either we validate one AND only one parent exists, or fackoff
                    If Not mvarAssDevs Is Nothing AndAlso mvarAssDevs.Count > 1 Then
                        ' The device is promoted to Parent_Root. HSRelationship runs this method
                        ' on every read while the fix flag is set, so the next read checks it in
                        ' the Parent_Root branch.
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but references more than one device, might acually be a device parent, setting as device parent and will check during second pass", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.Parent_Root
                    ElseIf Not mvarAssDevs Is Nothing AndAlso mvarAssDevs.Count = 1 Then
                        ' With one ref, that device must list this ref among its associations. Its
                        ' own role is not examined here.
                        Dim tParent = GetDeviceByRef(mvarAssDevs.Item(0))
                        If Not tParent Is Nothing Then
                            Dim bFound As Boolean
                            ' HSAssociatedDevices never returns Nothing because it creates an
                            ' empty list on demand, so this loop needs no Nothing check.
                            For Each tVal As Integer In tParent.HSAssociatedDevices
                                If tVal = Me.HSRef Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If bFound Then
                                'It's our parent device - do nothing
                            Else
                                'Our assocaited device parent does NOT reference us, thus we are a standalone legacy device
                                WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but the associated device parent does not reference this feature, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                                mvarRelationship = Enums.eRelationship.Standalone
                            End If
                        Else
                            WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not reference a valid device parent, so setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                            mvarRelationship = Enums.eRelationship.Standalone
                        End If
                    Else
                        ' A Child with no associated refs cannot point at a parent, so it becomes
                        ' Standalone.
                        WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " is set as feature but does not referenc any device parent, setting as standalone legacy device", "", 0, "HomeSeer", 0, True)
                        mvarRelationship = Enums.eRelationship.Standalone
                    End If
                ElseIf mvarRelationship = Enums.eRelationship.Standalone Then
                    ' approved!
                Else
                    ' Reached for a Not_Set value left unresolved above, or for any other enum
                    ' value. The value is only logged and kept as it is.
                    WriteMon("DEV-FEA FIX", "Device " & Me.HSName & " has an unknown relationship type! Type: " & mvarRelationship.ToString, "", 0, "HomeSeer", 0, True)
                End If
            Catch ex As Exception
                'Don't care
                Console.WriteLine("Error in FixRootRelationship: " & ex.Message)
                ' Errors are written to the console and to WriteMon, and the method returns
                ' normally.
                WriteMon("DEV-FEA FIX", "Error: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub

#Region "Property HSRelationship - Now bypassed and name changed"
        ''' <summary>
        ''' When gParentChildFixEnable is set, every read can run the full fix-up, including the
        ''' device scan. Code inside the fix-up uses HSRelationshipRaw to avoid that. The setter
        ''' assigns directly without queuing a change name.
        ''' </summary>
        Friend Property HSRelationship() As Enums.eRelationship
            Get
                If gParentChildFixEnable Then
                    FixRootRelationship()
                End If
                Return mvarRelationship
            End Get
            Set(ByVal value As Enums.eRelationship)
                mvarRelationship = value
            End Set
        End Property

        ''' <summary>
        ''' Direct access that never starts FixRootRelationship. Use it when reading or writing
        ''' another device's relationship from inside relationship logic.
        ''' </summary>
        Friend Property HSRelationshipRaw() As Enums.eRelationship
            Get
                Return mvarRelationship
            End Get
            Set(ByVal value As Enums.eRelationship)
                mvarRelationship = value
            End Set
        End Property
#End Region

#Region "Property AssocDev - Associated Device References Array"
        ''' <summary>
        '''   A read only array containing device refs to all the devices associated with this device.
        ''' </summary>
        Friend ReadOnly Property HSAssociatedDevices() As Integer()
            Get
                ' Returns a new array through ToArray, so changing the returned array does not
                ' change the stored list. Use HSAssociatedDevice_Add, _Remove or _ClearAll to
                ' change the list.
                If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
                Return mvarAssDevs.ToArray
            End Get
        End Property

        ''' <summary>
        ''' Follows the usual local, no-hs and remote fallback, and always returns an array. The
        ''' local list is created first so every fallback can call ToArray.
        ''' </summary>
        Public ReadOnly Property AssociatedDevices(ByVal hs As IHSApplication) As Integer()
            Get
                If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
                If Local() Then
                    Return mvarAssDevs.ToArray
                Else
                    If hs Is Nothing Then
                        Return mvarAssDevs.ToArray
                    End If
                    Try
                        Return GetDev(mvarref, hs).AssociatedDevices(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarAssDevs.ToArray
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' Refs below 1 are ignored, and a ref already present is not added twice. For example, {5}
        ''' plus 5 stays {5}, and {5} plus 7 gives {5, 7}. No change name is queued.
        ''' </summary>
        Friend Sub HSAssociatedDevice_Add(ByVal dvRef As Integer)
            If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
            If dvRef < 1 Then Exit Sub

            If mvarAssDevs.Count < 1 Then
                mvarAssDevs.Add(dvRef)
            Else
                Dim bFound As Boolean = False
                For Each tInt As Integer In mvarAssDevs
                    If tInt = dvRef Then
                        'Don't add it again
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then mvarAssDevs.Add(dvRef)
            End If
        End Sub

        ''' <summary>
        ''' The non-local path sends the ref to hs as an add operation and leaves the local list
        ''' untouched.
        ''' </summary>
        Public Sub AssociatedDevice_Add(ByVal hs As IHSApplication, ByVal dvRef As Integer)
            If Local() Then
                HSAssociatedDevice_Add(dvRef)
            Else
                If hs Is Nothing Then
                    Return
                End If
                hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.AssociatedDevices_Add, dvRef)
            End If
        End Sub

        ''' <summary>
        '''   A read only property variable that represents the number of devices this device
        '''   is associated with.
        ''' </summary>
        Friend ReadOnly Property HSAssociatedDevices_Count() As Integer
            Get
                ' Reports 0 for a list that was never created, without creating it.
                If mvarAssDevs Is Nothing Then
                    HSAssociatedDevices_Count = 0
                Else
                    HSAssociatedDevices_Count = mvarAssDevs.Count
                End If
            End Get
        End Property

        ''' <summary>
        ''' When the remote read fails, the non-local path returns -1 rather than the local count.
        ''' Callers must therefore allow for a negative result.
        ''' </summary>
        Public ReadOnly Property AssociatedDevices_Count(ByVal hs As IHSApplication) As Integer
            Get
                If Local() Then
                    AssociatedDevices_Count = HSAssociatedDevices_Count
                Else
                    If hs Is Nothing Then
                        If mvarAssDevs Is Nothing Then
                            Return 0
                        Else
                            Return mvarAssDevs.Count
                        End If
                    End If
                    Try
                        Return GetDev(mvarref, hs).AssociatedDevices_Count(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return -1
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        '''   A method that will remove all property associated devices.
        ''' </summary>
        Friend Sub HSAssociatedDevice_ClearAll()
            ' Replaces the list with a new empty one, so an array obtained earlier from
            ' HSAssociatedDevices is unaffected. No change name is queued.
            mvarAssDevs = New List(Of Integer)
        End Sub

        Public Sub AssociatedDevice_ClearAll(ByVal hs As IHSApplication)
            If Local() Then
                HSAssociatedDevice_ClearAll()
            Else
                Dim tint As Integer
                If hs Is Nothing Then
                    Return
                End If
                Try
                    ' tint is never assigned, so the default 0 is passed as the value argument.
                    ' Exceptions from hs are swallowed, and the clear is then silently skipped.
                    hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.AssociatedDevices_ClearAll, tint)
                Catch ex As Exception
                    'Unsupported clear all function on this older HomeSeer interface - not a problem we can just ignore it...ignore
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Joins the refs with commas and no spaces. For example, {5, 7} gives "5,7", and a Nothing
        ''' or empty list gives "".
        ''' </summary>
        Friend ReadOnly Property HSAssociatedDevices_List() As String
            Get
                Dim sAns As String
                If mvarAssDevs Is Nothing Then
                    HSAssociatedDevices_List = ""
                ElseIf mvarAssDevs.Count < 1 Then
                    HSAssociatedDevices_List = ""
                Else
                    sAns = ""
                    For Each tint As Integer In mvarAssDevs
                        If String.IsNullOrEmpty(sAns.Trim) Then
                            sAns = tint.ToString
                        Else
                            sAns = sAns & "," & tint.ToString
                        End If
                    Next
                    HSAssociatedDevices_List = sAns
                    Exit Property
                End If
            End Get
        End Property

        ''' <summary>
        ''' With no hs, or on a remote error, the non-local path falls back to the locally built
        ''' list string.
        ''' </summary>
        Public ReadOnly Property AssociatedDevices_List(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    AssociatedDevices_List = HSAssociatedDevices_List
                Else
                    If hs Is Nothing Then
                        Return HSAssociatedDevices_List
                    End If
                    Try
                        Return GetDev(mvarref, hs).AssociatedDevices_List(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return HSAssociatedDevices_List
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' List.Remove deletes the first matching entry and does nothing when the ref is absent.
        ''' Entries added through HSAssociatedDevice_Add are unique, so one call removes the ref. No
        ''' change name is queued.
        ''' </summary>
        Friend Sub HSAssociatedDevice_Remove(ByVal dvRef As Integer)
            If mvarAssDevs Is Nothing Then mvarAssDevs = New List(Of Integer)
            If dvRef < 1 Then Exit Sub
            If mvarAssDevs.Count < 1 Then Exit Sub
            Try
                mvarAssDevs.Remove(dvRef)
            Catch ex As Exception
                'don't care
            End Try
        End Sub

        ''' <summary>
        ''' Both a Nothing hs and a failing remote call end quietly, so the caller gets no sign that
        ''' nothing was removed.
        ''' </summary>
        Public Sub AssociatedDevice_Remove(ByVal hs As IHSApplication, ByVal dvRef As Integer)
            If Local() Then
                HSAssociatedDevice_Remove(dvRef)
            Else
                Try
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_Int(mvarref, Enums.eDeviceProperty.AssociatedDevices_Remove, dvRef)
                Catch ex As Exception
                    'older version of HS - don't care
                End Try
            End If
        End Sub

#End Region

#Region "Property CanDim - Can the device dim"
        ''' <summary>
        '''   A Boolean value indicating if the device is capable of dimming.
        ''' </summary>
        Friend Property HSCan_Dim() As Boolean
            Get
                ' The setter queues "Can_Dim" only when the flag actually flips.
                Return mvarcan_dim
            End Get
            Set(ByVal Value As Boolean)
                If mvarcan_dim <> Value Then
                    mvarcan_dim = Value
                    ChangedSetting("Can_Dim")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Uses the same read fallbacks as LinkedDevice, and the local setter also queues only on a
        ''' change.
        ''' </summary>
        Public Property Can_Dim(ByVal hs As IHSApplication) As Boolean
            Get
                If Local() Then
                    Can_Dim = mvarcan_dim
                Else
                    If hs Is Nothing Then
                        Return mvarcan_dim
                    End If
                    Try
                        Return GetDev(mvarref, hs).Can_Dim(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarcan_dim
                    End Try
                End If
            End Get
            Set(ByVal Value As Boolean)
                If Local() Then
                    If mvarcan_dim <> Value Then
                        mvarcan_dim = Value
                        ChangedSetting("Can_Dim")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' The non-local path forwards the flag through the Boolean property call and
                    ' leaves the local field as it was.
                    hs.DeviceProperty_Boolean(mvarref, Enums.eDeviceProperty.Can_Dim, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property Device Type"
        ''' <summary>
        ''' The getter returns "" for a Nothing or empty field without repairing the field. The
        ''' setter always queues "Dev_Type_String", even for an unchanged value.
        ''' </summary>
        Friend Property HSDevice_Type_String() As String
            Get
                If String.IsNullOrEmpty(mvardev_type_string) Then
                    HSDevice_Type_String = ""
                Else
                    HSDevice_Type_String = mvardev_type_string
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvardev_type_string = Value

                ChangedSetting("Dev_Type_String")
            End Set
        End Property

        ''' <summary>
        ''' The local setter below compares first, so unlike HSDevice_Type_String it queues only on
        ''' a real change.
        ''' </summary>
        Public Property Device_Type_String(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Device_Type_String = mvardev_type_string
                Else
                    If hs Is Nothing Then
                        Return mvardev_type_string
                    End If
                    Try
                        Return GetDev(mvarref, hs).Device_Type_String(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvardev_type_string
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    If mvardev_type_string <> Value Then
                        mvardev_type_string = Value
                        ChangedSetting("Dev_Type_String")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Device_Type_String, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property DevInfo"
        ''' <summary>
        ''' The getter creates a default instance with Device_API set to No_API the first time it
        ''' finds Nothing. The setter replaces a Nothing argument with the same default. Either way
        ''' it always queues "DeviceType".
        ''' </summary>
        Friend Property HSDeviceType() As DeviceTypeInfo_m.DeviceTypeInfo
            Get
                If mvarDeviceType Is Nothing Then
                    mvarDeviceType = New DeviceTypeInfo_m.DeviceTypeInfo
                    mvarDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
                End If
                Return mvarDeviceType
            End Get
            Set(ByVal setValue As DeviceTypeInfo_m.DeviceTypeInfo)
                If setValue Is Nothing Then
                    mvarDeviceType = New DeviceTypeInfo_m.DeviceTypeInfo
                    mvarDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
                    ChangedSetting("DeviceType")
                Else
                    mvarDeviceType = setValue
                    ChangedSetting("DeviceType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Creates a default instance without setting Device_API, unlike HSDeviceType. It returns
        ''' the stored object itself, so changes a caller makes to it alter this device's settings
        ''' without queuing a change name.
        ''' </summary>
        Public ReadOnly Property DeviceType_Get(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Get
                If mvarDeviceType Is Nothing Then mvarDeviceType = New DeviceTypeInfo_m.DeviceTypeInfo
                If Local() Then
                    DeviceType_Get = mvarDeviceType
                Else
                    If hs Is Nothing Then
                        Return mvarDeviceType
                    End If
                    Try
                        Return GetDev(mvarref, hs).DeviceType_Get(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarDeviceType
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' A Nothing value is replaced by a new default instance before it is stored or sent. The
        ''' local path queues "DeviceType" on every call.
        ''' </summary>
        Public WriteOnly Property DeviceType_Set(ByVal hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Set(ByVal setValue As DeviceTypeInfo_m.DeviceTypeInfo)
                If setValue Is Nothing Then setValue = New DeviceTypeInfo_m.DeviceTypeInfo
                If Local() Then
                    mvarDeviceType = setValue
                    ChangedSetting("DeviceType")
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_DevType(mvarref, Enums.eDeviceProperty.DeviceType, setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property devString - On plugin device page"
        ''' <summary>
        ''' Stored without a change name. Any value that StringIsNullOrEmpty accepts is stored as
        ''' "".
        ''' </summary>
        Friend Property HSdevString() As String
            Get
                Return mvarDevString
            End Get
            Set(ByVal Value As String)
                If StringIsNullOrEmpty(Value) Then Value = ""
                mvarDevString = Value
            End Set
        End Property

        ''' <summary>
        ''' Read-only publicly; the string can be set only through HSdevString.
        ''' </summary>
        Public ReadOnly Property devString(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    devString = mvarDevString
                Else
                    If hs Is Nothing Then
                        Return mvarDevString
                    End If
                    Try
                        devString = GetDev(mvarref, hs).devString(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarDevString
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        '''   A variable that when set, causes the specific device page to display the sting
        ''' value set in this property.
        ''' </summary>
        Public Property NewDevString() As String
            Get
                ' Plain local storage. Neither this, NewDevValue nor ChangedValueORString is
                ' forwarded to hs or recorded as a change.
                Return mvarNewDevString
            End Get
            Set(ByVal Value As String)
                If StringIsNullOrEmpty(Value) Then Value = ""
                mvarNewDevString = Value
            End Set
        End Property

#End Region

#Region "Property devValue - on plugin device page"
        ''' <summary>
        '''   A integer value that represents the current devices normalized state (dim level
        '''   0 to 99 or 0 for off and 100 for full on for toggle devices) on a plugin device
        '''   page.
        ''' </summary>
        Public Property HSdevValue() As Double
            Get
                ' Public and without an hs argument, so it always reads and writes the local field
                ' directly and never queues a change name.
                HSdevValue = mvarDevValue
            End Get
            Set(ByVal Value As Double)
                mvarDevValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Read-only publicly. In local mode it returns the same field as HSdevValue.
        ''' </summary>
        Public ReadOnly Property devValue(ByVal hs As IHSApplication) As Double
            Get
                If Local() Then
                    devValue = mvarDevValue
                Else
                    If hs Is Nothing Then
                        Return mvarDevValue
                    End If
                    Try
                        devValue = GetDev(mvarref, hs).devValue(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarDevValue
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        '''   An integer that when set will cause the plugin specific page value to display
        ''' the value set by this property.
        ''' </summary>
        Public Property NewDevValue() As Double
            Get
                NewDevValue = mvarNewDevValue
            End Get
            Set(ByVal Value As Double)
                mvarNewDevValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Plain local flag, stored and returned exactly as set.
        ''' </summary>
        Public Property ChangedValueORString() As Boolean
            Get
                Return mvarNewStringOrValue
            End Get
            Set(ByVal Value As Boolean)
                mvarNewStringOrValue = Value
            End Set
        End Property

#End Region

#Region "Property ImagePath"
        ''' <summary>
        '''   A string variable that represents the relative file path of the image file
        '''   to use as a button for this feature on the dashboard page view, if left empty
        '''   then no button image is displayed.
        ''' </summary>
        Friend Property HSImage() As String
            Get
                ' The getter returns "" for a Nothing field without repairing it.
                If String.IsNullOrEmpty(mvarImage) Then
                    HSImage = ""
                Else
                    HSImage = mvarImage
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                ' The explicit Nothing test matters because VB's <> treats a Nothing string as "".
                ' Without it, assigning "" to a Nothing field would queue nothing and leave the
                ' field Nothing.
                If mvarImage Is Nothing OrElse mvarImage <> setValue Then
                    mvarImage = setValue
                    ChangedSetting("Image")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The non-local read uses the device hs holds for this ref. The local setter queues
        ''' "Image" only when the value differs.
        ''' </summary>
        Public Property Image(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Image = mvarImage
                Else
                    If hs Is Nothing Then
                        Return mvarImage
                    End If
                    Try
                        Image = GetDev(mvarref, hs).Image(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarImage
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    If mvarImage <> setValue Then
                        mvarImage = setValue
                        ChangedSetting("Image")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Image, setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property ImageLarge"
        ''' <summary>
        ''' The getter returns "" for a Nothing or empty field without repairing it.
        ''' </summary>
        Friend Property HSImageLarge() As String
            Get
                If String.IsNullOrEmpty(mvarImageLarge) Then
                    HSImageLarge = ""
                Else
                    HSImageLarge = mvarImageLarge
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If mvarImageLarge Is Nothing OrElse mvarImageLarge <> setValue Then
                    mvarImageLarge = setValue
                    'Throw someone the bones as well...
                    If Not gStartingUp Then CheckSmallDeviceImage(Me)
                    ChangedSetting("ImageLarge")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The local setter queues "ImageLarge" on a change but skips the CheckSmallDeviceImage
        ''' step done by HSImageLarge.
        ''' </summary>
        Public Property ImageLarge(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    ImageLarge = mvarImageLarge
                Else
                    If hs Is Nothing Then
                        Return mvarImageLarge
                    End If
                    Try
                        ImageLarge = GetDev(mvarref, hs).ImageLarge(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarImageLarge
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    If mvarImageLarge <> setValue Then
                        mvarImageLarge = setValue
                        ChangedSetting("ImageLarge")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.ImageLarge, setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property interface"
        ''' <summary>
        '''   A string variable that represents the type of interface through which the device
        ''' is installed for example: X10 or Null for serial based or virtual devices.
        ''' </summary>
        Friend Property HSInterface() As String
            Get
                ' The getter repairs a Nothing field to "". The setter treats a Nothing field as
                ' changed, so the change name is always queued in that case.
                If mvarinterface Is Nothing Then mvarinterface = ""
                Return mvarinterface
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If mvarinterface Is Nothing OrElse mvarinterface <> setValue Then
                    mvarinterface = setValue
                    ChangedSetting("Interface")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Brackets are needed because Interface is a keyword. The local setter goes through
        ''' HSInterface, so a change name is queued only when the value differs.
        ''' </summary>
        Public Property [Interface](ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    [Interface] = mvarinterface
                Else
                    If hs Is Nothing Then
                        Return mvarinterface
                    End If
                    Try
                        [Interface] = GetDev(mvarref, hs).[Interface](Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarinterface
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    HSInterface = setValue
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.[Interface], setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property InterfaceInstance"
        ''' <summary>
        ''' The getter returns the field as it is. The setter queues "InterfaceInstance" only on a
        ''' real change.
        ''' </summary>
        Friend Property HSInterfaceInstance() As String
            Get
                Return mvarInterfaceInstance
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If mvarInterfaceInstance <> setValue Then
                    mvarInterfaceInstance = setValue
                    ChangedSetting("InterfaceInstance")
                End If
            End Set
        End Property

        Public Property InterfaceInstance(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    InterfaceInstance = mvarInterfaceInstance
                Else
                    If hs Is Nothing Then
                        Return mvarInterfaceInstance
                    End If
                    Try
                        InterfaceInstance = GetDev(mvarref, hs).InterfaceInstance(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarInterfaceInstance
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    ' Unlike HSInterfaceInstance, this local path assigns and queues
                    ' "InterfaceInstance" even when the value is unchanged.
                    mvarInterfaceInstance = setValue
                    ChangedSetting("InterfaceInstance")
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.InterfaceInstance, setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property LastChange"
        ''' <summary>
        '''   A variable that represents the date and time that the device status
        ''' was last set for either X10 devices or changed for HomeVision or custom devices.
        ''' </summary>
        Friend Property HSLast_Change() As DateTime
            Get
                ' Stored without a change name, so a new change time does not by itself show up in
                ' ChangedSetting_Process.
                HSLast_Change = mvarLastChange
            End Get
            Set(ByVal Value As DateTime)
                mvarLastChange = Value
            End Set
        End Property

        Public Property Last_Change(ByVal hs As IHSApplication) As DateTime
            Get
                If Local() Then
                    Last_Change = mvarLastChange
                Else
                    If hs Is Nothing Then
                        Return mvarLastChange
                    End If
                    Try
                        Last_Change = GetDev(mvarref, hs).Last_Change(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarLastChange
                    End Try
                End If
            End Get
            Set(ByVal Value As DateTime)
                ' Local writes update the field without queuing; non-local writes go only to hs
                ' through the date property call.
                If Local() Then
                    mvarLastChange = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_Date(mvarref, Enums.eDeviceProperty.Last_Change, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property Location/Location2"
        ''' <summary>
        ''' tstr is a plain copy of setValue. VB's &lt;&gt; treats a Nothing field as "", so
        ''' assigning "" to a Nothing name queues nothing and leaves the field Nothing until the
        ''' getter repairs it.
        ''' </summary>
        Friend Property HSName() As String
            Get
                If mvarname Is Nothing Then mvarname = ""
                Return mvarname
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                Dim tstr As String = setValue
                If mvarname <> tstr Then
                    mvarname = tstr
                    ChangedSetting("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Local reads return mvarname directly, without the Nothing repair that HSName applies.
        ''' </summary>
        Public Property Name(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Return mvarname
                Else
                    If hs Is Nothing Then
                        Return mvarname
                    End If
                    Try
                        Return GetDev(mvarref, hs).Name(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarname
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    ' Goes through HSName, so the name is compared and "Name" is queued only on a
                    ' change.
                    HSName = setValue
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Name, setValue)
                End If
            End Set
        End Property

        ''' <summary>
        '''   A string variable that represents a sub set locator for the device for example:
        ''' Kitchen or Upstairs.
        ''' </summary>
        Friend Property HSLocation() As String
            Get
                ' Same shape as HSName: the getter repairs Nothing, and the setter queues
                ' "Location" only on a change.
                If mvarlocation Is Nothing Then mvarlocation = ""
                Return mvarlocation
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                Dim tstr As String = setValue
                If mvarlocation <> tstr Then
                    mvarlocation = tstr
                    ChangedSetting("Location")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Local reads return the raw field. Local writes go through HSLocation so the change is
        ''' tracked.
        ''' </summary>
        Public Property Location(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Return mvarlocation
                Else
                    If hs Is Nothing Then
                        Return mvarlocation
                    End If
                    Try
                        Return GetDev(mvarref, hs).Location(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarlocation
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    HSLocation = setValue
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Location, setValue)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Second location field, handled exactly like HSLocation but queuing "Location2".
        ''' </summary>
        Friend Property HSLocation2() As String
            Get
                If mvarlocation2 Is Nothing Then mvarlocation2 = ""
                Return mvarlocation2
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                Dim tstr As String = setValue
                If mvarlocation2 <> tstr Then
                    mvarlocation2 = tstr
                    ChangedSetting("Location2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Local writes delegate to HSLocation2 and so queue only on a change.
        ''' </summary>
        Public Property Location2(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    Return mvarlocation2
                Else
                    If hs Is Nothing Then
                        Return mvarlocation2
                    End If
                    Try
                        Return GetDev(mvarref, hs).Location2(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarlocation2
                    End Try
                End If
            End Get
            Set(ByVal setValue As String)
                If setValue Is Nothing Then setValue = ""
                If Local() Then
                    HSLocation2 = setValue
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.Location2, setValue)
                End If
            End Set
        End Property
#End Region

#Region "Property PlugExtraData - Plugin extra built in data stored by HomeSeer on a per device basis"
        ''' <summary>
        ''' The getter creates an empty clsPlugExtraData when the field is Nothing. The setter
        ''' accepts Nothing and queues no change name.
        ''' </summary>
        Friend Property HSPlugExtraData() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Get
                If mvarPlugExtraData Is Nothing Then mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                Return mvarPlugExtraData
            End Get
            Set(ByVal Value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
                mvarPlugExtraData = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the field directly, without the on-demand creation done by HSPlugExtraData.
        ''' After a Nothing assignment in local mode, callers can receive Nothing.
        ''' </summary>
        Public ReadOnly Property PlugExtraData_Get(ByVal hs As IHSApplication) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Get
                If Local() Then
                    Return mvarPlugExtraData
                Else
                    If hs Is Nothing Then
                        Return mvarPlugExtraData
                    End If
                    Try
                        Return GetDev(mvarref, hs).PlugExtraData_Get(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarPlugExtraData
                    End Try
                End If
            End Get
        End Property

        ''' <summary>
        ''' Neither path queues a change name. Remotely, the object goes to hs through the plug-data
        ''' property call.
        ''' </summary>
        Public WriteOnly Property PlugExtraData_Set(ByVal hs As IHSApplication) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Set(ByVal Value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
                If Local() Then
                    mvarPlugExtraData = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_PlugData(mvarref, Enums.eDeviceProperty.PlugExtraData, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property ScaleText"
        ''' <summary>
        ''' The getter repairs a Nothing field to "". The setter queues "ScaleText" only when the
        ''' text changes.
        ''' </summary>
        Friend Property HSScaleText() As String
            Get
                If mvarScaleText Is Nothing Then
                    mvarScaleText = ""
                    HSScaleText = mvarScaleText
                Else
                    HSScaleText = mvarScaleText
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If mvarScaleText <> Value Then
                    mvarScaleText = Value
                    ChangedSetting("ScaleText")
                End If
            End Set
        End Property

        Public Property ScaleText(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    ScaleText = mvarScaleText
                Else
                    If hs Is Nothing Then
                        Return mvarScaleText
                    End If
                    Try
                        ScaleText = GetDev(mvarref, hs).ScaleText(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarScaleText
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    ' This local path assigns without queuing, so only changes made through
                    ' HSScaleText reach ChangedSetting_Process.
                    mvarScaleText = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.ScaleText, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property ScriptName - Used by HomeVision and SnapHome plugins"
        ''' <summary>
        ''' The setter always queues "ScriptName", even for the same value. The public setter's
        ''' local path compares first.
        ''' </summary>
        Friend Property HSScriptName() As String
            Get
                If mvarScriptName Is Nothing Then mvarScriptName = ""
                Return mvarScriptName
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarScriptName = Value
                ChangedSetting("ScriptName")
            End Set
        End Property

        ''' <summary>
        '''   Used by HomeVision and Snap Home plugins
        ''' </summary>
        ''' <value>
        '''   A string variable that contains the name of the custom script function that displays
        ''' the status names in the appropriate language.
        ''' </value>
        ''' <returns>
        '''   Used by HomeVision and Snap Home plugins.
        ''' </returns>
        Public Property ScriptName(ByVal hs As IHSApplication) As String
            Get
                ' Local reads go through HSScriptName. The other paths repair a Nothing field to
                ' "" before returning it.
                If Local() Then
                    ScriptName = HSScriptName
                Else
                    If hs Is Nothing Then
                        If mvarScriptName Is Nothing Then mvarScriptName = ""
                        Return mvarScriptName
                    End If
                    Try
                        ScriptName = GetDev(mvarref, hs).ScriptName(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarScriptName Is Nothing Then mvarScriptName = ""
                        Return mvarScriptName
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    If mvarScriptName <> Value Then
                        mvarScriptName = Value
                        ChangedSetting("ScriptName")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.ScriptName, Value)
                End If
            End Set
        End Property

#End Region

#Region "Property ScriptFunc - Used by HomeVision and SnapHome plugins"
        ''' <summary>
        ''' Handled like HSScriptName: the getter repairs Nothing, and the setter queues
        ''' "ScriptFunc" on every assignment.
        ''' </summary>
        Friend Property HSScriptFunc() As String
            Get
                If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
                Return mvarScriptFunc
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarScriptFunc = Value
                ChangedSetting("ScriptFunc")
            End Set
        End Property

        ''' <summary>
        '''   Used by HomeVision and Snap Home plugins
        ''' </summary>
        ''' <value>
        ''' A string variable that contains the custom script function that actually converts
        ''' the HomeVision state name to the accurate language name.
        ''' </value>
        ''' <returns>
        '''   Used by HomeVision and Snap Home plugins
        ''' </returns>
        Public Property ScriptFunc(ByVal hs As IHSApplication) As String
            Get
                ' Local reads use HSScriptFunc, and the local setter below queues only on a real
                ' change.
                If Local() Then
                    ScriptFunc = HSScriptFunc
                Else
                    If hs Is Nothing Then
                        If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
                        Return mvarScriptFunc
                    End If
                    Try
                        ScriptFunc = GetDev(mvarref, hs).ScriptFunc(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        If mvarScriptFunc Is Nothing Then mvarScriptFunc = ""
                        Return mvarScriptFunc
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    If mvarScriptFunc <> Value Then
                        mvarScriptFunc = Value
                        ChangedSetting("ScriptFunc")
                    End If
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.ScriptFunc, Value)
                End If
            End Set
        End Property

#End Region

#Region "Property SortCode, SortString, SortTime"
        ''' <summary>
        '''   A string variable used only in devices.xml for sorting Z-Wave or android devices.
        ''' </summary>
        Friend Property SortCode() As String
            Get
                ' The three sort properties are plain storage. They accept Nothing and never queue
                ' a change name.
                Return mvarSortCode
            End Get
            Set(ByVal Value As String)
                mvarSortCode = Value
            End Set
        End Property

        ''' <summary>
        '''   A string variable used only in devices.xml for sorting Z-Wave devices.
        ''' </summary>
        Friend Property SortString() As String
            Get
                Return mvarSortString
            End Get
            Set(ByVal Value As String)
                mvarSortString = Value
            End Set
        End Property

        ''' <summary>
        '''   A string variable used only in devices.xml for sorting Z-Wave or android devices.
        ''' </summary>
        Friend Property SortTime() As String
            Get
                Return mvarSortTime
            End Get
            Set(ByVal Value As String)
                mvarSortTime = Value
            End Set
        End Property
#End Region

#Region "Property Status Support - devices.xml"
        ''' <summary>
        '''   A boolean variable that tells HomeSeer if the device currently has a known state.
        ''' </summary>
        Friend Property HSStatus_Support() As Boolean
            Get
                ' The setter always queues "Status_Support", whether or not the flag changed.
                Return mvarstatus_support
            End Get
            Set(ByVal Value As Boolean)
                mvarstatus_support = Value
                ChangedSetting("Status_Support")
            End Set
        End Property

        Public Property Status_Support(ByVal hs As IHSApplication) As Boolean
            Get
                If Local() Then
                    Status_Support = mvarstatus_support
                Else
                    If hs Is Nothing Then
                        Return mvarstatus_support
                    End If
                    Try
                        Status_Support = GetDev(mvarref, hs).Status_Support(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarstatus_support
                    End Try
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' The local setter also queues on every assignment, so repeated writes of the same
                ' flag each add an entry.
                If Local() Then
                    mvarstatus_support = Value
                    ChangedSetting("Status_Support")
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_Boolean(mvarref, Enums.eDeviceProperty.Status_Support, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property StringSelected - Allows you to set command buttons on some interfaces"
        Friend Property HSStringSelected() As Object
            Get
                Return mvarStringSelected
            End Get
            Set(ByVal Value As Object)
                mvarStringSelected = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter always returns the local field, even in non-local mode.
        ''' </summary>
        Public Property StringSelected(ByVal hs As IHSApplication) As Object
            Get
                Return mvarStringSelected
            End Get
            Set(ByVal Value As Object)
                If Local() Then
                    mvarStringSelected = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    ' Only String and String() values are forwarded, through the matching hs call.
                    ' Other types are dropped without any error.
                    If TypeOf Value Is String Then
                        hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.StringSelected, Convert.ToString(Value))
                    ElseIf TypeOf Value Is String() Then
                        hs.DeviceProperty_StrArray(mvarref, Enums.eDeviceProperty.StringSelected, DirectCast(Value, String()))
                    End If
                End If
            End Set
        End Property
#End Region

#Region "Property UserNote"
        ''' <summary>
        '''   A string variable used to allow the user to put notes related to the device.
        ''' </summary>
        Friend Property HSUserNote() As String
            Get
                ' The getter returns the field as it is. The setter maps Nothing to "" and queues
                ' "UserNote" only on a change.
                Return mvarUserNote
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If mvarUserNote <> Value Then
                    mvarUserNote = Value
                    ChangedSetting("UserNote")
                End If
            End Set
        End Property

        Public Property UserNote(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    UserNote = mvarUserNote
                Else
                    If hs Is Nothing Then
                        Return mvarUserNote
                    End If
                    Try
                        UserNote = GetDev(mvarref, hs).UserNote(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarUserNote
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    ' The local path assigns without queuing a change name.
                    mvarUserNote = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.UserNote, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property UserAccess"
        ''' <summary>
        '''   A string variable used to allow the user to grant or deny user level access for
        ''' this device.
        ''' </summary>
        Friend Property HSUserAccess() As String
            Get
                ' The setter maps Nothing to "", while the public UserAccess setter maps Nothing
                ' to "Any".
                Return mvarUserAccess
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If mvarUserAccess <> Value Then
                    mvarUserAccess = Value
                    ChangedSetting("UserAccess")
                End If
            End Set
        End Property

        Public Property UserAccess(ByVal hs As IHSApplication) As String
            Get
                If Local() Then
                    UserAccess = mvarUserAccess
                Else
                    If hs Is Nothing Then
                        Return mvarUserAccess
                    End If
                    Try
                        UserAccess = GetDev(mvarref, hs).UserAccess(Nothing)
                    Catch ex As Exception
                        'Exception accessing HomeSeer
                        Return mvarUserAccess
                    End Try
                End If
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = "Any"
                If Local() Then
                    ' The local path assigns without queuing a change name, unlike HSUserAccess.
                    mvarUserAccess = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.UserAccess, Value)
                End If
            End Set
        End Property
#End Region

#Region "Object VGPairs"
        ''' <summary>
        ''' Never returns Nothing: a Nothing field or a Nothing assignment is replaced with a new
        ''' empty clsVGPairs.
        ''' </summary>
        Friend Property VGPairs() As clsVGPairs
            Get
                If mvarVGPairs Is Nothing Then mvarVGPairs = New clsVGPairs
                Return mvarVGPairs
            End Get
            Set(ByVal Value As clsVGPairs)
                If Value Is Nothing Then
                    mvarVGPairs = New clsVGPairs
                Else
                    mvarVGPairs = Value
                End If
            End Set
        End Property

#End Region


#Region "VG and Vs Pairs - Interface"
        ''' <summary>
        ''' Same lazy replacement as VGPairs. HSOLD_values reads this property, so it always gets a
        ''' collection.
        ''' </summary>
        Friend Property VSPairs() As clsVSPairs
            Get
                If mvarVSPairs Is Nothing Then mvarVSPairs = New clsVSPairs
                Return mvarVSPairs
            End Get
            Set(ByVal Value As clsVSPairs)
                If Value Is Nothing Then
                    mvarVSPairs = New clsVSPairs
                Else
                    mvarVSPairs = Value
                End If
            End Set
        End Property
#End Region

#Region "Property OLD_Values - Interface (NO GET - SET ONLY FOR BACKWARDS COMPATIBILITY)"
        ''' <summary>
        ''' Converts the old value/status format into VSPairs entries. Pairs are separated by
        ''' Chr(1). MidString with index 1 and 2 on the Chr(2) separator gives each pair's status
        ''' text and value text. A leading "~" marks a status-only pair, a leading "*" a
        ''' control-only pair, and no marker both.
        ''' </summary>
        Friend WriteOnly Property HSOLD_values() As String
            Set(ByVal Value As String)
                Dim pairarray() As String
                Dim tstatus As String
                Dim tvalue As String
                Dim tpair As HomeSeerAPI.VSVGPairs.VSPair
                Dim startr As Double
                Dim endr As Double

                Try

                    If StringIsNullOrEmpty(Value) = True Then
                        Exit Property
                    End If

                    ' Empty segments between separators are skipped by the check inside the loop,
                    ' so trailing or doubled Chr(1) characters are harmless.
                    pairarray = Split(Value, Chr(1))

                    For i As Integer = 0 To UBound(pairarray)
                        If Not StringIsNullOrEmpty(pairarray(i)) Then
                            ' Each pair has its own Try, so one malformed pair is skipped without
                            ' stopping the rest.
                            Try
                                'split string and value, value here is assumed to be an integer
                                tstatus = MidString(pairarray(i), 1, Chr(2))
                                tvalue = MidString(pairarray(i), 2, Chr(2))
                                ' The marker test trims both ends. Only leading spaces are then
                                ' removed before Substring(1) drops the marker, so " ~Off" becomes
                                ' status "Off".
                                If tstatus.Trim.StartsWith("~") Then
                                    VSPairs.GetPairByValue(Val(tvalue.Trim), ePairStatusControl.Status)
                                    tpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Status)
                                    tstatus = tstatus.TrimStart(New Char() {" "c})
                                    tstatus = tstatus.Substring(1)
                                ElseIf tstatus.Trim.StartsWith("*") Then
                                    VSPairs.GetPairByValue(Val(tvalue.Trim), ePairStatusControl.Control)
                                    tpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Control)
                                    tstatus = tstatus.TrimStart(New Char() {" "c})
                                    tstatus = tstatus.Substring(1)
                                Else
                                    VSPairs.GetPairByValue(Val(tvalue.Trim), ePairStatusControl.Both)
                                    tpair = New HomeSeerAPI.VSVGPairs.VSPair(ePairStatusControl.Both)
                                End If
                                ' A value containing "..." becomes a range pair. For example,
                                ' "1...99" gives RangeStart 1 and RangeEnd 99 with zero decimals,
                                ' and the status text applies across the range.
                                If tvalue.Contains("...") = True Then
                                    ' range pair
                                    startr = Val(MidString(tvalue, 1, "...").Trim)
                                    endr = Val(MidString(tvalue, 2, "...").Trim)
                                    tpair.PairType = VSVGPairs.VSVGPairType.Range
                                    tpair.Status = tstatus.Trim
                                    tpair.RangeStart = startr
                                    tpair.RangeEnd = endr
                                    tpair.RangeStatusDecimals = 0
                                Else

                                    tpair.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    tpair.Status = tstatus.Trim
                                    ' Val reads the leading number, so non-numeric text becomes 0.
                                    ' A value of "0" with status "Off" gives a single-value pair
                                    ' of 0.
                                    tpair.Value = Val(tvalue.Trim)
                                End If

                                ' A pair that VSPairs refuses is logged with each Chr(2) shown as
                                ' "-/-" so the original text stays readable.
                                If VSPairs.SetValue(tpair) = False Then
                                    fDEBUG_DATABASE("Error converting old value/status pair in " & DeviceName(Me, False) & ", original pairs=" & pairarray(i).Replace(Chr(2), "-/-"))
                                End If

                            Catch ex As Exception
                            End Try
                        End If
                    Next


                Catch ex As Exception
                    ' An exception outside the per-pair handling stops the conversion, so pairs
                    ' already stored stay in VSPairs.
                    fDEBUG_DATABASE("Exception in OLD_values for device " & DeviceName(Me, False) & ": " & ex.Message)
                End Try

            End Set
        End Property

        ''' <summary>
        ''' Local writes parse the string through HSOLD_values. Non-local writes send the raw string
        ''' to hs unparsed.
        ''' </summary>
        Public WriteOnly Property OLD_Values(ByVal hs As IHSApplication) As String
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                If Local() Then
                    HSOLD_values = Value
                Else
                    If hs Is Nothing Then
                        Return
                    End If
                    hs.DeviceProperty_String(mvarref, Enums.eDeviceProperty.OLD_Values, Value)
                End If
            End Set
        End Property
#End Region

#Region "Property Misc"
        ''' <summary>
        ''' The setter replaces all flag bits at once and always queues "Misc".
        ''' </summary>
        Friend Property Misc() As UInteger
            Get
                Return mvarmisc
            End Get

            Set(ByVal Value As UInteger)
                mvarmisc = Value
                ChangedSetting("Misc")
            End Set
        End Property

        ''' <summary>
        ''' True when any bit of Misc is set in the stored flags. For example, stored bits 0101 and
        ''' Misc 0100 give 0100, which is non-zero, so the result is True.
        ''' </summary>
        Friend Function dvMISC_Check(ByVal Misc As Enums.dvMISC) As Boolean
            If (mvarmisc And CUInt(Misc)) <> 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Non-local checks ask the remote device. On a Nothing hs or an error, they check the
        ''' local bits instead.
        ''' </summary>
        Public Function MISC_Check(ByVal hs As IHSApplication, ByVal Misc As Enums.dvMISC) As Boolean
            If Local() Then
                Return dvMISC_Check(Misc)
            Else
                If hs Is Nothing Then
                    Return dvMISC_Check(Misc)
                End If
                Try
                    Return GetDev(mvarref, hs).MISC_Check(Nothing, Misc)
                Catch ex As Exception
                    'Exception accessing HomeSeer
                    Return dvMISC_Check(Misc)
                End Try
            End If
        End Function

        Friend Sub dvMISC_Clear(ByVal MISC As Enums.dvMISC)
            ' Clears the given bits and queues "Misc" only when that changes something. For
            ' example, stored 0110 with MISC 0010 gives 0100 and queues; MISC 1000 leaves 0110 and
            ' queues nothing.
            If ((mvarmisc And (Not MISC))) <> mvarmisc Then
                mvarmisc = mvarmisc And (Not MISC)
                ChangedSetting("Misc")
            End If
        End Sub

        ''' <summary>
        ''' The non-local path sends the clear request to hs and leaves the local bits as they were.
        ''' </summary>
        Public Sub MISC_Clear(ByVal hs As IHSApplication, ByVal MISC As Enums.dvMISC)
            If Local() Then
                dvMISC_Clear(MISC)
            Else
                If hs Is Nothing Then
                    Return
                End If
                hs.DeviceProperty_dvMISC(mvarref, Enums.eDeviceProperty.MISC_Clear, MISC)
            End If
        End Sub

        Friend Sub dvMISC_Set(ByVal MISC As Enums.dvMISC)
            ' Sets the given bits and queues "Misc" only if at least one was not already set. For
            ' example, 0100 with 0001 gives 0101 and queues, while 0100 with 0100 does nothing.
            If (mvarmisc Or CUInt(MISC)) <> mvarmisc Then
                mvarmisc = mvarmisc Or CUInt(MISC)
                ChangedSetting("Misc")
            End If
        End Sub

        ''' <summary>
        ''' The non-local path sends the set request to hs and leaves the local bits unchanged.
        ''' </summary>
        Public Sub MISC_Set(ByVal hs As IHSApplication, ByVal MISC As Enums.dvMISC)
            If Local() Then
                dvMISC_Set(MISC)
            Else
                If hs Is Nothing Then
                    Return
                End If
                hs.DeviceProperty_dvMISC(mvarref, Enums.eDeviceProperty.MISC_Set, MISC)
            End If
        End Sub
#End Region

#Region "Property InvalidValue"
        ''' <summary>
        ''' Returns a device only when exactly one ref is associated. It looks that ref up in
        ''' DeviceListSync under "K" plus the ref, so ref 42 uses key "K42". Zero refs, several
        ''' refs, or a failed lookup all give Nothing.
        ''' </summary>
        Friend Function HSGetParent() As DeviceClass
            Dim tDevice As DeviceClass = Nothing

            If mvarAssDevs Is Nothing Then
                HSGetParent = Nothing
            ElseIf mvarAssDevs.Count < 1 Then
                HSGetParent = Nothing
            ElseIf mvarAssDevs.Count > 1 Then
                HSGetParent = Nothing
            Else
                Try
                    tDevice = DeviceListSync.Item("K" & mvarAssDevs.Item(0).ToString)
                Catch
                    tDevice = Nothing
                End Try
                Return tDevice
            End If
        End Function

#End Region

#End Region

#End Region

#Region "Setting Changed Routines"
        ''' <summary>
        ''' Names that are Nothing, empty or whitespace are ignored. Every other call adds an entry,
        ''' duplicates included. The queue is created on first use.
        ''' </summary>
        Friend Sub ChangedSetting(ByVal What As String)
            If String.IsNullOrEmpty(What) Then Exit Sub
            If String.IsNullOrEmpty(What.Trim) Then Exit Sub
            If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
            SettingChanged_What.Enqueue(What)
        End Sub

        ''' <summary>
        '''   Returns changed setting(s)
        ''' </summary>
        ''' <returns>
        '''   A comma delimited string of changes made, or an empty string if nothing changed
        '''   or if in process.
        ''' </returns>
        Friend Function ChangedSetting_Process() As String
            ' Drains the queue into one comma-separated string. Two changes to Name and then one
            ' to Location give "Name,Location".
            Dim tmp As String
            Dim sChange As String
            ' The in-process flag makes a call that overlaps a running drain return "" instead of
            ' reading the queue at the same time.
            If SettingChanged_InProcess = True Then Return ""
            SettingChanged_InProcess = True
            If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
            ' An empty queue still counts as processed and moves SettingChanged_Time to Now.
            If SettingChanged_What.Count = 0 Then
                SettingChanged_Time = Now
                SettingChanged_InProcess = False
                Return ""
            End If

            'assemble string
            tmp = ""
            sChange = ""
            Try
                ' Entries are removed as they are read. A failure on one entry is swallowed and
                ' the loop moves on, so a completed drain always leaves the queue empty.
                Do While SettingChanged_What.Count > 0
                    Try
                        tmp = CStr(SettingChanged_What.Dequeue)
                        If tmp Is Nothing Then Continue Do
                        If String.IsNullOrEmpty(tmp) Then Continue Do
                        If String.IsNullOrEmpty(tmp.Trim) Then Continue Do
                        If sChange.Length < 1 Then
                            sChange = tmp
                        Else
                            sChange = sChange & "," & tmp
                        End If
                    Catch

                    End Try
                Loop
            Catch

            End Try

            ' SettingChanged_Time moves only when something was reported, and the in-process flag
            ' is cleared on both branches so later calls are not blocked.
            If Not sChange Is Nothing AndAlso sChange.Length > 0 Then
                SettingChanged_Time = Now
                SettingChanged_InProcess = False
                Return sChange
            Else
                SettingChanged_InProcess = False
                Return ""
            End If
        End Function

        ''' <summary>
        '''   Returns the number of changes queued up
        ''' </summary>
        ''' <returns>
        '''   The number of changes queued up
        ''' </returns>
        Friend Function ChangedSetting_Count() As Integer
            ' Counts entries, duplicates included, so it can be larger than the number of distinct
            ' names ChangedSetting_Process will report.
            If SettingChanged_What Is Nothing Then SettingChanged_What = New Queue
            Return SettingChanged_What.Count
        End Function
#End Region

#Region "Property ButtonScripts (unused by scheduler)"
        ''' <summary>
        ''' Never returns Nothing: a Nothing field or a Nothing assignment becomes a new empty
        ''' Hashtable. Changes are not queued.
        ''' </summary>
        Friend Property ButtonScripts() As Hashtable
            Get
                If mvarButtonScripts Is Nothing Then mvarButtonScripts = New Hashtable
                Return mvarButtonScripts
            End Get
            Set(ByVal value As Hashtable)
                If value Is Nothing Then
                    mvarButtonScripts = New Hashtable
                Else
                    mvarButtonScripts = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Creates the Hashtable if needed, so the count is 0 rather than an error when none was
        ''' set.
        ''' </summary>
        Friend ReadOnly Property ButtonScriptsCount() As Integer
            Get
                If mvarButtonScripts Is Nothing Then mvarButtonScripts = New Hashtable
                Return (mvarButtonScripts.Count)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Creates the pair collections, the button-script table and the plug data, so the lazy
        ''' checks elsewhere find them already present on a new instance.
        ''' </summary>
        Public Sub New()
            mvarVSPairs = New clsVSPairs

            mvarVGPairs = New clsVGPairs
            mvarButtonScripts = New Hashtable

            ' Sets IS_LIGHT through dvMISC_Set, which queues "Misc" whenever it changes the bits,
            ' so a new instance can start with a pending change entry.
            dvMISC_Set(Enums.dvMISC.IS_LIGHT)

            'make sure colection is there
            mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
        End Sub

    End Class
End Namespace
