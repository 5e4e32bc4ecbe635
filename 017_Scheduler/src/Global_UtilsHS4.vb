' Defines the data shapes and shared helpers for the plug-in's device pages. The device and child
' classes hold a root device's names, location, status text, nested features and display-priority
' cards for rendering. The functions class is a sealed holder that cannot be created, so callers
' use only its shared members. Those members build culture date patterns, report the platform and
' the version or update strings, and hold process-wide state such as the session and filter
' dictionaries, search results, checked devices and a cached root-device list. Most helpers catch
' exceptions and return a fallback string instead of throwing.
Imports Scheduler.HSPI_HSTOUCH
Imports Scheduler.Classes
Imports Scheduler.Classes.DataTypes
Imports HomeSeerAPI
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports Scheduler.Classes.Model
Imports System.Linq
Imports HomeSeer.PluginSdk
Partial Module Global_UtilsHS4


#Region "classes"


    ''' <summary>
    ''' Per-device view model: a root device, its children list and its display-priority data.
    ''' </summary>
    Public Class device

        Property ref As Integer
        Property full_name As String = ""
        Property name As String = ""
        Property location As String = ""
        Property location2 As String = ""
        Property status As String = ""
        Property status_short As String = ""
        Property status_image As String = ""
        Property status_suffix As String = ""
        ''' <summary>
        ''' Starts as an empty list, so callers can add features without a null check.
        ''' </summary>
        Property children As New List(Of child)
        Property child_count As Integer
        Property primary_ref As Integer
        Property device_api As HomeSeer.PluginSdk.Devices.Identification.EApiType
        Property device_type As Integer
        Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
        Property device_sub_type As Integer

        Property filter_match_root As Boolean
        Property marked_hidden As Boolean
        Property version As Double

        ''' <summary>
        ''' Assigning Nothing to a Date gives the default value, the earliest representable date,
        ''' not a null.
        ''' </summary>
        Property last_change As Date = Nothing

        ''' <summary>
        ''' Created empty, unlike DisplayPriorityTemp below.
        ''' </summary>
        Property DisplayPriority As New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)

        ''' <summary>
        ''' Has no initializer and stays Nothing until assigned, so readers must check before use.
        ''' </summary>
        Property DisplayPriorityTemp As List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)

        Property DisplayPriorityCount As Integer

    End Class

    Partial Public Class child

        ''' <summary>
        ''' Stays Nothing until a value is assigned.
        ''' </summary>
        Private _vspairs As VSVGPairs.VSPair()
        Private _filter_match_child As Boolean
        Private _marked_hidden As Boolean
        Private _version As Double
        Private _last_change As Date
        Private _display_type As Classes.Model.Devices.PriorityDisplayType
        Private _display_index As Integer

        Property vspairs As VSVGPairs.VSPair()
            Get
                Return _vspairs
            End Get
            Set(value As VSVGPairs.VSPair())
                _vspairs = value
            End Set
        End Property

        Property filter_match_child As Boolean
            Get
                Return _filter_match_child
            End Get
            Set(value As Boolean)
                _filter_match_child = value
            End Set
        End Property

        Property marked_hidden As Boolean
            Get
                Return _marked_hidden
            End Get
            Set(value As Boolean)
                _marked_hidden = value
            End Set
        End Property

        Property version As Double
            Get
                Return _version
            End Get
            Set(value As Double)
                _version = value
            End Set
        End Property

        Property last_change As Date
            Get
                Return _last_change
            End Get
            Set(value As Date)
                _last_change = value
            End Set
        End Property

        Property display_type As Classes.Model.Devices.PriorityDisplayType
            Get
                Return _display_type
            End Get
            Set(value As Classes.Model.Devices.PriorityDisplayType)
                _display_type = value
            End Set
        End Property

        Property display_index As Integer
            Get
                Return _display_index
            End Get
            Set(value As Integer)
                _display_index = value
            End Set
        End Property

    End Class

    Partial Public NotInheritable Class functions

        Private Shared _state As StateObject

        Private Shared _Initialized As Boolean
        Private Shared mvarSearchString As String = ""

        ''' <summary>
        ''' A private constructor together with NotInheritable leaves the shared members as the only
        ''' way to use this class.
        ''' </summary>
        Private Sub New()
        End Sub


#Region "Device and Feature Utilities"

        ''' <summary>
        ''' Reads each DateTimeFormatInfo property whose name ends in "Pattern" and matches its
        ''' lowercased name against format_name, which is not lowercased here, so callers must pass
        ''' lowercase. For example, "shortdatepattern" under en-US yields "M/d/yyyy". With no match
        ''' or any exception the result is "MM/dd/yyyy".
        ''' </summary>
        Public Shared Function system_date_format(format_name As String) As String

            Try

                Dim culture As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

                ' pi is typed Object, so GetValue and name are resolved by late binding.
                For Each pi As Object In culture.GetType.GetProperties.Where(Function(P) P.Name.EndsWith("Pattern"))

                    Dim formatString = TryCast(pi.GetValue(culture), String)

                    If pi.name.ToLower = format_name Then

                        Return formatString

                    End If

                Next


            Catch ex As Exception

            End Try

            Return "MM/dd/yyyy"

        End Function

        ''' <summary>
        ''' Same lookup, but every uppercase M becomes lowercase, so "M/d/yyyy" returns "m/d/yyyy".
        ''' The fallback is still returned with uppercase MM.
        ''' </summary>
        Public Shared Function system_date_format_date_picker(format_name As String) As String

            Try

                Dim culture As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

                For Each pi As Object In culture.GetType.GetProperties.Where(Function(P) P.Name.EndsWith("Pattern"))

                    Dim formatString = TryCast(pi.GetValue(culture), String)

                    If pi.name.ToLower = format_name Then

                        formatString = formatString.Replace("M", "m")

                        Return formatString

                    End If

                Next


            Catch ex As Exception

            End Try

            Return "MM/dd/yyyy"

        End Function

        Public Shared Function format_date_to_string(modifier As String) As String

            Try

                ' Formats the current local time, so "yyyy" gives the four-digit year. An invalid
                ' format string is caught and gives "".
                Return DateTime.Now.ToString(modifier)

            Catch

            End Try

            Return ""


        End Function

        Public Shared Function platform() As String
            ' Only PlatformID.Unix reports "linux"; every other value reports "windows".
            If Environment.OSVersion.Platform = PlatformID.Unix Then Return "linux"
            Return "windows"
        End Function

        Public Shared Function compare_file_version(v1 As String, v2 As String) As Integer
            Return CompareFileVersion(v1, v2)
        End Function

        Public Shared Function hs_version() As String

            ' Has no initial value, so if the version call throws the function returns Nothing.
            Dim _version As String

            Try

                _version = GetAssemblyFileVersion()

            Catch ex As Exception

            End Try

            Return _version

        End Function


        Public Shared Function beta_version_available() As String

            Try

                Dim _version As String = UpdateAvailableBeta

                ' In VB, Nothing = "" is True, so a missing value also becomes "None".
                If _version = "" Then

                    _version = "None"

                End If

                Return _version

            Catch

            End Try

            Return "None"

        End Function

        Public Shared Function release_version_available() As String
            Dim _version As String = ""

            Try

                ' Both empty and Nothing give "None". If an exception is thrown, _version keeps
                ' its initial "".
                If UpdateAvailable = "" Then

                    _version = "None"

                Else

                    _version = UpdateAvailable

                End If


            Catch ex As Exception

            End Try

            Return _version

        End Function

        Public Shared Function release_notes_url() As String

            Try

                ' A failure while reading the property gives "" instead.
                Return ReleaseNotesURL
            Catch
            End Try

            Return ""


        End Function

        Public Shared Function release_notes_url_beta() As String

            Try

                Return ReleaseNotesURLBeta
            Catch
            End Try

            Return ""


        End Function

        ''' <summary>
        ''' Concurrent dictionaries, shared by every caller, that allow access from several request
        ''' threads. Sessions are keyed by integer id and saved filters by name.
        ''' </summary>
        Public Shared SessionsList As New Concurrent.ConcurrentDictionary(Of Integer, SessionItem)
        Public Shared FiltersList As New Concurrent.ConcurrentDictionary(Of String, filterssave)

        Public Shared search_results As New List(Of search_result_item)

        ''' <summary>
        ''' Untyped ArrayList, so items must be cast when read.
        ''' </summary>
        Public Shared checkedDevices As New ArrayList

        Public Shared bulk_all_checked As Boolean

        Private Shared _error_page_message As String


#End Region


        ''' <summary>
        ''' Cached list paired with its creation time, which is stored next to it so the cache's age
        ''' can be measured.
        ''' </summary>
        Private Shared RootDevicesBylocationCache As List(Of Scheduler.Global_UtilsHS4.functions.devicedesc)

        Private Shared RootDevicesBylocationCacheCreatedTime As Date


        Public Shared _video_to_play As String = ""


        Private Shared recordings As List(Of Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc)

        Private Shared EndIndex As Integer

        Public Shared last_updater_download_time As Date

        Private Shared _queries As New Dictionary(Of String, String)

        Private Shared _restore_date_selected As String

        ''' <summary>
        ''' Starts one day before the class is initialized, so the first elapsed-time check against
        ''' it already sees a full day passed.
        ''' </summary>
        Private Shared last_request As Date = Now.AddDays(-1)


    End Class

#End Region

End Module
