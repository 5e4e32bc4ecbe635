' Compiles and runs user script text at run time through the Microsoft VSA engines for VB and
' JScript.NET. HostFactory picks a VsaScriptHost by language string, and callers reach it only
' through the scriptHost base. The constructor builds the engine and its single code item, adds
' assembly references and a leading import. After that, AddCode and AddObject grow the source, and
' Compile or Run builds and starts it; Invoke and Procedures need the running engine that Run
' leaves behind. VsaSite is the engine's callback object: it holds event source instances keyed by
' name and the last compiler error text that CompileError reports.
Imports Microsoft.Vsa
Imports System.Reflection

''' <summary>
''' Base contract whose members all do nothing or return empty values, so only the overrides in
''' VsaScriptHost have behaviour.
''' </summary>
Public MustInherit Class scriptHost

    Private languageValue As String
    Public ReadOnly Overridable Property CompileError() As String
        Get
            Return ""
        End Get
    End Property
    Public ReadOnly Overridable Property CompiledState() As Byte()
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable Property scriptSrc() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)

        End Set
    End Property
    Public ReadOnly Overridable Property Procedures() As System.Reflection.MethodInfo()
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Overridable Property Modules() As String()
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Sub AddCode(ByVal Code As String)
    End Sub
    Public Overridable Sub Close()
    End Sub
    Public Overridable Sub AddObject(ByVal Name As String, ByVal Type As String, ByRef Instance As Object, ByVal AssemblyName As String, Optional ByVal Events As Boolean = True)
    End Sub
    Public Overridable Sub AddReference(ByVal Name As String, ByVal AssemblyName As String)
    End Sub
    Public Overridable Sub Compile()
    End Sub
    Public Overridable Function Invoke(ByVal ModuleName As String, ByVal MethodName As String, ByVal Arguments() As Object) As Object
        Return Nothing
    End Function
    Public Overridable Sub Run() 'execute the root module (scriptcode, or whatever else ends up there)
    End Sub

    Public ReadOnly Overridable Property Language() As String
        Get
            ' Reads this class's own private field, which nothing in the base sets; VsaScriptHost
            ' shadows both the field and the property.
            Return languageValue
        End Get
    End Property

End Class

Public Class HostFactory
    Private localScriptHost As scriptHost
    ''' <summary>
    ''' Both accepted language groups build the same VsaScriptHost, which picks the engine itself.
    ''' Plain "JScript" is accepted by createEngine but not here, so it throws "Unknown Engine".
    ''' </summary>
    Public Function CreateHost(ByVal language As String, ByVal Moniker As String, ByVal [NameSpace] As String) As scriptHost
        Select Case language
            Case "VB", "Visual Basic"
                Return New VsaScriptHost(language, Moniker, [NameSpace])
            Case "JScript.NET"
                Return New VsaScriptHost(language, Moniker, [NameSpace])
        End Select
        Throw New Exception("Unknown Engine")
    End Function
End Class

