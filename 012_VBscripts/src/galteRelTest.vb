' Reads the Value property of device 174 twice, once through CDbl and once by implicit conversion
' on assignment to Double, and logs each result at Info level.
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Friend Class galteRelTest

	Public Sub Main(ByVal Parms As Object)

		Dim v = hs4.GetPropertyByRef(174, HomeSeer.PluginSdk.Devices.EProperty.Value)
		Dim vDbl = CDbl(v)
		Dim sv as string = vDbl.ToString()
		hs4.WriteLog(Logging.ELogType.Info,"Value of 344:" & sv, "ScriptTesting")

		dim ref as Integer = 174 
		dim vv as Double = hs4.GetPropertyByRef(ref, HomeSeer.PluginSdk.Devices.EProperty.Value)
		hs4.WriteLog(Logging.ELogType.Info, "Value of 174:" & vv.ToString, "galteRelTest", "")

	End Sub


End Class
