' Gives pages html helpers that forward each argument unchanged to Web_UI_Util, plus three shorter
' call shapes that fill in one extra argument and pass the call on to the fuller overload of the
' same name.
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The html helpers that some pages call as Global_Utils.X. They are the helpers of
''' Web_UI_Util (same parameters); unqualified calls of these names also come here.
''' </summary>
Partial Module Global_Utils

    Public Function HTML_StartCell(Optional ByVal className As String = "", Optional ByVal colspan As Integer = 1, Optional ByVal align As HTML_Align = HTML_Align.NONE,
                                   Optional ByVal nowrap As Boolean = False, Optional ByVal width As Integer = 0, Optional ByVal style As String = "",
                                   Optional ByVal valign As HTML_VertAlign = HTML_VertAlign.NONE, Optional ByVal height As Integer = 0, Optional ByVal id As String = "") As String
        ' Every argument is passed explicitly in the same order, so the defaults callers get are
        ' the ones declared on this signature; changing a default in Web_UI_Util alone does not
        ' change what callers of this wrapper receive.
        Return Web_UI_Util.HTML_StartCell(className, colspan, align, nowrap, width, style, valign, height, id)
    End Function

    ''' <summary>
    ''' Unlike border, cellpadding and width, which default to 0, cellspacing and height default to
    ''' -1; both values are forwarded as they are.
    ''' </summary>
    Public Function HTML_StartTable(Optional ByVal border As Integer = 0, Optional ByVal cellpadding As Integer = 0, Optional ByVal width As Integer = 0,
                                    Optional ByVal style As String = "", Optional ByVal className As String = "", Optional ByVal align As HTML_TableAlign = HTML_TableAlign.NONE,
                                    Optional ByVal cellspacing As Integer = -1, Optional ByVal height As Integer = -1) As String
        Return Web_UI_Util.HTML_StartTable(border, cellpadding, width, style, className, align, cellspacing, height)
    End Function

    Public Function HTML_StartFont(ByVal color As String) As String
        Return Web_UI_Util.HTML_StartFont(color)
    End Function

    Public Function FormButton(ByVal name As String, ByVal value As String, Optional ByVal toolTip As String = "", Optional ByVal onClick As String = "",
                               Optional ByVal className As String = "formbutton", Optional ByVal submit As Boolean = True, Optional ByVal width As Integer = -1) As String
        ' When the caller omits them, className arrives as "formbutton" and submit as True, so
        ' these defaults must stay in step with Web_UI_Util if both are meant to agree.
        Return Web_UI_Util.FormButton(name, value, toolTip, onClick, className, submit, width)
    End Function

    Public Function FormTextBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal size As Integer) As String
        Return Web_UI_Util.FormTextBox(label, name, value, size)
    End Function

    Public Function FormGraphicInputButton(ByVal name As String, ByVal image As String, ByVal value As String, ByVal alt As String, Optional ByVal onClick As String = "") As String
        Return Web_UI_Util.FormGraphicInputButton(name, image, value, alt, onClick)
    End Function

    Public Function AddHidden(ByVal name As String, ByVal value As String) As String
        Return Web_UI_Util.AddHidden(name, value)
    End Function

    Public Function CITB(ByVal value As Integer) As Integer
        Return Web_UI_Util.CITB(value)
    End Function

    ''' <summary>
    ''' The image parameter defaults to Nothing rather than "", and Nothing is what
    ''' Web_UI_Util.AddLink then receives.
    ''' </summary>
    Public Function AddLink(ByVal url As String, ByVal text As String, Optional ByVal image As String = Nothing, Optional ByVal width As Integer = 0,
                            Optional ByVal height As Integer = 0, Optional ByVal className As String = "", Optional ByVal target As String = "") As String
        Return Web_UI_Util.AddLink(url, text, image, width, height, className, target)
    End Function

    ''' <summary>A time span as the timer pages show it: with seconds and short scales (e.g. 1d 2h 3m 4s).</summary>
    Public Function FormatTimeSpan(ByVal TS As TimeSpan) As String
        ' The four-argument call binds to a different overload by argument count, so this does not
        ' recurse into itself.
        Return FormatTimeSpan(TS, True, True, False)
    End Function

    ''' <summary>A drop list with no option preselected (the older call shape of FormDropDown).</summary>
    Public Function FormDropDown(ByRef label As String, ByRef Field_Name As String, ByRef options As Pair(), ByRef option_count As Integer) As String
        ' All four parameters are ByRef and are passed on ByRef, so any change the five-argument
        ' overload makes to label, Field_Name, options or option_count reaches the caller's
        ' variables.
        Return FormDropDown(label, Field_Name, options, option_count, -1)
    End Function

    ''' <summary>A configuration change without a description of what changed (the older call shape).</summary>
    Public Sub SetConfigChangeEvent(ByVal cond_type As ConfigChangeType, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As Delete_Add_Change)
        ' The description argument is always "", so the event records a change with an empty
        ' description rather than Nothing.
        SetConfigChangeEvent(cond_type, id, dev_or_ev_ref, DAC, "")
    End Sub

End Module