Public Class VsaScriptHost
    Inherits scriptHost

    Private myEngine As Microsoft.Vsa.IVsaEngine
    Private myItems As Microsoft.Vsa.IVsaItems
    Private myScript As Microsoft.Vsa.IVsaCodeItem

    Private mySite As VsaSite
    Private tempSrc As String
    Private systemRef As Microsoft.Vsa.IVsaReferenceItem
    Private tempRef As Microsoft.Vsa.IVsaReferenceItem
    Private ImportsScript As String
    Private debugValue As Boolean
    Private myPE() As Byte
    Private myPDB() As Byte
    Private tempModules(0) As String
    Private languageValue As String

    Public Overrides Sub Close()


    End Sub
    ''' <summary>
    ''' Text set by VsaSite.OnCompilerError or by Compile's catch; Compile clears it first on every
    ''' call.
    ''' </summary>
    Public Overrides ReadOnly Property CompileError() As String
        Get
            Return mySite.compile_error
        End Get
    End Property
    Public Overrides ReadOnly Property CompiledState() As Byte()
        Get
            ' SaveCompiledState fills both the image and debug buffers, but only the image bytes
            ' are returned.
            myEngine.SaveCompiledState(myPE, myPDB)
            Return myPE
        End Get
    End Property
    Public Overrides ReadOnly Property Language() As String
        Get
            Return languageValue
        End Get
    End Property
    Public Overrides Property scriptSrc() As String
        Get
            Return myScript.SourceText
        End Get
        Set(ByVal Value As String)
            myScript.SourceText = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the engine first when it is not running. The module type is named
    ''' RootNamespace.RootNamespace, so namespace "scriptcode" looks up type
    ''' "scriptcode.scriptcode". Only public shared methods are returned.
    ''' </summary>
    Public Overrides ReadOnly Property Procedures() As System.Reflection.MethodInfo()
        Get
            'run first in order to compile it (create the dll)
            If Not myEngine.IsRunning Then
                Run()
            End If
            Dim ModuleName As String = ""

            ModuleName = myEngine.RootNamespace & "." & myEngine.RootNamespace

            Dim proctype As Type = myEngine.Assembly.GetType(ModuleName, True, True)

            Dim myBindingFlags As System.Reflection.BindingFlags = BindingFlags.Static Or BindingFlags.Public
            Dim codemodule_items As System.Reflection.MethodInfo() = proctype.GetMethods(myBindingFlags)

            Return codemodule_items

        End Get
    End Property

    ''' <summary>
    ''' Always a one-element array holding "scriptcode", whatever was compiled.
    ''' </summary>
    Public Overrides ReadOnly Property Modules() As String()
        Get
            Try
                tempModules(0) = "scriptcode"
            Catch ex As Exception

            End Try
            Return tempModules
        End Get
    End Property

    Public Property Debug() As Boolean
        Get
            Return debugValue
        End Get
        Set(ByVal Value As Boolean)
            debugValue = Value
        End Set
    End Property
    ''' <summary>
    ''' The moniker and site are set before InitNew, and the namespace after it, matching the order
    ''' the VSA engine expects. A VsaException here is only logged, and construction then goes on
    ''' with whatever engine state exists.
    ''' </summary>
    Public Sub New(ByVal scriptlanguage As String, ByVal Moniker As String, ByVal [NameSpace] As String)
        MyBase.New()

        Dim temp_assemblies() As String
        Dim temp_instance() As String
        Dim last_reference As String = ""
        Dim importing_assembly As Boolean

        Try
            languageValue = scriptlanguage
            createEngine()
            myEngine.RootMoniker = Moniker
            myEngine.Site = New VsaSite
            mySite = myEngine.Site
            myEngine.InitNew()
            myEngine.RootNamespace = [NameSpace]
            myEngine.Name = [NameSpace]

        Catch ex As Microsoft.Vsa.VsaException
            WriteMon("Error", "ScriptHost Init: " & ex.Message, "")
        End Try
        myItems = myEngine.Items

        ' For every language except JScript.NET the code item is created with the Module flag,
        ' which gives AddCode the "End Module" anchor it inserts before.
        importing_assembly = Language <> "JScript.NET"

        If importing_assembly = True Then
            myScript = CType(myItems.CreateItem([NameSpace], Microsoft.Vsa.VsaItemType.Code, Microsoft.Vsa.VsaItemFlag.Module), Microsoft.Vsa.IVsaCodeItem)
        Else
            myScript = CType(myItems.CreateItem([NameSpace], Microsoft.Vsa.VsaItemType.Code, Microsoft.Vsa.VsaItemFlag.None), Microsoft.Vsa.IVsaCodeItem)
        End If

        'Add a reference to the core
        AddReference("System", "System.dll")

        AddReference("HS2Util", gExePath & "\HS2Util.dll")


        ' The setting is a comma-separated list of "Name;AssemblyPath" pairs. For example,
        ' "A;a.dll,B;b.dll" gives AddReference("A","a.dll") and AddReference("B","b.dll").
        Dim reference As String = GetConfigSetting("AutoHome", "Settings", "ScriptingReferences", "")

        temp_assemblies = Split(reference, ",", , CompareMethod.Binary)

        For i As Integer = 0 To UBound(temp_assemblies)
            Try
                ' An entry with no ";" fails on temp_instance(1). The warning then names the whole
                ' entry, because last_reference has not yet been replaced by the path.
                If temp_assemblies(i) <> "" Then
                    last_reference = temp_assemblies(i)
                    temp_instance = Split(temp_assemblies(i), ";")
                    last_reference = temp_instance(1)
                    AddReference(temp_instance(0), temp_instance(1))
                End If
            Catch ex As Exception
                WriteMon("Warning", "VB Net scripting, could not add assembly referenced from settings.ini: " & last_reference, "")
            End Try
        Next

        ' debugValue is still False at this point, so setupDebug writes nothing during
        ' construction.
        setupDebug(Debug)
        setupImports("System")


    End Sub

    ''' <summary>
    ''' Lifts import lines out of Code so they can go at the top of the script, then places the
    ''' remaining code inside the module.
    ''' </summary>
    Public Overrides Sub AddCode(ByVal Code As String)
        Dim lineEnd As Integer
        Dim lineStart As Integer
        Dim importStatement As String
        Dim x As Integer = 1
        Dim y As Integer

        importStatement = ""
        While True
            y = x
            ' "imports" is searched without regard to case; the mixed-case search below only
            ' runs when none remains.
            y = InStr(y, Code, "imports", CompareMethod.Text)
            If y = 0 Then
                y = x
                x = InStr(y, Code, "Imports")
            Else
                x = y
            End If
            If x > 0 Then
                lineStart = InStrRev(Code, vbLf, x) + 1
                ' A match counts as an import only when nothing but whitespace comes before it on
                ' its line and a space or tab follows the seven letters. For example, "  Imports
                ' X" qualifies, while "MyImportsList" or "Imports(" does not.
                If Mid(Code, lineStart, x - lineStart).Trim() <> "" OrElse (Mid(Code, x + 7, 1) <> " " AndAlso Mid(Code, x + 7, 1) <> vbTab) Then
                    ' Not an import statement at the start of a line; search on after it.
                    x = x + 1
                Else
                    ' The statement is copied with its CR LF, two characters past lineEnd. A last
                    ' line without a newline gets one appended, so the lookup succeeds.
                    lineEnd = InStr(x, Code, vbNewLine)
                    If lineEnd = 0 Then
                        Code = Code & vbNewLine
                        lineEnd = InStr(x, Code, vbNewLine)
                    End If
                    If lineEnd <> 0 Then
                        importStatement = importStatement & Mid(Code, x, lineEnd - x + 2)
                    End If
                    x = lineEnd + 2
                End If
            Else
                Exit While
            End If
        End While
        ' something got imported... 

        If importStatement <> "" Then
            ' lineEnd still marks the end of the last import found, so everything in Code up to
            ' and including that line is dropped.
            Code = Mid(Code, lineEnd + 2)
        End If

        tempSrc = scriptSrc

        ' Imports taken from Code go in front of the existing source, ahead of anything already
        ' there.
        tempSrc = importStatement & tempSrc

        ' This line is moved to the front on every call.
        tempSrc = "Option Strict Off" & vbNewLine & tempSrc.Replace("Option Strict Off" & vbNewLine, "")

        'add in the source code 
        If Language <> "JScript.NET" Then
            ' New code goes just before the last "End Module". A JScript.NET script has no such
            ' wrapper and gets the code appended instead.
            scriptSrc = tempSrc.Insert(tempSrc.LastIndexOf("End Module"), Code & vbNewLine)
        Else
            scriptSrc = scriptSrc & Code & vbNewLine
        End If

    End Sub

    ''' <summary>
    ''' The instance is stored in the site under Name; the engine later asks for it through
    ''' GetEventSourceInstance. Events is not passed on, because the site always receives False.
    ''' Only the first segment of Type is imported, so "Scheduler.clsHS" adds "imports Scheduler".
    ''' </summary>
    Public Overrides Sub AddObject(ByVal Name As String, ByVal Type As String, ByRef Instance As Object, ByVal AssemblyName As String, Optional ByVal Events As Boolean = True)

        myScript.AddEventSource(Name, Type)

        mySite.AddEvent(Name, Type, Instance, False)

        AddReference(Name, AssemblyName)

        setupImports(Type.Split("."c)(0))

    End Sub

    Public Overrides Sub AddReference(ByVal Name As String, ByVal AssemblyName As String)
        Try
            ' Each reference becomes a named engine item. A VsaException is replaced by a generic
            ' exception, so the engine's message is lost.
            tempRef = CType(myItems.CreateItem(Name, Microsoft.Vsa.VsaItemType.Reference, Microsoft.Vsa.VsaItemFlag.None), Microsoft.Vsa.IVsaReferenceItem)
            tempRef.AssemblyName = AssemblyName

        Catch ex As Microsoft.Vsa.VsaException
            Throw New Exception("Couldn't add Assembly")
        End Try
    End Sub

    Public Overrides Sub Compile()
        mySite.compile_error = "" '  reset the compile_error flag in the site

        ' A running engine must be reset before it can be compiled again.
        If (myEngine.IsRunning = True) Then
            myEngine.Reset()
        End If
        Try
            ' On success Run compiles a second time and then starts the engine. Compiler messages
            ' reach compile_error either through OnCompilerError or through the catch below.
            If myEngine.Compile() = True Then
                Run()
            End If
        Catch ex As Microsoft.Vsa.VsaException
            mySite.compile_error = ex.Message
        End Try

    End Sub

    Public Overrides Function Invoke(ByVal ModuleName As String, ByVal MethodName As String, ByVal Arguments() As Object) As Object
        Dim OutEnum As IEnumerator
        Dim sp As New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.ControlEvidence)
        Dim assemblyname As String = ""

        ' Asserts ControlEvidence before the engine assembly's Evidence is read below.
        sp.Assert()

        If (myEngine.IsRunning = False) Then
            Throw New Exception("Engine isn't running!")
        End If


        OutEnum = myEngine.Assembly.Evidence.GetEnumerator()

        ' Type names are RootNamespace.ModuleName, matched without regard to case.
        assemblyname = myEngine.RootNamespace & "." & ModuleName

        Dim ProcType As System.Type
        Try
            ProcType = myEngine.Assembly.GetType(assemblyname, True, True)
        Catch ex As Microsoft.Vsa.VsaException
            WriteMon("Error", "In run .net script: " & ex.Message & " Number:" & CInt(ex.ErrorCode), "")
            Throw New Exception("Unable to get assembly named " & assemblyname)
        End Try

        ' GetMethod matches by exact name. The target passed to Invoke below is Nothing, so only
        ' shared methods can be called.
        Dim CodeMethod As MethodInfo = ProcType.GetMethod(MethodName)

        If CodeMethod Is Nothing Then
            Throw New Exception("method not found")
        End If
        Try
            Return (CodeMethod.Invoke(Nothing, Arguments))
        Catch ex As Exception
            ' Script runtime failures are logged and turned into Nothing, so a caller cannot tell
            ' a failure from a method that returns nothing.
            WriteMon("Error", "Scripting runtime error: " & ex.ToString, "")
            Return Nothing
        End Try

    End Function

    Public Overrides Sub Run()  'actually run the code

        Try
            ' Debug info is switched off on every run, whatever Debug holds.
            myEngine.GenerateDebugInfo = False
            myEngine.Compile() 'compile all of the events

            myEngine.Run() 'run the compiled code
        Catch ex As Microsoft.Vsa.VsaException
            Throw New Exception("Unable to run the engine")
        End Try

    End Sub

    ''' <summary>
    ''' Any exception here, including the unknown-language one, is swallowed, so myEngine stays
    ''' Nothing for an unrecognised language.
    ''' </summary>
    Private Sub createEngine()
        Try
            Select Case Language
                Case "VB", "Visual Basic"
                    myEngine = New Microsoft.VisualBasic.Vsa.VsaEngine
                Case "JScript", "JScript.NET"
                    myEngine = New Microsoft.JScript.Vsa.VsaEngine
                Case Else
                    Throw New Exception("Unknown Engine")
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub setupImports(ByVal Type As String)

        ' The keyword is "imports" only for the VB language strings.
        If Language = "VB" OrElse Language = "Visual Basic" Then
            ImportsScript = "imports"
        Else
            ImportsScript = "import"
        End If
        ImportsScript = ImportsScript & " " & Type
        ImportsScript &= vbNewLine

        'If insert doesn't exist then add it
        If InStr(scriptSrc.ToLower, ImportsScript.ToLower) = 0 Then
            If scriptSrc.StartsWith("Option Strict Off" & vbNewLine) Then
                scriptSrc = scriptSrc.Insert(("Option Strict Off" & vbNewLine).Length, ImportsScript)
            Else
                scriptSrc = ImportsScript & scriptSrc
            End If
        End If
    End Sub
    Private Sub setupDebug(ByVal state As Boolean)
        Dim dir As String
        Dim path As String
        Dim cs1 As System.IO.FileStream
        Dim cs2 As System.IO.StreamWriter


        If state = True Then
            ' Writes the current source to a fixed per-user file, then wraps the script in
            ' ExternalSource directives that point at that file.
            path = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\scriptpad\script.vb"
            dir = System.IO.Path.GetDirectoryName(path)
            If Not System.IO.Directory.Exists(dir) Then
                System.IO.Directory.CreateDirectory(dir)
            End If

            cs1 = New System.IO.FileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
            cs2 = New System.IO.StreamWriter(cs1, New System.Text.UnicodeEncoding)
            cs2.Write(scriptSrc)
            cs2.Close()
            cs1.Close()

            scriptSrc = "#" & "ExternalSource(" & path & ",1)" & scriptSrc
            scriptSrc &= "#" & "End ExternalSource"
        End If
    End Sub


