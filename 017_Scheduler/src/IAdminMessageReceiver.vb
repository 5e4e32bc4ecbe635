''' <summary>
''' Declares callbacks a receiver implements for log output, configuration change notices, plugin
''' menu building and INI settings. GetINISetting takes a default value and an optional file name,
''' while SaveINISetting takes its value ByRef as Object.
''' </summary>
Public Interface IAdminMessageReceiver
    Sub LogMessage(ByVal msg As String)
    Sub ClearLog()
    Sub ConfigChanged()
    Sub ConfigFileChanged()

    Sub AddPluginMenu(ByVal pi_name As String, ByVal mName As String)
    Sub AddPluginMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    Sub RemoveAllPluginMenus(ByVal pi_name As String)
    Sub InsertMenuItem(ByVal index As Integer, ByVal pi_name As String, ByVal mName As String, ByVal TagName As String)
    Sub BottomOut()
    Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String
    Sub SaveINISetting(ByVal section As String, ByVal key As String, ByRef Value As Object, Optional ByVal FileName As String = "")

End Interface
