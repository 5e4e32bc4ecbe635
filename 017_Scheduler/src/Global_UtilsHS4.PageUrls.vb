' Maps short, case-insensitive page keys to relative web page paths, some with a tab query string,
' and returns an empty string for any key not listed. Also exposes a shared dictionary through a
' property and reads license text from a resource embedded in the running assembly.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports Scheduler.HSPI_HSTOUCH.FoscamFinder
Imports System.IO

Partial Module Global_UtilsHS4
    Partial Public Class functions
		Public Shared Function gethsurl(page As String) As String
			Try
				' Keys are lowercased before matching, so "Setup_Email" gives
				' "setup.html?tab=email"; a null key throws here and ends at the empty-string
				' return.
				Select Case page.ToLower
					Case "devices"
						Return "devices.html"
					Case "events"
						Return "events.html"
					Case "setup"
						Return "setup.html"
					Case "setup_general"
						Return "setup.html?tab=general"
					Case "setup_users"
						Return "setup.html?tab=users"
					Case "setup_categories"
						Return "setup.html?tab=categories"
					Case "setup_network"
						Return "setup.html?tab=network"
					Case "setup_email"
						Return "setup.html?tab=email"
					Case "setup_cameras"
						Return "setup.html?tab=cameras"
					Case "setup_voice"
						Return "setup.html?tab=voice"
					Case "setup_custom"
						Return "setup.html?tab=custom"
					Case "setup_labs"
						Return "setup.html?tab=labs"
					Case "cameras_live"
						Return "cameras.html"
					Case "cameras_recordings"
						Return "cameras.html?tab=recordings"
					Case "tools_timerscounters"
						Return "timerscounters.html"
					Case "tools_runscript"
						Return "runscript.html"
					Case "tools_energy"
						Return "energy.html"
					Case "tools_log"
						Return "log.html"
					Case "tools_about"
						' Returned without the .html extension, unlike most keys.
						Return "About"
					Case "plugins_add"
						Return "shop.html"
					Case "plugins_installed"
						Return "interfaces"
					' These four keys go to linuxtools with no .html, and the query string picks
					' which panel it shows.
					Case "shutdown"
						Return "linuxtools?show_shutdown_system=yes"
					Case "restart"
						Return "linuxtools?show_restart_system=yes"
					Case "linuxtools"
						Return "linuxtools?show_tools=yes"
					Case "linuxchangepw"
						Return "linuxtools?change_password=yes"
				End Select
			Catch ex As Exception
			End Try
			' Reached for any unmatched key or any exception.
			Return ""
		End Function

		''' <summary>
		''' Get and Set hand the same dictionary reference through unchanged.
		''' </summary>
		Public Shared Property queries As Dictionary(Of String, String)
			Set(value As Dictionary(Of String, String))
				_queries = value
			End Set
			Get
				Return _queries
			End Get
		End Property

		Public Shared Function license_agreement() As String
			Try
				'read the license file

				Dim assem As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
				' The resource name is the assembly name plus ".license.txt", so an assembly named
				' Scheduler looks for "Scheduler.license.txt".
				Dim input As Stream = assem.GetManifestResourceStream(assem.GetName().Name + ".license.txt")

				Dim r As New StreamReader(input)
				Dim lic As String = r.ReadToEnd
				r.Close()

				Return lic
			Catch ex As Exception
			End Try
		End Function

    End Class
End Module
