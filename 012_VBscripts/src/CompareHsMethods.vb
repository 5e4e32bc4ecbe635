' Compares two HomeSeer API interfaces by reflection. It first records a signature string for each
' public method of HomeSeerAPI.IHSApplication. It then walks the public methods of
' HomeSeer.PluginSdk.IHsController and prints both signatures for every name found in both. The
' first dictionary must be complete before the second loop, because matching is a lookup by method
' name alone. Differing parameters therefore show up only in the printed text. A method taking one
' Integer named dvRef and returning String is recorded as "hs= dvRef(Int32)~ R=System.String".
Imports System.Collections.Generic

Imports System.Web
Imports HomeSeerAPI
Imports System.Reflection

Public Class CompareHsMethods

	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If

		Dim HS3Assembly As [Assembly]
		Dim HS3IHSAPIModules As [Module]()
		Dim HS3IHSAPIModule As [Module]
		Dim HS3IHSAPITypes As Type()
		Dim HS3IHSAPIMethods As MethodInfo()
		Dim HS3APIMethods As New Dictionary(Of String, String)
		Dim HS3APIParameters As ParameterInfo()
		Dim HS3APIMParamStr As String

		HS3Assembly = [Assembly].GetAssembly(GetType(HomeSeerAPI.IHSApplication))

		HS3IHSAPIModules = HS3Assembly.GetLoadedModules
		' Only the types of the first loaded module of the assembly are scanned.
		HS3IHSAPIModule = HS3IHSAPIModules(0)
		HS3IHSAPITypes = HS3IHSAPIModule.GetTypes

		For Each tempItem As Type In HS3IHSAPITypes
			HS3IHSAPIMethods = tempItem.GetMethods
			For Each tempMethod As MethodInfo In HS3IHSAPIMethods
				' GetMethods reports each method with the scanned type as its ReflectedType, so
				' this keeps only methods listed on the type whose full name, trimmed and
				' upper-cased, is the IHSApplication interface.
				If tempMethod.IsPublic And (tempMethod.ReflectedType.ToString().Trim.ToUpper = "HOMESEERAPI.IHSAPPLICATION") Then
					HS3APIParameters = tempMethod.GetParameters()
					HS3APIMParamStr = "hs= "
					For Each p As ParameterInfo In HS3APIParameters
						HS3APIMParamStr = HS3APIMParamStr & p.Name & "(" & p.ParameterType.Name & ")~"
					Next
					' Parameter types use the short name (Int32) while the return type uses the
					' full name (System.String).
					HS3APIMParamStr = HS3APIMParamStr & " R=" & tempMethod.ReturnType.ToString()

					HS3APIMethods.Add(tempMethod.Name, HS3APIMParamStr)
				End If
			Next
		Next

		Dim HS4Assembly As [Assembly]
		Dim HS4IHSAPIModules As [Module]()
		Dim HS4IHSAPIModule As [Module]
		Dim HS4IHSAPITypes As Type()
		Dim HS4IHSAPIMethods As MethodInfo()
		Dim HS4APIMethods As New Dictionary(Of String, String)
		Dim HS4APIParameters As ParameterInfo()
		Dim HS4APIMParamStr As String

		HS4Assembly = [Assembly].GetAssembly(GetType(HomeSeer.PluginSdk.IHsController))

		HS4IHSAPIModules = HS4Assembly.GetLoadedModules
		HS4IHSAPIModule = HS4IHSAPIModules(0)
		HS4IHSAPITypes = HS4IHSAPIModule.GetTypes

		For Each tempItem As Type In HS4IHSAPITypes
			HS4IHSAPIMethods = tempItem.GetMethods

			For Each tempMethod As MethodInfo In HS4IHSAPIMethods
				If tempMethod.IsPublic And (tempMethod.ReflectedType.ToString().Trim.ToUpper = "HomeSeer.PluginSdk.IHsController".ToUpper) Then
					HS4APIParameters = tempMethod.GetParameters()
					HS4APIMParamStr = "hs4= "
					For Each p As ParameterInfo In HS4APIParameters
						HS4APIMParamStr = HS4APIMParamStr & p.Name & "(" & p.ParameterType.Name & ")~"
					Next

					HS4APIMParamStr = HS4APIMParamStr & " R=" & tempMethod.ReturnType.ToString()

					' Find all HS4 API methods having the same name as the CYNOREL API methods
					If HS3APIMethods.Keys.Contains(tempMethod.Name) Then
						' Each printed line reads as the method name, then the hs= signature,
						' three spaces, then the hs4= signature.
						Dim str As String = HS3APIMethods.Item(tempMethod.Name)
						str = str & "   " & HS4APIMParamStr
						HS4APIMethods.Add(tempMethod.Name, str)
						Console.WriteLine(tempMethod.Name & "= " & str)
					Else
						' An HS4-only name goes into the CYNOREL dictionary, so a later HS4 method
						' with the same name is matched against this entry.
						HS3APIMethods.Add(tempMethod.Name, HS4APIMParamStr)

					End If

				End If

			Next

		Next

	End Sub

End Class
