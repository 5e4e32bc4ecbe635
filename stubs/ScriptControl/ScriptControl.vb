' Stand-in for the COM script control (MSScriptControl): JScript code hands on to the Jint
' interpreter (NuGet Jint). The other ActiveX script languages, VBScript first, have no engine
' here: giving code to one raises error 429, as a language engine that cannot be created does.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Jint
Imports Jint.Runtime
Imports Jint.Runtime.Interop

Public Class ScriptControl

    Private _language As String = ""
    Private _engine As Engine
    Private ReadOnly _objects As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly _code As New List(Of String)
    Private ReadOnly _error As New ScriptError

    ''' <summary>A new language drops the code and objects given for the old one.</summary>
    Public Property Language As String
        Get
            Return _language
        End Get
        Set(value As String)
            If Not String.Equals(value, _language, StringComparison.OrdinalIgnoreCase) Then Reset()
            _language = If(value, "")
        End Set
    End Property

    ''' <summary>Milliseconds a call may run; 0 or -1 for no limit. Read when the engine starts.</summary>
    Public Property Timeout As Integer = 10000

    ''' <summary>Kept for the callers; JScript under Jint has no user interface functions.</summary>
    Public Property AllowUI As Boolean = True

    ''' <summary>The last error raised by AddCode, Eval, ExecuteStatement or Run.</summary>
    Public ReadOnly Property [Error] As ScriptError
        Get
            Return _error
        End Get
    End Property

    ''' <summary>Makes a .NET object a global of the script under Name.</summary>
    Public Sub AddObject(Name As String, [Object] As Object, Optional AddMembers As Boolean = False)
        If AddMembers Then Throw New NotSupportedException("AddObject with AddMembers is not supported")
        _objects.Add(New KeyValuePair(Of String, Object)(Name, [Object]))
        If _engine IsNot Nothing Then _engine.SetValue(Name, [Object])
    End Sub

    Public Sub AddCode(Code As String)
        Dim e As Engine = Ready()
        Dim source As String = "code" & _code.Count
        _code.Add(Code)
        Try
            e.Execute(Code, source)
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Sub

    Public Function Eval(Expression As String) As Object
        Dim e As Engine = Ready()
        Try
            Return e.Evaluate(Expression, "eval").ToObject()
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Function

    Public Sub ExecuteStatement(Statement As String)
        Dim e As Engine = Ready()
        Try
            e.Execute(Statement, "statement")
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Sub

    Public Function Run(ProcedureName As String, ParamArray Parameters() As Object) As Object
        Dim e As Engine = Ready()
        If Not (TypeOf e.GetValue(ProcedureName) Is Native.Function.Function) Then
            Throw Raise(35, "Sub or Function not defined: " & ProcedureName, 0, "")
        End If
        Try
            Return e.Invoke(ProcedureName, Parameters).ToObject()
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Function

    ''' <summary>Drops the engine, its code and its objects; the language stays.</summary>
    Public Sub Reset()
        _engine = Nothing
        _objects.Clear()
        _code.Clear()
        _error.Clear()
    End Sub

    ''' <summary>The engine for the language, started with the objects given so far.</summary>
    Private Function Ready() As Engine
        _error.Clear()
        If Not (String.Equals(_language, "jscript", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(_language, "javascript", StringComparison.OrdinalIgnoreCase)) Then
            Throw Raise(429, "The script language " & _language & " is not available: only JScript runs here", 0, "")
        End If
        If _engine Is Nothing Then
            _engine = New Engine(Sub(o As Options)
                                     ' Member names are matched without case, as COM does.
                                     o.SetTypeResolver(New TypeResolver With {.MemberNameComparer = StringComparer.OrdinalIgnoreCase})
                                     If Timeout > 0 Then o.TimeoutInterval(TimeSpan.FromMilliseconds(Timeout))
                                 End Sub)
            For Each o As KeyValuePair(Of String, Object) In _objects
                _engine.SetValue(o.Key, o.Value)
            Next
        End If
        Return _engine
    End Function

    ''' <summary>Turns what the engine raised into the control's script error.</summary>
    Private Function Fail(ex As Exception) As COMException
        Dim where As Acornima.SourceLocation
        Dim line As Integer = 0
        Dim source As String = Nothing
        If JintException.TryGetJavaScriptLocation(ex, where) Then
            line = where.Start.Line
            source = where.SourceFile
        End If
        Dim number As Integer = 5022
        Dim description As String = ex.Message
        If TypeOf ex Is Acornima.ParseErrorException Then
            Dim pe As Acornima.ParseErrorException = DirectCast(ex, Acornima.ParseErrorException)
            number = 1002
            description = pe.Description
            line = pe.LineNumber
            source = pe.SourceFile
        ElseIf TypeOf ex Is JavaScriptException AndAlso DirectCast(ex, JavaScriptException).Error.ToString().StartsWith("SyntaxError") Then
            number = 1002
        ElseIf TypeOf ex Is System.TimeoutException Then
            description = "Script timed out"
        End If
        Return Raise(number, description, line, SourceLine(source, line))
    End Function

    ''' <summary>The text of a line of the code given to AddCode, for the Error object.</summary>
    Private Function SourceLine(source As String, line As Integer) As String
        Dim index As Integer
        If source Is Nothing OrElse Not source.StartsWith("code") OrElse Not Integer.TryParse(source.Substring(4), index) Then Return ""
        If index >= _code.Count Then Return ""
        Dim lines As String() = _code(index).Split({ControlChars.Lf})
        If line < 1 OrElse line > lines.Length Then Return ""
        Return lines(line - 1).TrimEnd(ControlChars.Cr)
    End Function

    ''' <summary>Fills the Error object and makes the exception the control raises for it.</summary>
    Private Function Raise(number As Integer, description As String, line As Integer, text As String) As COMException
        _error.Number = number
        _error.Description = description
        _error.Line = line
        _error.Text = text
        Return New COMException(description, &H800A0000 Or number)
    End Function
End Class

''' <summary>The control's Error object: the last error raised.</summary>
Public Class ScriptError
    Public Property Number As Integer
    Public Property Description As String = ""
    Public Property Line As Integer
    Public Property Text As String = ""

    Friend Sub Clear()
        Number = 0
        Description = ""
        Line = 0
        Text = ""
    End Sub
End Class
