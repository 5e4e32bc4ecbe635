' Helpers that page templates call: most take a device reference as a string, look the device up
' with GetDeviceByRef and return display text, a "checked" flag, a number or a list, falling back
' to an empty or default value when parsing or lookup throws. includefile ties them together: it
' reads a file from the html folder and renders it with Scriban after importing the shared members
' of functions into the template's globals, so included templates can call these same helpers by
' name. Init loads saved filters per user from JSON before pages use FiltersList. sort_vspairs and
' sort_vspairs_controls put a device's value pairs or status controls in value order for
' index-based lookups such as get_pair_string.
Option Strict Off
Option Explicit On

Imports System.Collections.Concurrent
Imports System.IO
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.VSVGPairs
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.Classes.Model.Devices
Imports Scheduler.Util.Devices.Controls
Imports Scriban
Imports Scriban.Runtime

Partial Module Global_UtilsHS4
  Partial Public NotInheritable Class functions

    ''' <summary>
    ''' Converts the device's legacy type to the SDK TypeInfo and picks the subtype enum from the
    ''' type code, so type 16 with subtype 3 becomes something like "Api: &lt;ApiType&gt; SubType:
    ''' &lt;name of 3 in EThermostatStatusFeatureSubType&gt;".
    ''' </summary>
    Public Shared Function device_type_formatted(ByVal ref As String) As String
      Try


        Dim devicetypenew As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(GetDeviceByRef(CInt(ref)).HSDeviceType)
        Dim type As Integer = devicetypenew.Type
        Dim hstype As HomeSeer.PluginSdk.Devices.Identification.EDeviceApi = devicetypenew.ApiType
        Dim subtype As Integer = devicetypenew.SubType
        Dim devicestring As String = ""

        ' The type codes are tested before the ApiType, so a type-16 device never reaches the 512
        ' branch; when nothing matches, devicestring stays empty and only "Api: <ApiType> " is
        ' returned.
        If type = 16 Then
          Dim substring As HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType = subtype
          devicestring = "SubType: " & substring.ToString()
        ElseIf type = 17 Then
          Dim substring As HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType = subtype
          devicestring = "SubType: " & substring.ToString()
        ElseIf type = 32 Then
          Dim substring As HomeSeer.PluginSdk.Devices.Identification.EMediaFeatureSubType = subtype
          devicestring = "SubType: " & substring.ToString()
        ElseIf type = 256 Then
          Dim substring As HomeSeer.PluginSdk.Devices.Identification.EEnergyFeatureSubType = subtype
          devicestring = "SubType: " & substring.ToString()
        ElseIf CInt(hstype) = 512 Then
          Dim maintypestring As HomeSeer.PluginSdk.Devices.Identification.EDeviceType = type
          devicestring = "Type: " & maintypestring.ToString
          Dim substring As Integer = subtype
          devicestring = devicestring & " SubType: " & substring.ToString()
        End If

        Return "Api: " & hstype.ToString() & " " & devicestring

      Catch ex As Exception

      End Try
    End Function

    ''' <summary>
    ''' Only the enum names "Child" and "Parent_Root" are relabelled; other relationship names pass
    ''' through as they are, and any failure such as a non-numeric ref gives "Unknown".
    ''' </summary>
    Public Shared Function device_relationship_formatted(ByVal ref As String) As String
      Try
        Dim rtn As String = GetDeviceByRef(CInt(ref)).HSRelationship.ToString()
        If rtn = "Child" Then rtn = "Feature (Child)"
        If rtn = "Parent_Root" Then rtn = "Device (Root)"
        Return rtn
      Catch ex As Exception
        Return "Unknown"
      End Try
    End Function

    ''' <summary>
    ''' Builds a comma-separated "Name (ref)" list of associated devices. Refs below 1 are skipped,
    ''' and a missing device or one with no associations gives an empty string.
    ''' </summary>
    Public Shared Function device_associated_devices_formatted(ByVal ref As String) As String
      Try
        Dim dc As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
        If dc?.HSAssociatedDevices_Count > 0 Then
          Dim assoc_devices As String = ""
          For Each adev As Integer In dc.HSAssociatedDevices
            If adev >= 1 Then
              ' Only the first entry is written without a leading ", ", so the result never starts
              ' with a separator.
              If String.IsNullOrEmpty(assoc_devices.Trim) Then
                assoc_devices = DeviceName(adev) & " (" & adev.ToString & ")"
              Else
                assoc_devices &= ", " & DeviceName(adev) & " (" & adev.ToString & ")"
              End If
            End If
          Next
          Return assoc_devices
        End If

      Catch ex As Exception

      End Try
      Return ""
    End Function

    ''' <summary>
    ''' Returns the shared dictionary itself, so a caller that changes it changes
    ''' gRegDeviceIncLinks.
    ''' </summary>
    Public Shared Function device_inc_pages() As Dictionary(Of String, WebPageDesc)
      Return gRegDeviceIncLinks
    End Function

    ''' <summary>
    ''' Returns the HTML attribute word "checked" when the ref is in checkedDevices; a non-numeric
    ''' ref gives "".
    ''' </summary>
    Public Shared Function bulk_device_checked(ByVal sref As String) As String
      Try
        Dim tempint As Integer = Convert.ToInt32(sref)
        If checkedDevices.Contains(tempint) Then
          Return "checked"
        End If
      Catch ex As Exception

      End Try
      Return ""
    End Function

    ''' <summary>
    ''' Initialized is set first, so it is True even when the filter file is missing or fails to
    ''' load.
    ''' </summary>
    Public Shared Sub Init()
      Initialized = True

      Try
        Dim filepath As String = FixPath(gExePath & "\Data\filters_save.json")
        If System.IO.File.Exists(filepath) Then
          Dim txt As String = System.IO.File.ReadAllText(filepath)
          If Not StringIsNullOrEmpty(txt) Then
            ' TypeNameHandling.Auto lets the serializer read type names written into the JSON for
            ' members whose declared type differs from the stored object.
            Dim settings As New JsonSerializerSettings With {
              .TypeNameHandling = TypeNameHandling.Auto
            }
            Dim tempfilterdict As ConcurrentDictionary(Of String, filterssave) = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, filterssave))(txt, settings)
            ' A null result leaves the existing FiltersList in place and is only logged.
            If tempfilterdict IsNot Nothing Then
              FiltersList = tempfilterdict
            Else
              WriteMon(ELogType.Debug, "HomeSeer", "Deserializing content of filters_save.json returned null")
            End If
          End If
        End If
      Catch ex As Exception
        WriteMon(ELogType.Error, "HomeSeer", $"Exception while loading filters from filters_save.json - message : {ex.Message}")
      End Try

      Try
        ' Guarantees an entry for the current user whether or not the file loaded; TryAdd does not
        ' overwrite an entry already present.
        If Not FiltersList.ContainsKey(user) Then
          Dim newfilters As New functions.filterssave
          newfilters.user = user
          FiltersList.TryAdd(user, newfilters)
        End If
      Catch ex As Exception

      End Try

    End Sub

    ''' <summary>
    ''' Copies the category array into a list; a null array, a bad ref or an exception all give an
    ''' empty list.
    ''' </summary>
    Public Shared Function categories(ByVal ref As String) As List(Of String)
      Dim mystring As New List(Of String)
      Try
        Dim ret As String() = gCategories.GetCategoriesForDevice(Convert.ToInt32(ref))
        If ret Is Nothing Then Return mystring
        For Each instring As String In ret
          mystring.Add(instring)
        Next

        Return mystring
      Catch ex As Exception

      End Try
      Return mystring
    End Function

    ''' <summary>
    ''' Same copying as categories but for every known category, with an empty list on null or
    ''' error.
    ''' </summary>
    Public Shared Function allcategories() As List(Of String)
      Dim mystring As New List(Of String)
      Try
        Dim ret As String() = gCategories.GetAllCategories()
        If ret Is Nothing Then Return mystring
        For Each instring As String In ret
          mystring.Add(instring)
        Next

        Return mystring
      Catch ex As Exception

      End Try
      Return mystring
    End Function

    ''' <summary>
    ''' Returns the DisplayType of the first associated device whose DisplayIndex equals index. If
    ''' an associated ref does not resolve, reading its DisplayIndex throws and the catch falls
    ''' through to DISPLAY_NORMAL, as it does when nothing matches.
    ''' </summary>
    Public Shared Function device_display_priority_by_index(ByVal ref As String, ByVal index As Integer) As PriorityDisplayType
      Try
        Dim tempdevice As DeviceClass = GetDeviceByRef(CInt(ref))
        If tempdevice IsNot Nothing AndAlso tempdevice.HSAssociatedDevices IsNot Nothing AndAlso tempdevice.HSAssociatedDevices.Count > 0 Then
          For Each sdevice As Integer In tempdevice.HSAssociatedDevices
            Dim tempasssocdevice As DeviceClass = GetDeviceByRef(sdevice)
            If tempasssocdevice.DisplayIndex = index Then
              Return tempasssocdevice.DisplayType
            End If
          Next
        End If
      Catch ex As Exception

      End Try
      Return PriorityDisplayType.DISPLAY_NORMAL
    End Function
    ''' <summary>
    ''' Matches associated devices by HSRef against featureref converted with CDbl, so "12" and
    ''' "12.0" both match ref 12; no match or any error gives DISPLAY_NORMAL.
    ''' </summary>
    Public Shared Function device_display_priority_by_feature(ByVal ref As String, ByVal featureref As String) As PriorityDisplayType
      Try
        Dim tempdevice As DeviceClass = GetDeviceByRef(CInt(ref))
        If tempdevice IsNot Nothing AndAlso tempdevice.HSAssociatedDevices IsNot Nothing AndAlso tempdevice.HSAssociatedDevices.Count > 0 Then
          For Each sdevice As Integer In tempdevice.HSAssociatedDevices
            Dim tempasssocdevice As DeviceClass = GetDeviceByRef(sdevice)
            If tempasssocdevice.HSRef = CDbl(featureref) Then
              Return tempasssocdevice.DisplayType
            End If
          Next
        End If
      Catch ex As Exception

      End Try
      Return PriorityDisplayType.DISPLAY_NORMAL
    End Function

    ''' <summary>
    ''' A missing device and a device whose value is 0 both return 0, so callers cannot tell them
    ''' apart from the result.
    ''' </summary>
    Public Shared Function device_value(ByVal ref As String) As Double
      Try
        Dim tempdevice As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
        If tempdevice IsNot Nothing Then
          Return tempdevice.HSdevValue
        End If
      Catch ex As Exception
        Console.WriteLine("Error in device_value: " & ex.Message)
      End Try
      Return 0
    End Function

    ''' <summary>
    ''' Non-numeric refs throw in Convert.ToInt32 and are reported as not existing.
    ''' </summary>
    Public Shared Function device_exists(ByVal ref As String) As Boolean
      Try

        If DeviceExists(Convert.ToInt32(ref)) Then Return True
      Catch ex As Exception

      End Try
      Return False
    End Function

    ''' <summary>
    ''' bit is parsed as an unsigned 32-bit mask and passed to MISC_Check; "checked" marks a set
    ''' flag for a checkbox, and a missing device or bad input gives "".
    ''' </summary>
    Public Shared Function device_misc(ByVal ref As String, bit As String) As String
      Try
        Dim tempclass As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
        If tempclass IsNot Nothing Then
          Dim lbit As UInt32 = Convert.ToUInt32(bit)
          If tempclass.MISC_Check(Nothing, lbit) Then Return "checked"
          Return ""
        End If
      Catch ex As Exception
        WriteMon(ELogType.Error, "HomeSeer", $"Error in device_misc ref={ref} bit={bit}: {ex.Message}")
      End Try
      Return ""
    End Function

    ''' <summary>
    ''' Reads the named property by name through CallByNameLocal in Get mode; errors, for example an
    ''' unknown property name, are logged and give "".
    ''' </summary>
    Public Shared Function device_prop(ByVal ref As String, ByVal prop_name As String) As String
      Try
        Dim tempclass As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
        If tempclass IsNot Nothing Then
          Return CallByNameLocal(tempclass, tempclass.GetType, prop_name, CallType.Get, Nothing)
        End If
      Catch ex As Exception
        WriteMon(ELogType.Error, "HomeSeer", $"Error in device_prop ref={ref} prop_name={prop_name}: {ex.Message}")
      End Try
      Return ""
    End Function

    ''' <summary>
    ''' With no device the function ends without a Return and yields 0, the default for Double.
    ''' </summary>
    Public Shared Function device_version(ByVal ref As String) As Double
      Try
        Dim tempclass As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
        If tempclass IsNot Nothing Then
          Return tempclass.Version
        End If
      Catch ex As Exception

      End Try
    End Function

    ''' <summary>
    ''' include_root is passed straight to DeviceName; a missing device or bad ref gives "".
    ''' </summary>
    Public Shared Function device_name_full(ByVal sref As String, Optional include_root As Boolean = False) As String
      Try
        Dim tempclass As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))
        If tempclass IsNot Nothing Then
          Return DeviceName(tempclass, include_root)
        End If
      Catch ex As Exception

      End Try
      Return ""
    End Function

    ''' <summary>
    ''' The match is case-sensitive, and a null user_agent throws inside the Try and gives False.
    ''' </summary>
    Public Shared Function on_hsmobile() As Boolean
      Try
        If user_agent.Contains("homeseermobile") Then Return True
      Catch ex As Exception
      End Try
      Return False
    End Function

    Public Shared Property error_page_message As String
      Get
        Return _error_page_message
      End Get
      Set(value As String)
        _error_page_message = value
      End Set
    End Property

    ''' <summary>
    ''' Or evaluates all three Contains calls; any one match, such as "iPhone", returns True.
    ''' </summary>
    Public Shared Function is_mobile_browser() As Boolean
      Try
        If user_agent.Contains("Android") Or user_agent.Contains("iPhone") Or user_agent.Contains("Mobile") Then Return True
      Catch ex As Exception
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Any exception from hsiface, such as a missing interface, counts as not licensed.
    ''' </summary>
    Public Shared Function hs_licensed() As Boolean
      Try
        If hsiface.IsLicensed Then Return True
      Catch ex As Exception
      End Try
      Return False
    End Function


    ''' <summary>
    ''' header.html and navbar.html are left out inside the HomeSeer mobile app, and navbar.html
    ''' also while registration is in Trial mode; every other file is always read and rendered.
    ''' </summary>
    Public Shared Function includefile(ByVal sfile As String) As String
      Try

        If sfile = "header.html" Or sfile = "navbar.html" Then
          Try
            If on_hsmobile() Then Return "" 'No header/navbar in Mobile app
          Catch ex As Exception
          End Try
          If sfile = "navbar.html" And clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = REGISTRATION_MODES.Trial Then
            Return ""
          End If
        End If
        ' Files are read relative to gExePath\html, with FixPath adjusting the separators for the
        ' platform.
        Dim html = File.ReadAllText(FixPath(gExePath & "\html\" & sfile))

        Dim scriptObj = New ScriptObject()
        ' Importing the functions type exposes its shared members to the template, which is how
        ' included templates reach helpers like device_prop or get_pair_string.
        scriptObj.Import(GetType(functions))

        Dim templateCtx = New TemplateContext()
        templateCtx.PushGlobal(scriptObj)

        Dim parsedTemplate As Template = Scriban.Template.Parse(html)
        ' Only the first parse message is logged; rendering is still attempted after parse errors.
        If parsedTemplate.HasErrors Then
          WriteMon("Error", "Template include parse error: " & parsedTemplate.Messages.Item(0).Message)
        End If
        If templateCtx IsNot Nothing Then
          html = parsedTemplate.Render(templateCtx)
        End If
        Return html

      Catch ex As Exception
        ' Any read, parse or render failure is written to the console and the include becomes "".
        Console.WriteLine("Error including file " & sfile & ":" & ex.Message)
      End Try
      Return ""
    End Function

    ''' <summary>
    ''' Renders the file only inside the mobile app; elsewhere it gives "".
    ''' </summary>
    Public Shared Function includefile_if_hsmobile(ByVal sfile As String) As String
      Try
        If on_hsmobile() Then
          Return includefile(sfile)
        Else : Return ""
        End If
      Catch ex As Exception

      End Try
    End Function

    ''' <summary>
    ''' The reverse of includefile_if_hsmobile: renders only outside the mobile app.
    ''' </summary>
    Public Shared Function includefile_not_hsmobile(ByVal sfile As String) As String
      Try
        If Not on_hsmobile() Then
          Return includefile(sfile)
        Else : Return ""
        End If
      Catch ex As Exception

      End Try
    End Function

    Public Shared Function page_logo() As String
      Return "/images/HomeSeer/ui/logo.png"
    End Function

    ''' <summary>
    ''' Uses the server's current culture and local time for the format.
    ''' </summary>
    Public Shared Function date_time() As String
      Return Date.Now.ToString
    End Function

    ''' <summary>
    ''' index addresses the value-sorted pair list from sort_vspairs, not the device's stored order;
    ''' an index out of range or a missing device gives "".
    ''' </summary>
    Public Shared Function get_pair_string(ByVal ref As String, ByVal index As Integer) As String
      Try
        Dim tempint As Integer = Convert.ToInt32(ref)
        Dim tempclass As DeviceClass = GetDeviceByRef(tempint)
        If tempclass IsNot Nothing Then
          Dim mypair As VSPair = sort_vspairs(tempint).Item(index)
          Return mypair.GetPairString(mypair.Value, tempclass.HSScaleText, tempclass.HSAdditionalDisplayData)
        End If
      Catch ex As Exception

      End Try
      Return ""
    End Function
    ''' <summary>
    ''' Each pair gets a unique string key of its value, or range end for ranges, plus a suffix; the
    ''' keys are sorted with NumericComparerLocal and the pairs are emitted in key order.
    ''' </summary>
    Private Shared Function sort_vspairs(ByVal ref As Integer) As List(Of VSPair)
      Try
        Dim pairs As VSPair() = GetDeviceByRef(ref)?.VSPairs.GetAllPairs()

        If pairs Is Nothing OrElse pairs.Count = 0 Then
          Return New List(Of VSPair)
        End If
        Dim mylist As List(Of VSPair) = New List(Of VSPair)
        Dim sortedlist As New Dictionary(Of String, clsSort)
        Dim count As Integer
        For Each tempvspair As VSPair In pairs
          Dim algtemp As New clsSort
          Dim equalstring As String = ""
          algtemp.index = count
          algtemp.vsp = tempvspair
          ' Suffix example: three single pairs with value 5 get keys "5_B", "5_BB" and "5_BBBB",
          ' because the suffix doubles on each collision; a range ending at 10 gets "10_BR".
          equalstring = "B"
          If (tempvspair.PairType = VSVGPairType.Range) Then
            ' The loop doubles the suffix until the key is free, so pairs with equal values are
            ' kept rather than dropped.
            While sortedlist.ContainsKey(tempvspair.RangeEnd.ToString & "_" & equalstring & "R")
              equalstring &= equalstring
            End While
            Try
              sortedlist.Add(tempvspair.RangeEnd.ToString & "_" & equalstring & "R", algtemp)
            Catch ex As Exception
              Console.WriteLine("Error in sort_vspairs adding pair:  Pair value " & tempvspair.Value.ToString & " :" & ex.Message)
            End Try
          Else
            While sortedlist.ContainsKey(tempvspair.Value.ToString & "_" & equalstring)
              equalstring &= equalstring
            End While
            Try
              sortedlist.Add(tempvspair.Value.ToString & "_" & equalstring, algtemp)
            Catch ex As Exception
              Console.WriteLine("Error in sort_vspairs adding pair:  Pair value " & tempvspair.Value.ToString & " :" & ex.Message)
            End Try
          End If
          count += 1
        Next

        ' Sorting the keys orders the pairs; the Dictionary's own enumeration order is not used
        ' for this.
        Dim keys As List(Of String) = sortedlist.Keys.ToList()
        Dim nc As New NumericComparerLocal
        keys.Sort(nc)
        For Each key As String In keys
          Dim algtemp As clsSort = sortedlist.Item(key)
          count = algtemp.index
          mylist.Add(algtemp.vsp)
        Next

        Return mylist
      Catch ex As Exception
        Console.WriteLine("Error in sort_vspairs: " & ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Same keying and sorting as sort_vspairs, but ranges are keyed by TargetRange.Min with no "R"
    ''' suffix, so a range starting at 5 and a single value 5 share the "5_" prefix and are told
    ''' apart only by suffix length.
    ''' </summary>
    Private Shared Function sort_vspairs_controls(ByVal ref As Integer) As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
      Try
        Dim pairs As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl) = GetDeviceByRef(ref)?.GetStatusControlCollection()

        If pairs Is Nothing OrElse pairs.Count = 0 Then
          Return New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
        End If

        Dim mylist As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl) = New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
        Dim sortedlist As New Dictionary(Of String, clsSort)
        Dim count As Integer
        For Each tempsc As HomeSeer.PluginSdk.Devices.Controls.StatusControl In pairs
          Dim algtemp As New clsSort
          Dim equalstring As String = ""
          algtemp.index = count
          algtemp.sc = tempsc
          equalstring = "B"

          If (tempsc.IsRange) Then
            ' Doubling the suffix keeps duplicate keys from reaching Add; any exception still ends
            ' in the empty list returned below.
            While sortedlist.ContainsKey(tempsc.TargetRange.Min.ToString & "_" & equalstring)
              equalstring &= equalstring
            End While
            sortedlist.Add(tempsc.TargetRange.Min.ToString & "_" & equalstring, algtemp)
          Else
            While sortedlist.ContainsKey(tempsc.TargetValue.ToString & "_" & equalstring)
              equalstring &= equalstring
            End While
            sortedlist.Add(tempsc.TargetValue.ToString & "_" & equalstring, algtemp)
          End If
          count += 1
        Next

        Dim keys As List(Of String) = sortedlist.Keys.ToList()
        Dim nc As New NumericComparerLocal
        keys.Sort(nc)
        For Each key As String In keys
          Dim algtemp As clsSort = sortedlist.Item(key)
          count = algtemp.index
          mylist.Add(algtemp.sc)
        Next

        Return mylist
      Catch ex As Exception
      End Try
      Return New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
    End Function
  End Class


End Module
