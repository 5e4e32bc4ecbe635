' Creates the page builder by handing its page name to the inherited base-class constructor.
Partial Friend Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

End Class
