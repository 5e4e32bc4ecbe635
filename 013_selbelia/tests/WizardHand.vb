Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Sub Main of the test exe, which the tests start in two parts:
''' - copied as BravoBex.exe into a program folder it is the program that the wizard restarts after
'''   an unattended update: it notes that it was started (bravobex.started beside it) and ends;
''' - started as "selbelia.Tests.exe &lt;wizard exe&gt;" it runs the wizard (interactive: no /q) in this process with
'''   a hand at its windows: a message box is answered with its default button, and the licence
'''   form with "I Disagree". Each window it answers is written to the output.
''' </summary>
Public Module WizardHand

    Private WithEvents Hand As Timer

    <STAThread()>
    Public Sub Main(ByVal args As String())
        Dim self As String = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location)
        If String.Equals(self, "bravobex", StringComparison.OrdinalIgnoreCase) Then
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), "bravobex.started"), String.Join(" ", args))
            Return
        End If
        If args.Length < 1 Then Return

        Dim wizard As Assembly = Assembly.LoadFrom(args(0))
        Hand = New Timer With {.Interval = 200}
        Hand.Start()
        wizard.EntryPoint.Invoke(Nothing, Nothing)
    End Sub

    Private Sub Hand_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Hand.Tick
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            forms.Add(f)
        Next
        For Each f As Form In forms
            If f.GetType().Name = "LicenseForm" Then
                Dim text As Control() = f.Controls.Find("LicenseTextBox", True)
                Console.WriteLine("licence form: " & If(text.Length > 0, text(0).Text.Trim, ""))
                Console.Out.Flush()
                CType(f.Controls.Find("ButtonIDisagree", True)(0), Button).PerformClick()
            ElseIf f.Modal Then
                Console.WriteLine("message box: " & TextOf(f))
                Console.Out.Flush()
                If f.AcceptButton IsNot Nothing Then
                    f.AcceptButton.PerformClick()
                Else
                    f.Close()
                End If
            End If
        Next
    End Sub

    Private Function TextOf(ByVal c As Control) As String
        Dim s As String = c.Text
        For Each child As Control In c.Controls
            s &= " " & TextOf(child)
        Next
        Return s.Trim
    End Function

End Module
