' Builds the HTML rows that list an event's conditions below its trigger.
' FormatTriggerAddConditions writes a heading into st2. It then appends one block per OR group to
' st, joining conditions in the same group with AND rows and separating groups with OR rows in
' alternating cell styles. The strings are passed and returned by reference, and exceptions are
' logged rather than raised.
Option Strict Off
Option Explicit On

Imports System.Web.Mail
Imports System.Data.Odbc
Imports System.Web
Imports Scheduler.Classes


Partial Module Web_UI_Events

    Private Class clsConditionWork
        Public CondName As String = ""
        Public Index As Integer = -1
        Public PlugName As String = ""
        Public item_row As String = ""
        Public HTML As Boolean = False
    End Class

    Private Class MEEAScenes
        Public dvRef As Integer
        Public dvButton As Integer
        Public dvNode As Integer
        Public dvScene As String = ""
        Public DeviceName As String = ""
        Public SceneID As Integer
        Public SceneType As Global_Enums.ZWave_Scene_Type
    End Class


    '
    ' Format Trigger Add Conditions table
    Public Sub FormatTriggerAddConditions(ByRef ev As EventClass, ByRef st As String, ByRef st2 As String, ByRef stend As String, ByRef sec As String)
        Dim ecb As EventConditionClass
        Dim color As String = ""
        Dim lastevgroup As Integer
        Dim condInOr As Boolean
        Dim lastorindex As Integer
        Dim colj As ArrayList
        Try
            ' Runs only when bit 128 of misc is set and the trigger is not itself a condition
            ' type; otherwise st and st2 are left as they were.
            If ((ev.misc And 128) <> 0) And (ev.ev_abs_time <> trigger_type_values.TYPE_CONDITION) Then
                st2 = "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0)  ' Condition heading
                st2 &= "Conditions:"
                ' A missing list is replaced with an empty one, so the count check sees a list
                ' rather than Nothing.
                If ev.ev_conditions Is Nothing Then ev.ev_conditions = New ArrayListSync
                If ev.ev_conditions.Count = 0 Then st2 &= " none set"
                st = st & stend & "</td></tr>" & vbCrLf

                lastorindex = 0
                lastevgroup = 0
                condInOr = False
                color = "tablecellcondition"
                If ev.ev_conditions Is Nothing Then Exit Sub
                If ev.ev_conditions.Count = 0 Then Exit Sub

                ' Each pass scans the whole list but emits only conditions whose orindex equals
                ' lastorindex. For orindex values 0, 0, 1, pass 0 gives C1 AND C2, then an OR row,
                ' and pass 1 gives C3.
                Do

                    colj = ev.ev_conditions.Synchronized
                    For Each ecb In colj
                        If ecb Is Nothing = False Then
                            ' A condition in a later group means another pass is needed.
                            If ecb.orindex > lastorindex Then condInOr = True
                            If ecb.orindex = lastorindex Then
                                ' The AND row goes only between conditions in a group, not before
                                ' the first one.
                                If lastevgroup > 0 Then
                                    st &= "</td></tr>" & vbCrLf
                                    st &= "<tr>" & HTML_StartCell(color, 1, 3, False, 0)
                                    st &= "AND</td></tr>" & vbCrLf
                                End If
                                st &= "<tr>" & HTML_StartCell(color, 1, 0, False, 0)
                                st &= FormatCondition(ecb)
                                ' Conditions with cond_type 0 get the sec text appended.
                                If ecb.cond_type = 0 Then st &= " " & sec
                                lastevgroup += 1
                            End If
                        End If
                    Next

                    lastevgroup = 0
                    lastorindex += 1
                    If lastorindex > 0 And condInOr Then
                        st &= "</td></tr>" & vbCrLf & "<tr>" & HTML_StartCell("", 1, 3, False, 0)
                        st &= "OR"
                        st &= "</td></tr>" & vbCrLf & "<tr>" & HTML_StartCell(color, 1, 3, False, 0)
                    End If
                    ' The loop stops after the first pass that finds no higher orindex, so groups
                    ' come out in increasing order.
                    If condInOr = False Then Exit Do
                    If color = "tablecellcondition" Then color = "tablecellconditionor" Else color = "tablecellcondition"
                    condInOr = False
                Loop
            End If
        Catch ex As Exception
            ' The event name goes into the log only when it is set.
            If ev.Name Is Nothing = False Then
                WriteMon("Error", "In FTAConditions(" & Erl() & ") for event " & ev.Name & ", exception is: " & ex.Message, "")
            Else
                WriteMon("Error", "In FTAConditions(" & Erl() & "), exception is: " & ex.Message, "")
            End If
        End Try
    End Sub


End Module
