Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The control API types: a control that can be sent to a device (CAPIControl), what a device
    ''' shows as its status (CAPIStatus) and what a control request returned (CAPIControlResponse).
    ''' A class, so that files and scripts can import it (Imports HomeSeerAPI.CAPI).
    ''' </summary>
    Partial Public Class CAPI

        ''' <summary>
        ''' The result of IHSApplication.CAPIControlHandler.
        ''' </summary>
        <Serializable()>
        Public Enum CAPIControlResponse
            Indeterminate = 0
            All_Success = 1
            Some_Failed = 2
            All_Failed = 3
        End Enum

        ''' <summary>
        ''' One control of a device: a button, a value list, a text box, a range of values ... It is
        ''' passed back to IHSApplication.CAPIControlHandler to carry the control out. Label,
        ''' ControlType and ControlValue are kept in the Friend fields mvarControlLabel,
        ''' mvarControlType and mvarControlValue, so that code of the core can fill them directly.
        ''' It inherits Enums only so that CAPIControl.CAPIControlType (the name under which the
        ''' core's older control class kept its control types) is the same enum as
        ''' Enums.CAPIControlType.
        ''' </summary>
        <Serializable()>
        Public Class CAPIControl
            Inherits Enums

            ''' <summary>
            ''' The range of values a range control covers, and how a value of it is shown
            ''' (prefix, value, suffix, decimals).
            ''' </summary>
            <Serializable()>
            Public Class clsValueRange
                Public RangeStart As Double
                Public RangeEnd As Double
                Public RangeStatusPrefix As String = ""
                Public RangeStatusSuffix As String = ""
                Public RangeStatusDecimals As Integer
                ''' <summary>
                ''' The step between the values offered for the range; 0 or less means 1.
                ''' </summary>
                Public RangeStatusDivisor As Double
            End Class

            Friend mvarControlLabel As String = ""
            Friend mvarControlType As Enums.CAPIControlType = Enums.CAPIControlType.Not_Specified
            Friend mvarControlValue As Double
            Friend mvarControlData As Object

            ''' <summary>
            ''' The device the control belongs to.
            ''' </summary>
            Public Ref As Integer
            ''' <summary>
            ''' The position of the control in the device's list of controls.
            ''' </summary>
            Public CCIndex As Integer
            Public ControlUse As ePairControlUse = ePairControlUse.Not_Specified
            Public Range As clsValueRange
            Public ControlLoc_Row As Integer
            Public ControlLoc_Column As Integer
            Public ControlLoc_ColumnSpan As Integer
            ''' <summary>
            ''' The text a text box control sends.
            ''' </summary>
            Public ControlString As String = ""
            ''' <summary>
            ''' The texts a list control offers.
            ''' </summary>
            Public ControlStringList As String()
            Public ControlButtonType As Enums.CAPIControlButtonImage = Enums.CAPIControlButtonImage.Not_Specified
            ''' <summary>
            ''' The image of a button whose ControlButtonType is Use_Custom.
            ''' </summary>
            Public ControlButtonCustom As String = ""

            Public Property Label() As String
                Get
                    Return mvarControlLabel
                End Get
                Set(value As String)
                    mvarControlLabel = value
                End Set
            End Property

            Public Property ControlType() As Enums.CAPIControlType
                Get
                    Return mvarControlType
                End Get
                Set(value As Enums.CAPIControlType)
                    mvarControlType = value
                End Set
            End Property

            Public Property ControlValue() As Double
                Get
                    Return mvarControlValue
                End Get
                Set(value As Double)
                    mvarControlValue = value
                End Set
            End Property

            ''' <summary>
            ''' Any further data the owner of the control keeps with it.
            ''' </summary>
            Public Property ControlData() As Object
                Get
                    Return mvarControlData
                End Get
                Set(value As Object)
                    mvarControlData = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' What a device shows as its status.
        ''' </summary>
        <Serializable()>
        Public Class CAPIStatus
            Public Status As String = ""
            Public Value As Double
            ''' <summary>
            ''' The status as HTML (it may hold an image tag); empty when there is none.
            ''' </summary>
            Public StatusHTML As String = ""
            Public ImageFile As String = ""
            ''' <summary>
            ''' A CSS class name for the status box.
            ''' </summary>
            Public ClassName As String = ""
        End Class

    End Class

    Partial Public Class Enums

        ''' <summary>
        ''' Which image a button control shows.
        ''' </summary>
        <Serializable()>
        Public Enum CAPIControlButtonImage
            Not_Specified = 0
            Use_Status_Value = 1
            Use_Custom = 2
        End Enum

    End Class

End Namespace
