Option Strict Off
Option Explicit On 

''' <summary>
''' Hidden form that passes IR-learning, plug-in menu and plug-in configuration requests on to
''' device drivers.
''' </summary>
Public Class DisplayForm
	
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
	End Sub 'New
	
	''' <summary>
	''' IR driver errors are swallowed; with no IRobj set the request does nothing.
	''' </summary>
	Sub LearnIR(ByVal irloc As Integer)
		
		If Not IRobj Is Nothing Then
			Try
				IRobj.LearnIR(irloc)
			Catch ex As Exception
				'nothing I can do
			End Try
		End If
	End Sub
	
	Sub SelectMenu(ByVal piname As String, ByVal menu_name As String)
		
		Try
			' A failure is logged with both names and is not passed back to the caller.
			gHSPI.SelectMenu(piname, menu_name)
		Catch ex As Exception
			Global_Utils.WriteMon("Error", "Failed to display menu name: " & menu_name & " for plug-in: " & piname, "")
		End Try
		
	End Sub
	
	Sub PIConfigIO(ByVal piobj As Object)
		
        'access the plug-in object, call it's config io instruction
        'piobj is the pointer to the  interface driver for this plug-in
		
        On Error Resume Next
		' With Option Strict Off, name and ConfigIO are bound at run time; any error, even a
		' missing member, is skipped by On Error Resume Next.
		If piobj Is Nothing Then Exit Sub
        WriteMon("ConfigIO", "Calling ConfigIO for " & piobj.name, "")
		piobj.ConfigIO()
	End Sub
	
	Sub PIConfigIR(ByVal piobj As Object)
		
        'access the plug-in object, call config IR to re-read IR receiver command
        'piobj is the pointer to the  interface driver for this plug-in
        On Error Resume Next
		If piobj Is Nothing Then Exit Sub
		piobj.ConfigIR()
	End Sub
	
	Sub PIConfigX10(ByVal piobj As Object)
		
        'access the plug-in object, call it's Config X10 instruction
        'piobj is the pointer to the  interface driver for this plug-in
		
        On Error Resume Next
		If piobj Is Nothing Then Exit Sub
		piobj.ConfigX10()
	End Sub
	
End Class
