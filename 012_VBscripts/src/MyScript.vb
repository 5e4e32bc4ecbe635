Imports System.Web
Imports HomeSeerAPI

Public Class MyScript

	''' <summary>
	''' Splits the script parameters
	''' </summary>
	''' <param name="Parms">A string with parameters separated by % or a string array
	''' </param>
	Public Sub Main(ByVal Parms As Object)

		' A string without "%" keeps all 16 slots with only parts(0) set. Otherwise the length
		' equals the number of split pieces.
		Dim parts(15) As String

		If Parms.GetType.ToString = "System.String" Then
			' This is the old way of passing a string parameter
			' and may not be needed any longer
			parts(0) = ""
			If Parms.ToString.Contains("%") Then
				' This script splits on "%" rather than the "|" the other scripts use.
				parts = Parms.ToString.Split(Convert.ToChar("%"))
			Else
				parts(0) = Parms.ToString
			End If
		Else
			' A non-string parameter must be a String array, or CType throws InvalidCastException.
			parts = CType(Parms, String())
		End If

	End Sub


End Class
