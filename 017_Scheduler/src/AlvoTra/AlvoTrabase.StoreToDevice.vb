' Rebuilds a DeviceClass from a clsDBStore by reading the store's named keys and copying each
' recognized value into the matching device property. Keys are matched without regard to case. A
' failure on one key is logged and skipped, leaving that property at its default. A store with no
' keys, one with fewer than eight keys, or an exception outside the per-key handling yields
' Nothing instead of a device. Every problem is written both to the monitor log and to the
' database debug log.
Imports System
Imports System.Data.SQLite
Imports Scheduler.Classes

Namespace AlvoTra
    Partial Friend Class AlvoTrabase

#Region "DB: DEVICE TO DBSTORE; DBSTORE TO DEVICE"
        ''' <summary>
        ''' DBS is only read, never reassigned, despite being passed ByRef; callers must check for a
        ''' Nothing result.
        ''' </summary>
        Private Function DBStoreToDevice(ByRef DBS As clsDBStore) As DeviceClass
            'Restore this device from the DBStore object
            If DBS Is Nothing Then Return Nothing
            ' Holds the key being processed so the outer Catch can name it; the placeholder covers
            ' the moment while the key list itself is fetched.
            Dim CurrentKey As String = ""

            ' Properties whose keys are absent from the store keep whatever values the DeviceClass
            ' constructor gives them.
            Dim TheDevice As DeviceClass = New DeviceClass 'The restored device
            Dim sKeys() As String = Nothing 'The array of keys

            Try

                CurrentKey = "(DBStore Keys)"
                sKeys = DBS.GetNamedKeys 'Get "keys" (field names) from DBStore object

                If sKeys Is Nothing Then
                    Global_Utils.WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)", "", 0, "", 0)
                    Global_Utils.fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                    Return Nothing
                Else
                    ' Only the count is checked, not which keys are present; for example a store
                    ' holding seven keys is rejected outright even if all seven are recognized.
                    If sKeys.Length < 8 Then
                        Global_Utils.WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & sKeys.Length.ToString & ")", "", 0, "", 0)
                        Global_Utils.fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & sKeys.Length.ToString & ")")
                        Return Nothing
                    End If
                End If

                ' Keys are applied in the order the store returns them, so HSRef is known to the
                ' error handler only for keys that follow it.
                For Each sKey As String In sKeys
                    CurrentKey = sKey

                    ' The inner Try isolates each key, so one bad value costs only that property
                    ' rather than the whole device.
                    Try

                        ' Both sides are lowered, so "hsref" and "HSRef" match the same case; if a
                        ' store held both spellings, the later one would overwrite the earlier.
                        Select Case sKey.ToLower
                            ' If the stored value cannot be converted to the property's type, the
                            ' assignment throws and the inner Catch logs it as data loss.
                            Case "HSRef".ToLower : TheDevice.HSRef = DBS.GetNamed(sKey)
                            Case "HSName".ToLower : TheDevice.HSName = DBS.GetNamed(sKey)
                            Case "HSAddress".ToLower : TheDevice.HSAddress = DBS.GetNamed(sKey)
                            Case "HSCode".ToLower : TheDevice.HSCode = DBS.GetNamed(sKey)
                            Case "HSInterface".ToLower : TheDevice.HSInterface = DBS.GetNamed(sKey)
                            Case "HSInterfaceInstance".ToLower : TheDevice.HSInterfaceInstance = DBS.GetNamed(sKey)
                            Case "HSLocation".ToLower : TheDevice.HSLocation = DBS.GetNamed(sKey)
                            Case "HSLocation2".ToLower : TheDevice.HSLocation2 = DBS.GetNamed(sKey)
                            Case "Misc".ToLower : TheDevice.Misc = DBS.GetNamed(sKey)
                            Case "HSPlugExtraData".ToLower : TheDevice.HSPlugExtraData = DBS.GetNamed(sKey)
                            Case "HSAdditionalDisplayData".ToLower : TheDevice.HSAdditionalDisplayData = DBS.GetNamed(sKey)
                            ' Associated devices are added one at a time rather than assigned as a
                            ' list; a Nothing or empty array adds none, and only positive refs are
                            ' kept, so {0, 12, -3, 45} adds 12 and 45.
                            Case "HSAssociatedDevices".ToLower
                                Dim ulistAssociatedDevices() As Integer = DBS.GetNamed(sKey)
                                If ulistAssociatedDevices IsNot Nothing Then
                                    If ulistAssociatedDevices.Length > 0 Then
                                        For Each AssociatedDevice As Integer In ulistAssociatedDevices
                                            If AssociatedDevice > 0 Then TheDevice.HSAssociatedDevice_Add(AssociatedDevice)
                                        Next
                                    End If
                                End If
                            Case "HSAttention".ToLower : TheDevice.HSAttention = DBS.GetNamed(sKey)
                            Case "HSButtons".ToLower : TheDevice.HSButtons = DBS.GetNamed(sKey)
                            Case "HSCan_Dim".ToLower : TheDevice.HSCan_Dim = DBS.GetNamed(sKey)
                            Case "HSDevice_Type_String".ToLower : TheDevice.HSDevice_Type_String = DBS.GetNamed(sKey)
                            Case "HSDeviceType".ToLower : TheDevice.HSDeviceType = DBS.GetNamed(sKey)
                            Case "HSdevString".ToLower : TheDevice.HSdevString = DBS.GetNamed(sKey)
                            Case "HSdevValue".ToLower : TheDevice.HSdevValue = DBS.GetNamed(sKey)
                            Case "HSImage".ToLower : TheDevice.HSImage = DBS.GetNamed(sKey)
                            Case "HSImageLarge".ToLower : TheDevice.HSImageLarge = DBS.GetNamed(sKey)
                            Case "HSLast_Change".ToLower : TheDevice.HSLast_Change = DBS.GetNamed(sKey)
                            Case "HSRelationship".ToLower : TheDevice.HSRelationship = DBS.GetNamed(sKey)
                            Case "HSScaleText".ToLower : TheDevice.HSScaleText = DBS.GetNamed(sKey)
                            Case "HSScriptFunc".ToLower : TheDevice.HSScriptFunc = DBS.GetNamed(sKey)
                            Case "HSScriptName".ToLower : TheDevice.HSScriptName = DBS.GetNamed(sKey)
                            Case "HSStatus_Support".ToLower : TheDevice.HSStatus_Support = DBS.GetNamed(sKey)
                            Case "HSStringSelected".ToLower : TheDevice.HSStringSelected = DBS.GetNamed(sKey)
                            Case "HSUserNote".ToLower : TheDevice.HSUserNote = DBS.GetNamed(sKey)
                            Case "HSUserAccess".ToLower : TheDevice.HSUserAccess = DBS.GetNamed(sKey)
                            Case "ButtonScripts".ToLower : TheDevice.ButtonScripts = DBS.GetNamed(sKey)
                            Case "InvalidValue".ToLower : TheDevice.InvalidValue = DBS.GetNamed(sKey)
                            Case "NEW_InvalidValue".ToLower : TheDevice.NEW_InvalidValue = DBS.GetNamed(sKey)
                            Case "NewDevString".ToLower : TheDevice.NewDevString = DBS.GetNamed(sKey)
                            Case "NewDevValue".ToLower : TheDevice.NewDevValue = DBS.GetNamed(sKey)
                            Case "SettingChanged_Time".ToLower : TheDevice.SettingChanged_Time = DBS.GetNamed(sKey)
                            Case "VGPairs".ToLower : TheDevice.VGPairs = DBS.GetNamed(sKey)
                            Case "VSPairs".ToLower : TheDevice.VSPairs = DBS.GetNamed(sKey)
                            Case "HSLinkedDevice".ToLower : TheDevice.HSLinkedDevice = DBS.GetNamed(sKey)
                            ' An unrecognized key is reported as a warning only and does not stop
                            ' the remaining keys from being restored.
                            Case Else '(This will happen if the current version is behind the database version)
                                Global_Utils.WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & sKey, "", 0, "", 0)
                                Global_Utils.fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & sKey)
                        End Select

                    Catch ex As Exception
                        ' The ref is shown only when it is above zero, which here means HSRef was
                        ' restored before the failing key.
                        If TheDevice IsNot Nothing AndAlso TheDevice.HSRef > 0 Then
                            Global_Utils.WriteMon("Error", "Data loss: Restoring " & sKey & " from DBStore to device, Ref=" & TheDevice.HSRef.ToString & ", Ex=" & ex.Message, "", 0, "", 0)
                            Global_Utils.fDEBUG_DATABASE("Data loss: Restoring " & sKey & " from DBStore to device, Ref=" & TheDevice.HSRef.ToString & ", Ex=" & ex.Message)
                        Else
                            Global_Utils.WriteMon("Error", "Data loss: Restoring " & sKey & " from DBStore to device, Ex=" & ex.Message, "", 0, "", 0)
                            Global_Utils.fDEBUG_DATABASE("Data loss: Restoring " & sKey & " from DBStore to device, Ex=" & ex.Message)
                        End If
                    End Try

                Next

            Catch ex As Exception
                ' Reached when fetching the key list throws or an exception escapes the per-key
                ' handling; CurrentKey names the key last entered, and any partly built device is
                ' discarded.
                Global_Utils.fDEBUG_DATABASE("Exception putting critical information (" & CurrentKey & ") into DBStore object: " & ex.Message)
                Global_Utils.WriteMon("Error", "Exception putting critical information (" & CurrentKey & ") into DBStore object: " & ex.Message, "", 0, "", 0)
                Return Nothing
            End Try

            ' The device is returned even when some keys failed or were unrecognized, so it may be
            ' only partly restored; those failures appear only in the logs.
            Return TheDevice

        End Function

#End Region

    End Class
End Namespace
