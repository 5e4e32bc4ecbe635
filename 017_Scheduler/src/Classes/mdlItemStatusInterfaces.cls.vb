Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Namespace Classes
''' <summary>
''' Pairs one status number with a Collection of items, for COM clients.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), ComClass(CustomStatus.ClassId, CustomStatus.InterfaceId, CustomStatus.EventsId)> Public Class CustomStatus
    Inherits System.MarshalByRefObject

    Public Const ClassId As String = "B4EBE171-74FC-439A-9567-7AAB7D87A4EA"
    Public Const InterfaceId As String = "F3FA0708-9635-4A80-BD5E-5BFB161FD486"
    Public Const EventsId As String = "506C955B-C545-469C-88BC-549CEF3C2089"
	
	'local variable(s) to hold property value(s)
	Private mvarstatus As Integer 'local copy
	''' <summary>
	''' Starts as Nothing, because the constructor creates no Collection. The getter returns the
	''' stored instance itself, so changes a caller makes to it are seen here.
	''' </summary>
	Private mvarItemStatus As Collection 'local copy
	
    Public Property ItemStatus() As Collection
        Get
          ItemStatus = mvarItemStatus
        End Get
        Set(ByVal Value As Collection)
          mvarItemStatus = Value
        End Set
    End Property

	Public Property status() As Integer
		Get
			
			'used when retrieving value of a property, on the right
			'side of an assignment.
			'Syntax: Debug.Print X.status
			status = mvarstatus
		End Get
		Set(ByVal Value As Integer)
			
			'used when assigning a value to the property, on the left
			'side of an assignment.
			'Syntax: X.status = 5
			mvarstatus = Value
		End Set
	End Property

    ''' <summary>
    ''' Leaves ItemStatus as Nothing. A caller must assign a Collection before adding to it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
	
End Class
End Namespace
