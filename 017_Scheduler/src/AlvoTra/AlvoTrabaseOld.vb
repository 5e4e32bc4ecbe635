' Copies a device's properties into a named-value store and returns it only after proving the
' store survives a serialize/deserialize round trip. Identity fields (ref, name, address, code,
' interface, instance, locations, misc) are added together, and a failure among them aborts with
' Nothing. Plugin extra data is round-trip tested on its own first, so a bad payload is logged and
' left out rather than losing the device. Every later field has its own Try, so one failing
' property only drops that key. Callers get an empty store for a null device, Nothing for a failed
' or untestable record, and otherwise the filled store.
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports Scheduler.Enums

Namespace AlvoTra
    Partial Friend Class AlvoTrabaseOld
        ''' <summary>
        ''' Converts a device class to a DBStore
        ''' </summary>
        ''' <param name="dv">Device to write</param>
        ''' <returns>DBStore object</returns>
        Private Function DeviceToDBStore(ByRef dv As DeviceClass) As clsDBStore

            ' The store is created before the null check so that a null device yields an empty
            ' store rather than Nothing.
            Dim ST As New clsDBStore          ' stored object (DB)
            ' With a null device every test below is skipped, so an empty store comes back and
            ' Nothing is reserved for failures.
            If dv Is Nothing Then Return ST

            ' STname is set to each key just before its AddNamed call, so every catch block can
            ' report which field was being added when the exception occurred.
            Dim STname As String = ""

            Try

                ' The identity fields share one Try because a record missing any of them is not
                ' worth keeping: any exception from the first to the last of these lands in the
                ' catch below and the method returns Nothing.
                STname = "HSRef"
                ST.AddNamed(STname, dv.HSRef)

                STname = "HSName"
                ST.AddNamed(STname, dv.HSName)

                STname = "HSAddress"
                ' The key is "HSAddress" although the value comes from HSmvarAddress, so code
                ' reading the store must use the key name, not the property name.
                ST.AddNamed(STname, dv.HSmvarAddress)

                STname = "HSCode"
                ST.AddNamed(STname, dv.HSCode)

                STname = "HSInterface"
                ST.AddNamed(STname, dv.HSInterface)

                STname = "HSInterfaceInstance"
                ST.AddNamed(STname, dv.HSInterfaceInstance)

                STname = "HSLocation"
                ST.AddNamed(STname, dv.HSLocation)

                STname = "HSLocation2"
                ST.AddNamed(STname, dv.HSLocation2)

                STname = "Misc"
                ST.AddNamed(STname, dv.Misc)

            Catch sterr As Exception
                ' The failure goes both to the database debug output and to the monitor as an
                ' Error, naming the key from STname.
                Call fDEBUG_DATABASE("Exception putting critical information (" & STname & ") into DBStore object: " & sterr.Message)
                Call WriteMon("Error", "Exception putting critical information (" & STname & ") into DBStore object: " & sterr.Message, "", 0, "HomeSeer", 0, True)
                ' Returning Nothing here discards the whole device, unlike the optional fields
                ' further down, whose failures only remove their own key.
                Return Nothing
            End Try

            ' New for v4.1!
            ' handles those that #don't want to be serialized#
            Try
                ' Plugin extra data gets its own check because a payload that cannot round-trip
                ' should not stop the rest of the device from being stored.
                STname = "HSPlugExtraData"
                Dim pedBytes() As Byte = Nothing
                ' If SerializeObject returns False, the branch is skipped and the key is left out
                ' with nothing logged.
                If SerializeObject(dv.HSPlugExtraData, pedBytes) Then
                    ' Check it
                    Dim testObj As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                    Try
                        ' The value is added only when both the serialize and deserialize steps of
                        ' the round trip report success.
                        If DeSerializeObject(pedBytes, testObj) Then
                            ' all is well, continue 
                            ST.AddNamed(STname, dv.HSPlugExtraData)

                        Else
                            ' The device is still stored after this warning, just without its
                            ' plugin data.
                            Call WriteMon("Warning", "Could not save device PED for device " & dv.HSName & " Plugin: " & dv.HSInterface, "", 0, "HomeSeer", 0, True)
                        End If
                    Catch ex2 As Exception
                        ' This inner catch covers an exception thrown while deserializing the test
                        ' bytes, and it is logged as a warning only.
                        Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & ")(Test Fail): " & ex2.Message)
                        Call WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & ") - Plug-In Data may be lost. Ex=" & ex2.Message, "", 0, "HomeSeer", 0, True)
                    End Try

                End If

            Catch ex As Exception
                ' The outer catch covers exceptions from the serialize step or from the AddNamed
                ' call; either way the method goes on with the remaining fields.
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
                Call WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & ") - Plug-In Data may be lost. Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            ' - end plugin data section 


            Try
                ' From here on, each field is optional: an exception is written only to the debug
                ' output (no monitor entry) and the key is absent from the store, so a reader must
                ' allow for a missing key.
                STname = "HSAdditionalDisplayData"
                ST.AddNamed(STname, dv.HSAdditionalDisplayData)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSAssociatedDevices"
                ST.AddNamed(STname, dv.HSAssociatedDevices)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSAttention"
                ST.AddNamed(STname, dv.HSAttention)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSButtons"
                ST.AddNamed(STname, dv.HSButtons)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSCan_Dim"
                ST.AddNamed(STname, dv.HSCan_Dim)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSDevice_Type_String"
                ST.AddNamed(STname, dv.HSDevice_Type_String)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSDeviceType"
                ST.AddNamed(STname, dv.HSDeviceType)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                ' The current string and value are stored here, and NewDevString and NewDevValue
                ' below are kept under their own separate keys.
                STname = "HSdevString"
                ST.AddNamed(STname, dv.HSdevString)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSdevValue"
                ST.AddNamed(STname, dv.HSdevValue)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSImage"
                ST.AddNamed(STname, dv.HSImage)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSImageLarge"
                ST.AddNamed(STname, dv.HSImageLarge)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSLast_Change"
                ST.AddNamed(STname, dv.HSLast_Change)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSRelationship"
                ST.AddNamed(STname, dv.HSRelationship)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSScaleText"
                ST.AddNamed(STname, dv.HSScaleText)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSScriptFunc"
                ST.AddNamed(STname, dv.HSScriptFunc)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSScriptName"
                ST.AddNamed(STname, dv.HSScriptName)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSStatus_Support"
                ST.AddNamed(STname, dv.HSStatus_Support)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSStringSelected"
                ST.AddNamed(STname, dv.HSStringSelected)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSUserNote"
                ST.AddNamed(STname, dv.HSUserNote)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "HSUserAccess"
                ST.AddNamed(STname, dv.HSUserAccess)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "ButtonScripts"
                ST.AddNamed(STname, dv.ButtonScripts)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                ' InvalidValue and NEW_InvalidValue are stored as two separate keys, and neither
                ' one replaces the other.
                STname = "InvalidValue"
                ST.AddNamed(STname, dv.InvalidValue)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "NEW_InvalidValue"
                ST.AddNamed(STname, dv.NEW_InvalidValue)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "NewDevString"
                ST.AddNamed(STname, dv.NewDevString)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "NewDevValue"
                ST.AddNamed(STname, dv.NewDevValue)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "SettingChanged_Time"
                ST.AddNamed(STname, dv.SettingChanged_Time)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "VGPairs"
                ST.AddNamed(STname, dv.VGPairs)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            Try
                STname = "VSPairs"
                ST.AddNamed(STname, dv.VSPairs)
            Catch ex As Exception
                Call fDEBUG_DATABASE("Exception putting [" & STname & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & DeviceName(dv, False) & "): " & ex.Message)
            End Try

            ' The final check serializes the complete store, so a value that was added without
            ' error but cannot round-trip still causes the whole device to be rejected here.
            Try
                Dim benc() As Byte = Nothing

                ' The [S] tag in the message marks a failure in the serialize stage, where
                ' SerializeObject returned False.
                If Not SerializeObject(ST, benc) Then
                    Call WriteMon("Error", "Data for " & DeviceName(dv, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved.", "", 0, "HomeSeer", 0, True)
                    Return Nothing
                End If

                ' testOBJ is only a target for deserialization and is thrown away; the ST that was
                ' serialized is what the method returns.
                Dim testOBJ As New clsDBStore
                Try
                    ' The [D] tag marks a failure in the deserialize stage, when the bytes just
                    ' produced cannot be read back into a store.
                    If Not DeSerializeObject(benc, testOBJ) Then
                        Call WriteMon("Error", "Data for " & DeviceName(dv, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved.", "", 0, "HomeSeer", 0, True)
                        Return Nothing
                    End If
                Catch exx3 As Exception
                    ' An exception thrown during deserialization is reported with the same [D] tag
                    ' as a False result, and it also rejects the device.
                    Call WriteMon("Error", "Data for " & DeviceName(dv, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved. Ex=" & exx3.Message, "", 0, "HomeSeer", 0, True)
                    Return Nothing
                End Try

            Catch exa1 As Exception
                ' This outer catch is reached when SerializeObject throws, so its message carries
                ' the [S] tag.
                Call WriteMon("Error", "Data for " & DeviceName(dv, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved. Ex=" & exa1.Message, "", 0, "HomeSeer", 0, True)
                Return Nothing
            End Try

            ' The store reaches this line only if it passed the round-trip test, or if the device
            ' was null and the store is empty.
            Return ST            ' Return the object


        End Function

    End Class

End Namespace
