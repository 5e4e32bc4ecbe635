' Builds the device utility page: on construction it copies three display flags from the HomeSeer
' settings into shared globals, then restores any saved user sort.
Imports Scheduler.clsSelector
Imports Scriban
Imports System.Collections.Generic
Imports HomeSeerAPI

<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    Dim VD_temp As clsViewSortStateData = Nothing

    Public Const PAGE_NAME As String = "deviceutility"
    Dim checkedDevices As ArrayList = New ArrayList()
    Dim PostBusy As Boolean
    Dim backto As String = "devices.html"

    Dim pollDeviceCollection As Queue = New Queue()
    Dim pollBusy As Boolean
    Private UserSort As Hashtable = New Hashtable
    Private UserSortFileLockObj As Object = New Object()
    ''' <summary>
    ''' Shared, so every instance of this builder sees the same counter value.
    ''' </summary>
    Public Shared iUnique As Integer
    Dim idindex As Integer
    Dim rowindex As Integer

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)

        ' A missing setting falls back to the given default string, and CBool throws on text that
        ' is not a Boolean.
        Global_Vars.groupPhysical = CBool(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "groupPhysical", "True"))

        ' Only this flag is trimmed, so spaces around its stored value still convert.
        Global_Vars.gHideDevices = CBool(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gHideDevices", "False").Trim())

        Global_Vars.gWideScreen = CBool(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gWideScreen", "False"))

        ' restore user sort if there is one
        RestoreUserSort()

    End Sub

End Class
