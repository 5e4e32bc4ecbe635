' Stand-in for the COM script control (MSScriptControl): JScript code hands on to the Jint
' interpreter (NuGet Jint); VBScript code hands on to the VB.NET compiler (NuGet
' Microsoft.CodeAnalysis.VisualBasic), in memory, with Option Strict Off and Option Explicit Off:
' the objects given by AddObject are Object fields of the script's class, the code given by
' AddCode its procedures. The other ActiveX script languages have no engine here: giving code to
' one raises error 429, as a language engine that cannot be created does.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Jint
Imports Jint.Runtime
Imports Jint.Runtime.Interop
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports Microsoft.CodeAnalysis.VisualBasic.Syntax
Imports Microsoft.VisualBasic.CompilerServices

Public Class ScriptControl

    Private _language As String = ""
    Private _engine As Engine
    Private ReadOnly _objects As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly _code As New List(Of String)
    Private ReadOnly _error As New ScriptError
    ' VBScript: the compiled class of each script text, shared by all controls.
    Private Shared ReadOnly _classes As New Dictionary(Of String, Type)(StringComparer.Ordinal)
    Private Shared ReadOnly _references As MetadataReference() =
        {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(CallType)}.Select(Function(a) MetadataReference.CreateFromFile(a.Assembly.Location)).ToArray()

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

    ''' <summary>Milliseconds a call may run; 0 or -1 for no limit. Read when the JScript engine starts; VBScript has no limit.</summary>
    Public Property Timeout As Integer = 10000

    ''' <summary>Kept for the callers; neither engine reads it.</summary>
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
        If IsVBScript() Then
            _code.Add(Code)
            Try
                VBScript({}, Nothing)
            Catch
                _code.RemoveAt(_code.Count - 1)
                Throw
            End Try
            Exit Sub
        End If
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
        If IsVBScript() Then Return VBScript({"Public Function Expression_() As Object", "Return " & Expression, "End Function"}, "Expression_")
        Dim e As Engine = Ready()
        Try
            Return e.Evaluate(Expression, "eval").ToObject()
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Function

    Public Sub ExecuteStatement(Statement As String)
        If IsVBScript() Then
            VBScript({"Public Sub Statement_()", Statement, "End Sub"}, "Statement_")
            Exit Sub
        End If
        Dim e As Engine = Ready()
        Try
            e.Execute(Statement, "statement")
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Sub

    Public Function Run(ProcedureName As String, ParamArray Parameters() As Object) As Object
        If IsVBScript() Then Return VBScript({}, ProcedureName, Parameters)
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
            Throw Raise(429, "The script language " & _language & " is not available: only JScript and VBScript run here", 0, "")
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

    Private Function IsVBScript() As Boolean
        Return String.Equals(_language, "vbscript", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' VBScript: compiles the class of the objects' fields, the code and the member's lines, then
    ''' calls the procedure on a new instance holding the objects. A text compiles once; syntax
    ''' errors raise as the script control's.
    ''' </summary>
    Private Function VBScript(member As String(), procedure As String, ParamArray args() As Object) As Object
        _error.Clear()
        Dim parts As New List(Of String) From {"Option Strict Off" & vbLf & "Option Explicit Off" & vbLf & "Imports Microsoft.VisualBasic" & vbLf & "Public Class Script" &
            String.Concat(_objects.Select(Function(o) vbLf & "Public " & o.Key & " As Object"))}
        parts.AddRange(_code)
        parts.AddRange(member)
        parts.Add("End Class")
        Dim source As String = String.Join(vbLf, parts)
        Dim t As Type = Nothing
        SyncLock _classes
            If Not _classes.TryGetValue(source, t) Then
                t = Compile(source, parts)
                _classes(source) = t
            End If
        End SyncLock
        If procedure Is Nothing Then Return Nothing
        If t.GetMember(procedure, MemberTypes.Method, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly Or BindingFlags.IgnoreCase).Length = 0 Then
            Throw Raise(35, "Sub or Function not defined: " & procedure, 0, "")
        End If
        Dim script As Object = Activator.CreateInstance(t)
        For Each o As KeyValuePair(Of String, Object) In _objects
            t.GetField(o.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).SetValue(script, o.Value)
        Next
        Try
            Return CallByName(script, procedure, CallType.Method, args)
        Catch ex As Exception
            Throw Fail(ex)
        End Try
    End Function

    ''' <summary>
    ''' The VB.NET compiler's class for the text; its first error, or a call statement with its
    ''' arguments in parentheses (which VBScript takes only after Call), raises a syntax error on the
    ''' line of the part (code, statement or expression) that holds it.
    ''' </summary>
    Private Function Compile(source As String, parts As List(Of String)) As Type
        Dim tree As SyntaxTree = VisualBasicSyntaxTree.ParseText(source)
        Dim compilation As VisualBasicCompilation = VisualBasicCompilation.Create("script_" & Guid.NewGuid().ToString("N"), {tree}, _references,
                                                                                  New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary))
        Dim where As Location = Nothing
        Dim description As String = ""
        Dim number As Integer = 1002
        Dim errors As Diagnostic() = compilation.GetDiagnostics().Where(Function(d) d.Severity = DiagnosticSeverity.Error).ToArray()
        If errors.Length > 0 Then
            where = errors(0).Location
            description = errors(0).GetMessage()
        Else
            Dim subCall As ExpressionStatementSyntax = tree.GetRoot().DescendantNodes().OfType(Of ExpressionStatementSyntax)().FirstOrDefault(
                Function(s) If(TryCast(s.Expression, InvocationExpressionSyntax)?.ArgumentList?.Arguments.Count, 0) > 1)
            If subCall IsNot Nothing Then
                where = subCall.GetLocation()
                description = "Cannot use parentheses when calling a Sub"
                number = 1044
            End If
        End If
        If where IsNot Nothing Then
            Dim line As Integer = where.GetLineSpan().StartLinePosition.Line
            For Each p As String In parts
                Dim lines As String() = p.Split({ControlChars.Lf})
                If line < lines.Length Then Throw Raise(number, description, line + 1, lines(line).TrimEnd(ControlChars.Cr))
                line -= lines.Length
            Next
        End If
        Using image As New IO.MemoryStream
            compilation.Emit(image)
            Return Assembly.Load(image.ToArray()).GetType("Script", True)
        End Using
    End Function

    ''' <summary>Turns what the engine raised into the control's script error.</summary>
    Private Function Fail(ex As Exception) As COMException
        If IsVBScript() Then
            If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            ProjectData.SetProjectError(ex)
            Return Raise(Err.Number, ex.Message, 0, "")
        End If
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
