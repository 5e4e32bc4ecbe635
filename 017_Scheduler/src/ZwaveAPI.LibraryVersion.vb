' Translates the library version strings that Z-Wave devices report into a two-part ZDK version
' (version number and patch number), turns that pair into display text, and decides whether a
' library string is recent enough for security use. Translate_ZW_Lib_Num holds the fixed lookup
' table. Translate_ZW_Lib formats its two-element result. Translate_ZW_Lib_For_Security uses the
' same lookup and, when the string is not in the table, falls back to reading the string itself as
' a number.
#Region "Imports"
Imports System
Imports System.Web.HttpUtility
Imports HS2Util
Imports X10
#End Region

Imports Scheduler.clsJSONDevice
Imports System.Drawing.Drawing2D
Imports STRSUP

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject
#Region "Device Routines"
    ''' <summary>
    ''' Looks up a library string in a fixed table and returns a two-element array, with the ZDK
    ''' version at index 0 and the patch number at index 1. Empty or unlisted input gives {0, 0},
    ''' which callers treat as unrecognised.
    ''' </summary>
    Shared Function Translate_ZW_Lib_Num(ByVal LibIn As String) As Single()

        ' Dim ArrOut(1) creates two elements that both start at 0, so the early return for empty
        ' input already yields {0, 0}.
        Dim ArrOut(1) As Single

        If String.IsNullOrEmpty(LibIn) = True Then
            Return ArrOut
        End If

        Dim LIbOut As String = LibIn.Trim
        LIbOut = Replace(LIbOut, "Z-Wave", "")
        Dim LibTemp As String
        LibTemp = LIbOut.Trim
        ' Pads single-digit fractions so they match the two-decimal case labels; for example,
        ' "2.6" becomes "2.06", which maps to 4.21.
        If LibTemp = "2.6" Then LIbOut = "2.06"
        If LibTemp = "2.9" Then LIbOut = "2.09"
        ' Trims again because removing "Z-Wave" from "Z-Wave 3.35" leaves " 3.35" in LIbOut, and
        ' the padding lines do not change that value.
        LibTemp = LIbOut.Trim

        ' Matching is by exact string, so "3.1" or "3.350" fall through to Case Else. For example,
        ' "3.33" gives {6.01, 2}.
        Select Case LibTemp
            Case "3.35"
                ArrOut(0) = 6.1
                ArrOut(1) = 0
            Case "3.45"
                ArrOut(0) = 6.11
                ArrOut(1) = 0
            Case "3.41"
                ArrOut(0) = 6.02
                ArrOut(1) = 0
            Case "3.33"
                ArrOut(0) = 6.01
                ArrOut(1) = 2
            Case "3.10"
                ArrOut(0) = 6.01
                ArrOut(1) = 0
            Case "3.07"
                ArrOut(0) = 6 : ArrOut(1) = 5
            Case "3.06"
                ArrOut(0) = 6 : ArrOut(1) = 4
            Case "3.04"
                ArrOut(0) = 6 : ArrOut(1) = 3
            Case "3.03"
                ArrOut(0) = 6 : ArrOut(1) = 2
            Case "3.42"
                ArrOut(0) = 4.54 : ArrOut(1) = 1
            Case "3.40"
                ArrOut(0) = 4.54 : ArrOut(1) = 0
            Case "3.36"
                ArrOut(0) = 4.53 : ArrOut(1) = 1
            Case "3.34"
                ArrOut(0) = 4.53 : ArrOut(1) = 0
            Case "3.20"
                ArrOut(0) = 4.52 : ArrOut(1) = 0
            Case "3.22"
                ArrOut(0) = 4.52 : ArrOut(1) = 1
            Case "2.97"
                ArrOut(0) = 4.51 : ArrOut(1) = 0
            Case "2.74"
                ArrOut(0) = 4.5 : ArrOut(1) = 0
            Case "3.28"
                ArrOut(0) = 5.03 : ArrOut(1) = 0
            Case "2.48"
                ArrOut(0) = 5.02 : ArrOut(1) = 0
            Case "2.51"
                ArrOut(0) = 5.02 : ArrOut(1) = 1
            Case "2.64"
                ArrOut(0) = 5.02 : ArrOut(1) = 2
            Case "2.78"
                ArrOut(0) = 5.02 : ArrOut(1) = 3
            Case "2.67"
                ArrOut(0) = 4.28 : ArrOut(1) = 0
            Case "2.40"
                ArrOut(0) = 4.27 : ArrOut(1) = 0
            Case "2.36"
                ArrOut(0) = 5.02 : ArrOut(1) = 0
            Case "2.16"
                ArrOut(0) = 5 : ArrOut(1) = 0
            Case "2.22"
                ArrOut(0) = 5 : ArrOut(1) = 1
            Case "2.30"
                ArrOut(0) = 4.3 : ArrOut(1) = 0
            Case "2.32"
                ArrOut(0) = 4.26 : ArrOut(1) = 0
            Case "2.31"
                ArrOut(0) = 4.25 : ArrOut(1) = 0
            Case "2.24"
                ArrOut(0) = 4.24 : ArrOut(1) = 0
            Case "2.28"
                ArrOut(0) = 4.24 : ArrOut(1) = 1
            Case "2.20"
                ArrOut(0) = 4.23 : ArrOut(1) = 0
            Case "2.09"
                ArrOut(0) = 4.22 : ArrOut(1) = 0
            Case "2.06"
                ArrOut(0) = 4.21 : ArrOut(1) = 0
            Case "1.97"
                ArrOut(0) = 4.2 : ArrOut(1) = 0
            Case "1.91"
                ArrOut(0) = 4.11 : ArrOut(1) = 0
            Case "1.78"
                ArrOut(0) = 4.1 : ArrOut(1) = 0
            Case "2.27"
                ArrOut(0) = 4.07 : ArrOut(1) = 0
            Case "2.23"
                ArrOut(0) = 4.06 : ArrOut(1) = 0
            Case "2.07"
                ArrOut(0) = 4.05 : ArrOut(1) = 0
            Case "1.99"
                ArrOut(0) = 4.04 : ArrOut(1) = 0
            Case "1.81"
                ArrOut(0) = 4.03 : ArrOut(1) = 0
            Case "1.69"
                ArrOut(0) = 4.02 : ArrOut(1) = 0
            Case "1.68"
                ArrOut(0) = 4.01 : ArrOut(1) = 0
            Case "1.59"
                ArrOut(0) = 4 : ArrOut(1) = 0
            Case "1.53"
                ArrOut(0) = 3.4 : ArrOut(1) = 0
            Case "1.44"
                ArrOut(0) = 3.31 : ArrOut(1) = 0
            Case "1.37"
                ArrOut(0) = 3.3 : ArrOut(1) = 0
            Case "1.39"
                ArrOut(0) = 3.22 : ArrOut(1) = 0
            Case "1.25"
                ArrOut(0) = 3.21 : ArrOut(1) = 0
            Case "1.21"
                ArrOut(0) = 3.2 : ArrOut(1) = 0
            Case Else
                ArrOut(0) = 0 : ArrOut(1) = 0
        End Select
        Return ArrOut

    End Function

    ''' <summary>
    ''' Formats the pair from Translate_ZW_Lib_Num as text; for example, {6.01, 2} gives "ZDK
    ''' Version 6.01 Patch 2" and {4.5, 0} gives "ZDK Version 4.50".
    ''' </summary>
    Shared Function Translate_ZW_Lib(ByVal LibIn() As Single) As String
        Dim ZVer As String
        Dim ZPatch As String
        ' Null input, an array whose length is not 2, and an unrecognised version (0) each return
        ' a different message instead of a version.
        If LibIn Is Nothing Then Return "Unknown-Error"
        If LibIn.Length <> 2 Then Return "Version_Error"
        If LibIn(0) = 0 Then Return "Unknown ZDK Version"
        ' The "##0.00" format always prints two decimals, so 6 becomes "6.00".
        ZVer = LibIn(0).ToString("##0.00")
        ZPatch = ""
        ' The patch text is added only when the patch number is not zero.
        If LibIn(1) <> 0 Then ZPatch = " Patch " & LibIn(1).ToString("#0")
        Return "ZDK Version " & ZVer & ZPatch
    End Function
    ''' <summary>
    ''' Returns True when the table gives ZDK 4.5 or higher, or, for strings not in the table, when
    ''' the string reads as at least 2.48. For example, "3.40" maps to 4.54 and gives True, "2.67"
    ''' maps to 4.28 and gives False, and the unlisted "2.90" maps to 0, so Val gives 2.9 and the
    ''' result is True.
    ''' </summary>
    Shared Function Translate_ZW_Lib_For_Security(ByVal LibIn As String) As Boolean
        If String.IsNullOrEmpty(LibIn) = True Then Return False
        Dim LIbOut As String = LibIn.Trim
        ' Strips the prefix here too so that Val below sees only the number.
        LIbOut = Replace(LIbOut, "Z-Wave", "")
        Dim LibTemp() As Single = {0, 0}
        LibTemp = Translate_ZW_Lib_Num(LIbOut)
        If LibTemp Is Nothing Then Return False
        If LibTemp(0) >= 4.5 Then Return True
        ' Val skips leading spaces and stops at the first character that is not numeric, so "3.5a"
        ' reads as 3.5.
        If LibTemp(0) = 0 Then
            Dim DBL As Double = 0
            Try
                DBL = Val(LIbOut.Trim)
            Catch ex As Exception
                DBL = 0
            End Try
            If DBL >= 2.48 Then Return True
        End If
        Return False
    End Function
#End Region

End Class
