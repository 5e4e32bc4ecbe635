''' <summary>
''' Takes an event type number and an object array, and returns an Object.
''' </summary>
Public Interface IRemoteReceiver

    Function EventCallBack(ByVal evtype As Integer, ByVal parms() As Object) As Object

End Interface
