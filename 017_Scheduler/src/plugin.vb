' Three serializable data holders: a status item's position, size and display options, a user
' page's edit state and locations, and a numeric value paired with a string.
Imports Scheduler.Classes

<Serializable()>
Class savedStatusItem
	Public ref As Integer
	Public saveType As String = ""
	Public level As levels = levels.LEVEL_TOP
	Public top As Int32
	Public left As Int32
	Public width As Integer
	Public height As Integer
	Public location As String = ""
	Public location2 As String = ""
	Public containerContentId As String = ""
	Public showStatusText As Boolean = False
	Public showStatusValue As Boolean = False
	Public showDevice As Boolean = True
	Public showName As Boolean = False
	Public showDeviceImage As Boolean = False
	''' <summary>
	''' Colors are six-digit hex strings without a leading '#'.
	''' </summary>
	Public textColor As String = "000000"
	Public contref As String = ""
	Public imagePath As String = ""
	Public stretchImage As Boolean
	Public sizeWidth As String = ""
	Public sizeHeight As String = ""
	Public color As String = "e5e5e5"
	Public hideTitle As Boolean

	''' <summary>
	''' Version has no backing field, so it is not stored when the object is serialized.
	''' </summary>
	Public ReadOnly Property Version As Double
		Get
			Return 1.0
		End Get
	End Property

End Class

<Serializable()>
Class userPageStatusItem

	Public editMode As Boolean
	Public location1 As String = ""
	Public location2 As String = ""
	Public hideHeader As Boolean
	''' <summary>
	''' A non-null dvdialog serializes only if DeviceClass is itself serializable.
	''' </summary>
	Public dvdialog As DeviceClass

End Class

<Serializable()>
Class deviceStatusItem
	Public dValue As Double
	Public sString As String

	Public Sub New(pvalue As Double, pstring As String)
		dValue = pvalue
		sString = pstring
	End Sub

End Class
