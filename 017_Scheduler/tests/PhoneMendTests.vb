Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' A line's answer script (IVR) on a call from a caller in the address book: its placeholders and
''' its IF tests, as the caller hears them (the device reports what the line speaks).
''' </summary>
<Collection("Phone")>
Public Class PhoneMendTests

    Private ReadOnly F As PhoneFixture

    Public Sub New(ByVal fixture As PhoneFixture)
        F = fixture
        F.Reset()
    End Sub

    <Fact>
    Public Sub An_answer_script_speaks_the_callers_second_custom_field_and_branches_on_not_equal()
        Dim script As String = Path.Combine(F.ProgramFolder, "ivr", "phone_mend_test.txt")
        File.WriteAllText(script, "ADDRESS_MATCH:$CID_NUMBER;GOTO:MATCHED;SPEAK:no match" & vbCrLf &
                                  "LABEL:MATCHED" & vbCrLf &
                                  "SPEAK:field two is $ADDRBOOK_CUSTOM2" & vbCrLf &
                                  "IF:$DTMF_COUNT<>0;SPEAK:keys were pressed;SPEAK:no keys were pressed" & vbCrLf &
                                  "HANGUP:" & vbCrLf)
        Dim bob As clsContact = Nothing
        For Each c As clsContact In PhoneApp.AddressBook
            If c.First = "Bob" AndAlso c.Last = "Smith" Then bob = c
        Next
        Dim keepScript As String = F.Line.gAnswerScript
        Try
            bob.custom1 = "north gate"
            bob.custom2 = "south gate"
            F.Line.gAnswerScript = "phone_mend_test.txt"
            F.Send("RING")
            F.Send("CID SMITH BOB|5551234567")
            F.Send("RING")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("ANSWER"), 5), "the call was not answered")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("SPEAK field two is "), 10), "the script did not speak the field")
            Assert.True(F.Reported("SPEAK field two is south gate"), "the second custom field was not spoken")
            Assert.True(EngineHarness.WaitFor(Function() F.Reported("SPEAK no keys were pressed"), 10), "IF with <> took no branch")
            Assert.False(F.Reported("SPEAK keys were pressed"))
        Finally
            bob.custom1 = ""
            bob.custom2 = ""
            F.Line.gAnswerScript = keepScript
            F.Line.LineReset()
            File.Delete(script)
        End Try
    End Sub

End Class
