Class HSResCode
    'Class for getting strings from the embedded resource files

    Private mvarRM As System.Resources.ResourceManager = Nothing
    Private mvarCult As System.Globalization.CultureInfo

    Public Sub New(ByVal Cult As System.Globalization.CultureInfo) 'this should be the culture of the interface calling HSResCode
        If Cult Is Nothing Then
            Throw New Exception("The Culture information MUST be supplied when initializing this class.")
        Else
            mvarCult = Cult
        End If

        Try
            'try to create a resource manager class to allow access to the embedded resources in the HSPI class
            mvarRM = New System.Resources.ResourceManager("Scheduler.Resources", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message, "", 1, "Initializer of " & "HSResCode")
        End Try
    End Sub

    Public Function GS(ByRef TagName As String) As String
        'Function to get the string for a given tag from the resource files
        'If the resource cannot be found, the tag name is returned

        If TagName Is Nothing Then Return ""
        If StringIsNullOrEmpty(TagName) Then Return ""

        Try
            'try to find a resource with this name using cult, ie based on current language
            Return If(mvarRM.GetString(TagName, mvarCult), TagName)

        Catch ex As System.Resources.MissingManifestResourceException
            Return TagName  'return the TagName as the last resort
        Catch ex As Exception
            Return "Error getting resource: " & ex.Message
        End Try
    End Function


End Class
