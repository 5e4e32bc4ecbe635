' Rebuilds a DeviceClass from a persisted key/value store. One function handles the original store
' type and the other handles the V2 store. Each function reads the store's named keys and rejects
' a store that has no key array or fewer than 8 keys. It then walks the keys and copies each
' recognized value into the matching device property through a case-insensitive Select Case. A
' failure on one key is logged and skipped so the remaining keys still load, while a failure
' outside the loop discards the device and returns Nothing. The two functions differ only in how
' plug-in extra data is restored, and both report through WriteMon and fDEBUG_DATABASE with
' identical messages.
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace AlvoTra
Partial Friend Class AlvoTrabaseOld

    ''' <summary>
    ''' Returns a new DeviceClass filled from DBS, or Nothing when DBS is Nothing, has no keys, has
    ''' fewer than 8 keys, or the outer block throws. Keys that fail individually do not stop the
    ''' result, so a partly filled device can still be returned.
    ''' </summary>
    Private Function DBStoreToDevice(ByRef DBS As clsDBStore) As DeviceClass
        If DBS Is Nothing Then Return Nothing
        ' Holds the name of the entry being processed so both catch blocks can report it in their
        ' messages.
        Dim key As String = ""
        Dim d As New DeviceClass
        Dim keys() As String = Nothing
        Try
            ' Set before GetNamedKeys so that a failure while reading the key list is reported
            ' under this label rather than under an empty name.
            key = "(DBStore Keys)"
            keys = DBS.GetNamedKeys
            If keys Is Nothing Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)", "", 0, "HomeSeer", 0, True)
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                Return Nothing
            End If
            ' A store with fewer than 8 keys is rejected as a whole. For example, a store holding
            ' only HSRef, HSName and HSAddress has Count=3, so it is logged and yields Nothing
            ' instead of a sparse device.
            If keys.Length < 8 Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & keys.Length.ToString & ")", "", 0, "HomeSeer", 0, True)
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & keys.Length.ToString & ")")
                Return Nothing
            End If
            ' Properties are filled in the order the store returns its keys, not in a fixed order.
            ' Keys that differ only in case reach the same Case branch, so the later one in the
            ' array wins.
            For Each aKey As String In keys
                key = aKey
                ' The inner Try isolates each key. A conversion failure on one value is logged as
                ' data loss, the loop moves on, and that property keeps its DeviceClass default.
                Try

                    ' Both sides are lowercased, so "hsref", "HSRef" and "HSREF" all select the
                    ' same branch. Branches without an explicit conversion rely on late-bound
                    ' implicit conversion of the Object from GetNamed to the property type. A
                    ' value of an incompatible type throws, and the inner catch handles it.
                    Select Case aKey.ToLower
                        Case "HSRef".ToLower : d.HSRef = DBS.GetNamed(key) ' Integer 
                        Case "HSName".ToLower : d.HSName = DBS.GetNamed(key) ' String 
                        Case "HSAddress".ToLower : d.HSAddress = DBS.GetNamed(key) ' String 
                        Case "HSCode".ToLower : d.HSCode = DBS.GetNamed(key) ' String 
                        Case "HSInterface".ToLower : d.HSInterface = DBS.GetNamed(key) ' String 
                        Case "HSInterfaceInstance".ToLower : d.HSInterfaceInstance = DBS.GetNamed(key) ' String 
                        Case "HSLocation".ToLower : d.HSLocation = DBS.GetNamed(key) ' String 
                        Case "HSLocation2".ToLower : d.HSLocation2 = DBS.GetNamed(key) ' String 
                        Case "Misc".ToLower : d.Misc = DBS.GetNamed(key) ' UInteger
                        ' The stored plug-in data object is assigned directly, replacing the
                        ' device's own instance.
                        Case "HSPlugExtraData".ToLower
                            d.HSPlugExtraData = DBS.GetNamed(key)

                        Case "HSAdditionalDisplayData".ToLower
                            d.HSAdditionalDisplayData = DBS.GetNamed(key)

                        Case "HSAssociatedDevices".ToLower
                            ' Only positive references are added, and a Nothing or empty array
                            ' leaves the associations untouched. For example, {12, 0, -3, 40} adds
                            ' 12 and 40 and skips 0 and -3.
                            Dim devs() As Integer = DBS.GetNamed(key)
                            If Not devs Is Nothing AndAlso devs.Length > 0 Then
                                For Each dev As Integer In devs
                                    If dev > 0 Then
                                        d.HSAssociatedDevice_Add(dev)
                                    End If
                                Next
                            End If

                        Case "HSAttention".ToLower : d.HSAttention = DBS.GetNamed(key) ' String 
                        Case "HSButtons".ToLower : d.HSButtons = DBS.GetNamed(key) ' String 
                        Case "HSCan_Dim".ToLower : d.HSCan_Dim = DBS.GetNamed(key) ' Boolean 
                        Case "HSDevice_Type_String".ToLower : d.HSDevice_Type_String = DBS.GetNamed(key) ' String 
                        Case "HSDeviceType".ToLower : d.HSDeviceType = DBS.GetNamed(key) 'DeviceTypeInfo_m.DeviceTypeInfo
                        Case "HSdevString".ToLower : d.HSdevString = DBS.GetNamed(key) ' String 
                        Case "HSdevValue".ToLower : d.HSdevValue = DBS.GetNamed(key) ' Double 
                        Case "HSImage".ToLower : d.HSImage = DBS.GetNamed(key) ' String
                        Case "HSImageLarge".ToLower : d.HSImageLarge = DBS.GetNamed(key) ' String
                        Case "HSLast_Change".ToLower : d.HSLast_Change = DBS.GetNamed(key) ' Date 
                        ' The stored value is converted with CInt before assignment. A numeric or
                        ' numeric-string value converts, while any other string throws and is
                        ' logged by the inner catch.
                        Case "HSRelationship".ToLower : d.HSRelationship = CInt(DBS.GetNamed(key)) ' Integer  'Enums.eRelationship
                        Case "HSScaleText".ToLower : d.HSScaleText = DBS.GetNamed(key) ' String 
                        Case "HSScriptFunc".ToLower : d.HSScriptFunc = DBS.GetNamed(key) ' String 
                        Case "HSScriptName".ToLower : d.HSScriptName = DBS.GetNamed(key) ' String 
                        Case "HSStatus_Support".ToLower : d.HSStatus_Support = DBS.GetNamed(key) ' Boolean

                        Case "HSStringSelected".ToLower
                            d.HSStringSelected = DBS.GetNamed(key)

                        Case "HSUserNote".ToLower
                            d.HSUserNote = DBS.GetNamed(key)

                        Case "HSUserAccess".ToLower
                            d.HSUserAccess = DBS.GetNamed(key)

                        ' CType throws if the stored object is not a Hashtable, and the failure is
                        ' logged as data loss for this key. A stored Nothing simply yields
                        ' Nothing.
                        Case "ButtonScripts".ToLower : d.ButtonScripts = CType(DBS.GetNamed(key), Hashtable)
                        ' These explicit conversions accept compatible stored forms. For example,
                        ' CBool of integer 0 gives False and any nonzero integer gives True.
                        Case "InvalidValue".ToLower : d.InvalidValue = CBool(DBS.GetNamed(key))
                        Case "NEW_InvalidValue".ToLower : d.NEW_InvalidValue = CBool(DBS.GetNamed(key))
                        Case "NewDevString".ToLower : d.NewDevString = CStr(DBS.GetNamed(key))
                        Case "NewDevValue".ToLower : d.NewDevValue = CDbl(DBS.GetNamed(key))
                        Case "SettingChanged_Time".ToLower : d.SettingChanged_Time = CDate(DBS.GetNamed(key))
                        Case "VGPairs".ToLower : d.VGPairs = DBS.GetNamed(key)
                        Case "VSPairs".ToLower : d.VSPairs = DBS.GetNamed(key)
                        Case "HSLinkedDevice".ToLower : d.HSLinkedDevice = DBS.GetNamed(key)
                        Case "HSVoiceCommand".ToLower : d.HSVoiceCommand = DBS.GetNamed(key)
                        ' Keys not listed above are reported as warnings and dropped. A new
                        ' property written to the store therefore needs a matching Case here and
                        ' in DBStoreToDeviceV2.
                        Case Else
                            WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & key, "", 0, "HomeSeer", 0, True)
                            fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & key)
                    End Select
                Catch ex As Exception
                    ' d is created with New, so the choice of message rests on HSRef. The
                    ' reference appears only if HSRef was already read, which depends on where
                    ' HSRef sits in the key order.
                    If d IsNot Nothing AndAlso d.HSRef > 0 Then
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ref=" & d.HSRef.ToString & ", Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ref=" & d.HSRef.ToString & ", Ex=" & ex.Message)
                    Else
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                    End If
                End Try
            Next
        Catch ex As Exception
            ' This catch covers failures outside the per-key Try, such as reading the key list.
            ' Unlike per-key failures, it discards the partly built device and returns Nothing.
            fDEBUG_DATABASE("Exception putting critical information (" & key & ") into DBStore object: " & ex.Message)
            WriteMon("Error", "Exception putting critical information (" & key & ") into DBStore object: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
        ' Reached even when some keys failed, so the returned device can lack the values that were
        ' logged as data loss.
        Return d
    End Function

    ''' <summary>
    ''' Works the same way as DBStoreToDevice, with the same validation, key set and per-key error
    ''' handling, but reads a clsDBStoreV2. It differs only in how plug-in extra data is restored.
    ''' </summary>
    Private Function DBStoreToDeviceV2(ByRef DBS As clsDBStoreV2) As DeviceClass
        If DBS Is Nothing Then Return Nothing
        Dim key As String = ""
        Dim d As New DeviceClass
        Dim keys() As String = Nothing
        Try
            key = "(DBStore Keys)"
            keys = DBS.GetNamedKeys
            If keys Is Nothing Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)", "", 0, "HomeSeer", 0, True)
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                Return Nothing
            End If
            If keys.Length < 8 Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & keys.Length.ToString & ")", "", 0, "HomeSeer", 0, True)
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & keys.Length.ToString & ")")
                Return Nothing
            End If
            For Each aKey As String In keys
                key = aKey
                Try

                    Select Case aKey.ToLower
                        Case "HSRef".ToLower : d.HSRef = DBS.GetNamed(key) ' Integer 
                        Case "HSName".ToLower : d.HSName = DBS.GetNamed(key) ' String 
                        Case "HSAddress".ToLower : d.HSAddress = DBS.GetNamed(key) ' String 
                        Case "HSCode".ToLower : d.HSCode = DBS.GetNamed(key) ' String 
                        Case "HSInterface".ToLower : d.HSInterface = DBS.GetNamed(key) ' String 
                        Case "HSInterfaceInstance".ToLower : d.HSInterfaceInstance = DBS.GetNamed(key) ' String 
                        Case "HSLocation".ToLower : d.HSLocation = DBS.GetNamed(key) ' String 
                        Case "HSLocation2".ToLower : d.HSLocation2 = DBS.GetNamed(key) ' String 
                        Case "Misc".ToLower : d.Misc = DBS.GetNamed(key) ' UInteger
                        Case "HSPlugExtraData".ToLower
                            ' When ObjectVer is above 100, the stored value is read as
                            ' clsPlugExtraDataV2 and its entries are copied into the device's
                            ' existing HSPlugExtraData rather than replacing that object.
                            ' Otherwise the stored object is assigned directly, as in
                            ' DBStoreToDevice.
                            If ObjectVer > 100 Then
                                Dim pdata2 As clsPlugExtraDataV2 = DBS.GetNamed(key)
                                If pdata2 IsNot Nothing Then
                                    ' Existing named and unnamed entries are cleared only when the
                                    ' source has a named-key array. If keys2 is Nothing, nothing
                                    ' is cleared and the unnamed entries are appended to whatever
                                    ' the device already holds.
                                    Dim keys2 As String() = pdata2.GetNamedKeys
                                    Dim unNamed As Object()
                                    If keys2 IsNot Nothing Then
                                        d.HSPlugExtraData.ClearAllNamed(True)
                                        d.HSPlugExtraData.ClearAllUnNamed(True)
                                        ' Each named key is copied with its value in array order.
                                        ' For example, keys "A" and "B" produce two AddNamed
                                        ' calls, first for "A" and then for "B".
                                        For i As Integer = 0 To keys2.Count - 1 Step 1
                                            d.HSPlugExtraData.AddNamed(keys2(i), pdata2.GetNamed(keys2(i)))
                                        Next
                                    End If
                                    ' Unnamed entries are appended after the named ones, in the
                                    ' order GetAllUnNamed returns them. A Nothing result adds no
                                    ' unnamed entries.
                                    unNamed = pdata2.GetAllUnNamed()
                                    If unNamed IsNot Nothing Then
                                        For i As Integer = 0 To unNamed.Count - 1 Step 1
                                            d.HSPlugExtraData.AddUnNamed(unNamed(i))
                                        Next
                                    End If
                                End If
                            Else
                                d.HSPlugExtraData = DBS.GetNamed(key)
                            End If

                        Case "HSAdditionalDisplayData".ToLower
                            d.HSAdditionalDisplayData = DBS.GetNamed(key)

                        Case "HSAssociatedDevices".ToLower
                            ' As in DBStoreToDevice, only positive references are added, and a
                            ' Nothing or empty array adds no associations.
                            Dim devs() As Integer = DBS.GetNamed(key)
                            If Not devs Is Nothing AndAlso devs.Length > 0 Then
                                For Each dev As Integer In devs
                                    If dev > 0 Then
                                        d.HSAssociatedDevice_Add(dev)
                                    End If
                                Next
                            End If

                        Case "HSAttention".ToLower : d.HSAttention = DBS.GetNamed(key) ' String 
                        Case "HSButtons".ToLower : d.HSButtons = DBS.GetNamed(key) ' String 
                        Case "HSCan_Dim".ToLower : d.HSCan_Dim = DBS.GetNamed(key) ' Boolean 
                        Case "HSDevice_Type_String".ToLower : d.HSDevice_Type_String = DBS.GetNamed(key) ' String 
                        Case "HSDeviceType".ToLower : d.HSDeviceType = DBS.GetNamed(key) 'DeviceTypeInfo_m.DeviceTypeInfo
                        Case "HSdevString".ToLower : d.HSdevString = DBS.GetNamed(key) ' String 
                        Case "HSdevValue".ToLower : d.HSdevValue = DBS.GetNamed(key) ' Double 
                        Case "HSImage".ToLower : d.HSImage = DBS.GetNamed(key) ' String
                        Case "HSImageLarge".ToLower : d.HSImageLarge = DBS.GetNamed(key) ' String
                        Case "HSLast_Change".ToLower : d.HSLast_Change = DBS.GetNamed(key) ' Date 
                        ' Converted with CInt, so a stored numeric value is accepted, and a
                        ' non-numeric string throws into the per-key catch.
                        Case "HSRelationship".ToLower : d.HSRelationship = CInt(DBS.GetNamed(key)) ' Integer  'Enums.eRelationship
                        Case "HSScaleText".ToLower : d.HSScaleText = DBS.GetNamed(key) ' String 
                        Case "HSScriptFunc".ToLower : d.HSScriptFunc = DBS.GetNamed(key) ' String 
                        Case "HSScriptName".ToLower : d.HSScriptName = DBS.GetNamed(key) ' String 
                        Case "HSStatus_Support".ToLower : d.HSStatus_Support = DBS.GetNamed(key) ' Boolean

                        Case "HSStringSelected".ToLower
                            d.HSStringSelected = DBS.GetNamed(key)

                        Case "HSUserNote".ToLower
                            d.HSUserNote = DBS.GetNamed(key)

                        Case "HSUserAccess".ToLower
                            d.HSUserAccess = DBS.GetNamed(key)

                        ' A stored value that is not a Hashtable throws here, and the failure is
                        ' logged for this key only.
                        Case "ButtonScripts".ToLower : d.ButtonScripts = CType(DBS.GetNamed(key), Hashtable)
                        Case "InvalidValue".ToLower : d.InvalidValue = CBool(DBS.GetNamed(key))
                        Case "NEW_InvalidValue".ToLower : d.NEW_InvalidValue = CBool(DBS.GetNamed(key))
                        Case "NewDevString".ToLower : d.NewDevString = CStr(DBS.GetNamed(key))
                        Case "NewDevValue".ToLower : d.NewDevValue = CDbl(DBS.GetNamed(key))
                        Case "SettingChanged_Time".ToLower : d.SettingChanged_Time = CDate(DBS.GetNamed(key))
                        Case "VGPairs".ToLower : d.VGPairs = DBS.GetNamed(key)
                        Case "VSPairs".ToLower : d.VSPairs = DBS.GetNamed(key)
                        Case "HSLinkedDevice".ToLower : d.HSLinkedDevice = DBS.GetNamed(key)
                        Case "HSVoiceCommand".ToLower : d.HSVoiceCommand = DBS.GetNamed(key)
                        ' Keys not listed are logged as warnings and dropped, so new store keys
                        ' need a Case in both functions.
                        Case Else
                            WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & key, "", 0, "HomeSeer", 0, True)
                            fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & key)
                    End Select
                Catch ex As Exception
                    ' The reference is included only when HSRef was read earlier in the key order.
                    If d IsNot Nothing AndAlso d.HSRef > 0 Then
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ref=" & d.HSRef.ToString & ", Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ref=" & d.HSRef.ToString & ", Ex=" & ex.Message)
                    Else
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                    End If
                End Try
            Next
        Catch ex As Exception
            ' Failures outside the per-key Try discard the partial device and return Nothing.
            fDEBUG_DATABASE("Exception putting critical information (" & key & ") into DBStore object: " & ex.Message)
            WriteMon("Error", "Exception putting critical information (" & key & ") into DBStore object: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
        ' Returned even if individual keys failed and were logged.
        Return d
    End Function

End Class
End Namespace
