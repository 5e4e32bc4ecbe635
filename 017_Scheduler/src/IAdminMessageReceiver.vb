Public Interface IAdminMessageReceiver
    Sub LogMessage(ByVal msg As String)
    Sub ClearLog()
    Sub ConfigChanged()
    Sub ConfigFileChanged()

    ''' <summary>
    ''' RemoveAllPluginMenus takes only pi_name, so menus added under one plugin name must be
    ''' removable by that name alone.
    ''' </summary>
    Sub AddPluginMenu(ByVal pi_name As String, ByVal mName As String)
    Sub AddPluginMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    Sub RemoveAllPluginMenus(ByVal pi_name As String)

End Interface
