'interface to access some of the major homeseer methods for use from (at least initially) the GUI
''' <summary>
''' Occupies the functional interface for HomeSeer to interact with all the things! Methods and
''' properties are documented in the IHSApplication Interface
''' </summary>
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService

    ''' <summary>
    ''' This is a parameterless delegate type, so handlers of events declared with it receive no
    ''' sender and no event data.
    ''' </summary>
    Public Delegate Sub dummyEventHandler()

End Class
