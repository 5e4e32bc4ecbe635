' Turns a device object into a clsDBStoreV2 record of named fields for the database. It adds the
' core identity fields first, then a copy of the plug-in extra data, then a long run of optional
' properties, and finally serializes the whole record and deserializes it again as a storage test.
' A failure in the core fields or in that final test returns Nothing, which callers must read as
' "do not save". A failure in plug-in data or in any optional property only drops that one entry
' and logs it, so the record is still returned. A Nothing device gives back an empty store rather
' than Nothing.
#Const DEBUG_DATABASE = True

Imports System.Data.SQLite
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace AlvoTra
  Partial Class AlvoTrabaseOld


#Region "Methods to read and write device data from the data store"


    ''' <summary>
    ''' Builds the store record for one device. The result is an empty store for a Nothing device,
    ''' Nothing when the record cannot be trusted for saving, and otherwise the filled store.
    ''' Entries are added in code order under fixed key names, which the reading side must match.
    ''' </summary>
    Private Function DeviceToDBStoreV2(ByRef dv As DeviceClass) As clsDBStoreV2
      'takes a device and saves it to a store object

      Dim r As New clsDBStoreV2
      ' s always holds the key currently being added, so every Catch below can name the field that
      ' threw.
      Dim s As String = ""
      ' An empty store, not Nothing, comes back here, so this case cannot be told apart from the
      ' failure returns by a Nothing check.
      If dv Is Nothing Then
        Return r
      End If
      ' Core fields share one Try. Any exception among them abandons the whole record with Nothing
      ' instead of returning a store that lacks identity fields.
      Try
        s = "HSRef"
        r.AddNamed(s, dv.HSRef)
        s = "HSName"
        r.AddNamed(s, dv.HSName)
        ' The key is HSAddress but the value comes from HSmvarAddress, so a reader must look up
        ' "HSAddress" to get this property back.
        s = "HSAddress"
        r.AddNamed(s, dv.HSmvarAddress)
        s = "HSCode"
        r.AddNamed(s, dv.HSCode)
        s = "HSInterface"
        r.AddNamed(s, dv.HSInterface)
        s = "HSInterfaceInstance"
        r.AddNamed(s, dv.HSInterfaceInstance)
        s = "HSLocation"
        r.AddNamed(s, dv.HSLocation)
        s = "HSLocation2"
        r.AddNamed(s, dv.HSLocation2)
        s = "Misc"
        r.AddNamed(s, dv.Misc)
      Catch ex As Exception
        ' Core-field failures are reported both to the debug channel and to the monitor as an
        ' Error. Optional-field failures further down reach only the debug channel.
        Global_Utils.fDEBUG_DATABASE("Exception putting critical information (" & s & ") into DBStore object: " & ex.Message)
        Global_Utils.WriteMon("Error", "Exception putting critical information (" & s & ") into DBStore object: " & ex.Message)
        Return Nothing
      End Try

      ' Plug-in extra data is copied out of the device's own object into a fresh
      ' clsPlugExtraDataV2, which is then proven to round-trip before it is stored.
      Try
        s = "HSPlugExtraData"
        Dim b() As Byte = Nothing
        Dim r0 As New clsPlugExtraDataV2
        ' If HSPlugExtraData is Nothing, the member calls inside this With throw. The outer Catch
        ' then logs a warning and the record is saved without plug-in data.
        With dv.HSPlugExtraData
          Dim ss() As String
          Dim a() As Object
          Dim i As Integer
          ss = .GetNamedKeys
          ' Named keys and unnamed values are each optional. A Nothing array simply skips its
          ' loop, so a device with no extra data stores an empty clsPlugExtraDataV2.
          If Not ss Is Nothing Then
            For i = 0 To ss.Count - 1
              ' Each named value is fetched by its key and re-added under the same key, which
              ' keeps the key-to-value pairing. Unnamed values keep their array order.
              r0.AddNamed(ss(i), .GetNamed(ss(i)))
            Next
          End If
          a = .GetAllUnNamed
          If Not a Is Nothing Then
            For i = 0 To a.Count - 1
              r0.AddUnNamed(a(i))
            Next
          End If
        End With
        ' Serialization fills b by reference. When it fails, the HSPlugExtraData entry is left
        ' out, but the rest of the device is still stored.
        If Not Global_Utils.SerializeObject(r0, b) Then
          Global_Utils.WriteMon("Warning", "Unable to serialize PED data for device, so data will not be read " & dv.HSName & " Plugin: " & dv.HSInterface)
        Else
          ' The deserialized copy r1, not r0, goes into the store, so the stored object is one
          ' already shown to survive serialization.
          Dim r1 As New clsPlugExtraDataV2
          Try
            If Global_Utils.DeSerializeObject(b, r1) Then
              r.AddNamed(s, r1)
            Else
              Global_Utils.WriteMon("Warning", "Unable to load PED for device(2) " & dv.HSName & " PLugin: " & dv.HSInterface)
            End If
          Catch ex As Exception
            ' The "(Test Fail)" debug text marks an exception during the deserialize test, as
            ' distinct from one during copying, which the outer Catch reports.
            Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & ")(Test Fail): " & ex.Message)
            Global_Utils.WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & ") - Plug-In Data may be lost. Ex=" & ex.Message)
          End Try
        End If
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
        Global_Utils.WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & ") - Plug-In Data may be lost. Ex=" & ex.Message)
      End Try

      ' From here on, each optional property has its own Try. A getter or AddNamed that throws
      ' loses only that one key, and the failure is written only to the debug channel.
      Try
        s = "HSAdditionalDisplayData"
        r.AddNamed(s, dv.HSAdditionalDisplayData)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSAssociatedDevices"
        r.AddNamed(s, dv.HSAssociatedDevices)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSAttention"
        r.AddNamed(s, dv.HSAttention)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSButtons"
        r.AddNamed(s, dv.HSButtons)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSCan_Dim"
        r.AddNamed(s, dv.HSCan_Dim)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSDevice_Type_String"
        r.AddNamed(s, dv.HSDevice_Type_String)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSDeviceType"
        r.AddNamed(s, dv.HSDeviceType)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSdevString"
        r.AddNamed(s, dv.HSdevString)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSdevValue"
        r.AddNamed(s, dv.HSdevValue)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSImage"
        r.AddNamed(s, dv.HSImage)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSImageLarge"
        r.AddNamed(s, dv.HSImageLarge)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSLast_Change"
        r.AddNamed(s, dv.HSLast_Change)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSRelationship"
        r.AddNamed(s, dv.HSRelationship)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSScaleText"
        r.AddNamed(s, dv.HSScaleText)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSScriptFunc"
        r.AddNamed(s, dv.HSScriptFunc)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSScriptName"
        r.AddNamed(s, dv.HSScriptName)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSStatus_Support"
        r.AddNamed(s, dv.HSStatus_Support)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSStringSelected"
        r.AddNamed(s, dv.HSStringSelected)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSUserNote"
        r.AddNamed(s, dv.HSUserNote)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "HSUserAccess"
        r.AddNamed(s, dv.HSUserAccess)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "ButtonScripts"
        r.AddNamed(s, dv.ButtonScripts)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "InvalidValue"
        r.AddNamed(s, dv.InvalidValue)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "NEW_InvalidValue"
        r.AddNamed(s, dv.NEW_InvalidValue)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "NewDevString"
        r.AddNamed(s, dv.NewDevString)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "NewDevValue"
        r.AddNamed(s, dv.NewDevValue)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "SettingChanged_Time"
        r.AddNamed(s, dv.SettingChanged_Time)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "VGPairs"
        r.AddNamed(s, dv.VGPairs)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      Try
        s = "VSPairs"
        r.AddNamed(s, dv.VSPairs)
      Catch ex As Exception
        Global_Utils.fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Global_Utils.DeviceName(dv) & "): " & ex.Message)
      End Try
      ' Failures for HSLinkedDevice and HSVoiceCommand are dropped with no log at all, so a
      ' missing key for either leaves no trace.
      Try
        s = "HSLinkedDevice"
        r.AddNamed(s, dv.HSLinkedDevice)
      Catch ex As Exception
      End Try
      Try
        s = "HSVoiceCommand"
        r.AddNamed(s, dv.HSVoiceCommand)
      Catch ex As Exception
      End Try


      ' The finished record is serialized and deserialized once more. A record that cannot make
      ' the round trip returns Nothing, so nothing unreadable is written to the database.
      Try 'this serializes the entire record, and attempts deserialization
        Dim b() As Byte = Nothing
        ' The tag [S] in the message marks a serialize failure, and [D] marks a deserialize
        ' failure, so the monitor log shows which half failed.
        If Not Global_Utils.SerializeObject(r, b) Then
          Global_Utils.WriteMon("Error", "Data for " & Global_Utils.DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved.")
          Return Nothing
        End If
        ' r2 is only a target for the test and is thrown away afterwards.
        Dim r2 As New clsDBStoreV2
        ' The inner Try catches exceptions raised by deserialization so they get the [D] tag. The
        ' outer Catch handles exceptions from the serialize step.
        Try
          If Not Global_Utils.DeSerializeObject(b, r2) Then
            Global_Utils.WriteMon("Error", "Data for " & Global_Utils.DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved.")
            Return Nothing
          End If
        Catch ex As Exception
          Global_Utils.WriteMon("Error", "Data for " & Global_Utils.DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved. Ex=" & ex.Message)
          Return Nothing
        End Try
      Catch ex As Exception
        Global_Utils.WriteMon("Error", "Data for " & Global_Utils.DeviceName(dv) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved. Ex=" & ex.Message)
        Return Nothing
      End Try

      ' The original store r is returned, not the test copy r2, so callers get the same entries
      ' that were added above.
      Return r
    End Function

#End Region

  End Class
End Namespace