End Class

Public Class VsaSite
    Implements Microsoft.Vsa.IVsaSite

    ''' <summary>
    ''' Maps an event source name to the instance passed to AddObject. Hashtable.Add throws on a
    ''' duplicate name, which is logged here.
    ''' </summary>
    Private eventInstances As New Hashtable
    Public compile_error As String
    Public Sub AddEvent(ByVal Name As String, ByVal type As String, ByRef Instance As Object, ByVal Events As Boolean)

        Try
            eventInstances.Add(Name, Instance)
        Catch ex As Exception
            WriteMon("Error", "Scripting subsystem: Couldn't add event instance to the hashtable", "")
        End Try

    End Sub

    Public Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte) Implements Microsoft.Vsa.IVsaSite.GetCompiledState

    End Sub

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance

        Try
            Return eventInstances(eventSourceName)
        Catch ex As Exception
            Throw New Exception("couldn't find the instance")
        End Try

    End Function

    ''' <summary>
    ''' No global instances are supplied to the engine.
    ''' </summary>
    Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
        Return (Nothing)
    End Function

    Public Sub Notify(ByVal notify As String, ByVal info As Object) Implements Microsoft.Vsa.IVsaSite.Notify

    End Sub

    Public Function OnCompilerError(ByVal [error] As Microsoft.Vsa.IVsaError) As Boolean Implements Microsoft.Vsa.IVsaSite.OnCompilerError
        compile_error = [error].Description & "on line " & [error].Line - 5
    End Function

End Class
