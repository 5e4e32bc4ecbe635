' Builds a 48-hour forecast from weather devices and logs the summary for hour 5.
' GetHourlyForecasts looks up one device per hour by name, under keys 0 to 47. For each hour,
' GetForecastHour gathers the devices associated with that hour device. It fills an HourForecast
' from whichever of them carry a recognised name. Fields with no matching device keep the defaults
' set in HourForecast.
Imports System.Collections.Generic


Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes


Public Class Weathertest

	Public Sub Main(ByVal Parms As Object)

		Dim parts(10) As String
		parts(0) = ""
		If Parms.ToString.Contains("|") Then
			parts = Parms.ToString.Split(Convert.ToChar("|"))
		Else
			parts(0) = Parms.ToString
		End If

		Dim ForcastList As New Dictionary(Of Integer, HourForecast)
		ForcastList = GetHourlyForecasts()
		' Key 5 is present because the dictionary is filled for hours 0 through 47.
		hs.WriteLog("Weathertest", ForcastList(5).Summary)
	End Sub

	Friend Function GetHourlyForecasts() As Dictionary(Of Integer, HourForecast)

		Dim HourlyForecastsDict As New Dictionary(Of Integer, HourForecast)

		' Get the Hour 0 (now)
		Dim ForecastHour As HourForecast
		ForecastHour = GetForecastHour("rnbWeather rnbWeather Hour 0 (Now): Saint Louis")
		HourlyForecastsDict.Add(0, ForecastHour)

		' Loop through all 48 hours forecast
		For i As Integer = 1 To 47

			ForecastHour = GetForecastHour(" rnbWeather rnbWeather Hour " & i.ToString.Trim & ": Saint Louis")
			System.Console.WriteLine(ForecastHour.Hour.ToString())
			HourlyForecastsDict.Add(i, ForecastHour)

		Next


		Return HourlyForecastsDict

	End Function

	''' <summary>
	''' Gets one hour of the 48 hours (usually ONE device per Hour)
	''' </summary>
	''' <param name="DeviceName">The full device name to use to get the hourly forecast from</param>
	''' <returns>An Object of type HourForecast</returns>
	Friend Function GetForecastHour(DeviceName As String) As HourForecast

		Dim SearchDevsList As New List(Of DeviceClass)

		Dim DevRef As Integer = hs.GetDeviceRefByName(DeviceName)
		For Each tmpdev As Integer In DirectCast(hs.GetDeviceByRef(DevRef), DeviceClass).AssociatedDevices(Nothing)
			SearchDevsList.Add(DirectCast(hs.GetDeviceByRef(tmpdev), DeviceClass))
		Next

		Dim ForecastHour As New HourForecast
		Dim DevR As Integer

		For Each associatedDev As DeviceClass In SearchDevsList

			DevR = associatedDev.Ref(hs)
			' Names are trimmed and upper-cased before matching, so "Wind speed " matches; devices
			' with names not listed here are ignored.
			Select Case associatedDev.Name(hs).Trim.ToUpper

				Case "WEATHER SUMMARY"
					ForecastHour.Icon = (hs.DeviceVGP_GetGraphic(DevR, hs.DeviceValueEx(DevR)))
					ForecastHour.Summary = hs.CAPIGetStatus(DevR).Status

				Case "HOUR"
					Dim HourString As String = hs.CAPIGetStatus(DevR).Status
					' Drops the last character of the status before the integer conversion, so
					' "12x" gives 12; an empty status makes Substring throw.
					HourString = HourString.Substring(0, (HourString.Length - 1))
					ForecastHour.Hour = CType(HourString, Integer)
					HourString = HourString

				Case "TEMPERATURE"
					ForecastHour.Temperature = hs.CAPIGetStatus(DevR).Status
				Case "HUMIDITY"
					ForecastHour.Humidity = hs.CAPIGetStatus(DevR).Status
				Case "WIND SPEED"
					ForecastHour.WindSpeed = hs.CAPIGetStatus(DevR).Status
				Case "WIND DIRECTION"
					ForecastHour.WindDirection = hs.CAPIGetStatus(DevR).Status
				Case "CHANCE OF RAIN"
					' Stored as percent text from the numeric value, so 0.5 becomes "50".
					ForecastHour.Rain = (hs.CAPIGetStatus(DevR).Value * 100).ToString

				Case Else

			End Select

		Next

		' DevRef records the hour device itself, not any of its associated devices.
		ForecastHour.DevRef = DevRef

		Return ForecastHour


	End Function

	Friend Class HourForecast
		Public Icon As String = ""
		Public Summary As String = ""
		Public Hour As Integer = 0
		Public Temperature As String = ""
		Public Humidity As String = ""
		Public WindSpeed As String = ""
		Public WindDirection As String = ""
		Public Rain As String = ""
		Public DevRef As Integer = 0
	End Class
End Class
