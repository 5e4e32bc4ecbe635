Imports System.Text
Imports System.Text.RegularExpressions
Imports CSScriptLibrary

''' <summary>
''' The class-shaped script files of the scripts folder: a .vb or .cs file that holds a whole class
''' (with its Main and any named entry points) and uses hs and hs4 as names it finds around it,
''' instead of the bare Subs and Functions that the engines paste into their wrapper class.
''' VB: the class is compiled as it is, beside a module that holds hs and hs4 (typed as the API
''' interfaces), and the engine's VBWrapper inherits the class, so InitHS, Main and the named
''' functions are found on VBWrapper as for a wrapped script.
''' C#: the class is compiled as it is; it takes hs and hs4 from CSscripts.CSinit when it is made.
''' </summary>
Friend Module ScriptShapes

    Private Const VBModifiers As String = "(?:(?:Public|Friend|Private|Protected|Partial|MustInherit|NotInheritable|Shadows)\s+)*"
    Private ReadOnly VBClassLine As New Regex("^\s*" & VBModifiers & "Class\s+(\w+)", RegexOptions.IgnoreCase)
    Private ReadOnly VBEndClassLine As New Regex("^\s*End\s+Class\b", RegexOptions.IgnoreCase)
    Private ReadOnly VBNamespaceLine As New Regex("^\s*Namespace\s+([\w.]+)", RegexOptions.IgnoreCase)
    Private ReadOnly VBEndNamespaceLine As New Regex("^\s*End\s+Namespace\b", RegexOptions.IgnoreCase)
    Private ReadOnly VBMainLine As New Regex("^\s*(?:(?:Public|Overridable|Overloads|Shadows)\s+)*(?:Sub|Function)\s+Main\b", RegexOptions.IgnoreCase)
    Private ReadOnly CSClassLine As New Regex("^\s*(?:(?:public|internal|sealed|partial|abstract|unsafe)\s+)*class\s+(\w+)")
    Private ReadOnly CSNamespaceLine As New Regex("^\s*namespace\s+([\w.]+)")

    ''' <summary>
    ''' The namespaces a class-shaped VB script sees: those the VBWrapper text of
    ''' clsRunVBNetScript.Init imports, and those a VB project imports by default, as the scripts'
    ''' own project (012 VBscripts.vbproj) compiles them.
    ''' </summary>
    Private ReadOnly VBDefaultImports As String() = {"System", "System.Xml", "System.Data", "System.Linq", "System.Data.Linq",
        "Microsoft.VisualBasic", "Scheduler", "HomeSeerAPI", "HomeSeerAPI.CAPI", "System.Collections", "HomeSeer.PluginSdk",
        "System.Collections.Generic", "System.Diagnostics", "System.Xml.Linq", "System.Threading.Tasks"}

    ''' <summary>
    ''' Makes a class-shaped C# script: CSinit hands the new API objects to the class's field
    ''' initialisers while the evaluator makes the instance, so one script at a time.
    ''' </summary>
    Private ReadOnly CSinitLock As New Object

    ''' <summary>
    ''' The class a VB script file holds, as a name within its own namespaces (e.g. "ToggleDevice"),
    ''' or "" when the file is not class-shaped: its first line of code (after Option and Imports
    ''' lines, comments and attributes) must open a Class or a Namespace. Of the top-level classes
    ''' the first that has a Main is taken, else the first one.
    ''' </summary>
    Friend Function VBScriptClass(ByVal scr As String) As String
        Dim first As String = ""
        Dim withMain As String = ""
        Dim spaces As New List(Of String)
        Dim classes As New List(Of String)
        Dim started As Boolean = False
        For Each raw As String In scr.Split(ControlChars.Lf)
            Dim t As String = raw.Trim
            If t = "" OrElse t.StartsWith("'") OrElse t.StartsWith("#") OrElse t.StartsWith("<") OrElse
               t.StartsWith("REM ", StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not started Then
                If t.StartsWith("Option ", StringComparison.OrdinalIgnoreCase) OrElse
                   t.StartsWith("Imports ", StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not (VBClassLine.IsMatch(t) OrElse VBNamespaceLine.IsMatch(t)) Then Return ""
                started = True
            End If
            Dim m As Match = VBClassLine.Match(t)
            If m.Success Then
                Dim name As String = String.Join(".", spaces.Concat({m.Groups(1).Value}))
                If classes.Count = 0 AndAlso first = "" Then first = name
                classes.Add(name)
            ElseIf VBEndClassLine.IsMatch(t) Then
                If classes.Count > 0 Then classes.RemoveAt(classes.Count - 1)
            ElseIf classes.Count = 0 AndAlso VBNamespaceLine.IsMatch(t) Then
                spaces.Add(VBNamespaceLine.Match(t).Groups(1).Value)
            ElseIf classes.Count = 0 AndAlso VBEndNamespaceLine.IsMatch(t) Then
                If spaces.Count > 0 Then spaces.RemoveAt(spaces.Count - 1)
            ElseIf classes.Count = 1 AndAlso withMain = "" AndAlso VBMainLine.IsMatch(t) Then
                withMain = classes(0)
            End If
        Next
        Return If(withMain <> "", withMain, first)
    End Function

    ''' <summary>
    ''' The script file as it exists on disk: where the name as given is not found, the file of its
    ''' folder whose name differs only in letter case (names are kept without regard to case, as on
    ''' Windows; e.g. "startup.vb" finds Startup.vb). The name as given when there is none.
    ''' </summary>
    Friend Function ScriptFileOnDisk(ByVal fpath As String) As String
        Try
            If IO.File.Exists(fpath) Then Return fpath
            Dim dir As String = IO.Path.GetDirectoryName(fpath)
            Dim name As String = IO.Path.GetFileName(fpath)
            If String.IsNullOrEmpty(dir) OrElse Not IO.Directory.Exists(dir) Then Return fpath
            For Each f As String In IO.Directory.GetFiles(dir)
                If String.Equals(IO.Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
        Catch ex As Exception
        End Try
        Return fpath
    End Function

    Friend Function IsClassShapedVB(ByVal scr As String) As Boolean
        Return VBScriptClass(scr) <> ""
    End Function

    ''' <summary>
    ''' The compile text of a class-shaped VB script: its Option lines first, then the engine's
    ''' default Imports that the file does not name itself and the file's own Imports, then in
    ''' Namespace nspace the module ScriptGlobals (hs, hs4), the file's text, and VBWrapper, which
    ''' inherits the script's class and sets hs and hs4 in InitHS. Lines keep their order; moved
    ''' lines are left blank in the body.
    ''' </summary>
    Friend Function ClassShapedVB(ByVal scr As String, ByVal nspace As String) As String
        Dim options As New StringBuilder
        Dim own As New StringBuilder
        Dim body As New StringBuilder
        Dim named As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each raw As String In scr.Split(ControlChars.Lf)
            Dim line As String = raw.TrimEnd(ControlChars.Cr)
            Dim t As String = line.Trim
            If t.StartsWith("Option ", StringComparison.OrdinalIgnoreCase) Then
                options.Append(line & vbCrLf)
                line = ""
            ElseIf t.StartsWith("Imports ", StringComparison.OrdinalIgnoreCase) Then
                own.Append(line & vbCrLf)
                Dim target As String = t.Substring(8)
                If target.Contains("'") Then target = target.Substring(0, target.IndexOf("'"))
                named.Add(target.Replace(" ", "").Replace(vbTab, ""))
                line = ""
            End If
            body.Append(line & vbCrLf)
        Next

        Dim sb As New StringBuilder
        sb.Append(options)
        For Each ns As String In VBDefaultImports
            If Not named.Contains(ns) Then sb.Append("Imports " & ns & vbCrLf)
        Next
        sb.Append(own)
        sb.Append("Namespace " & nspace & vbCrLf)
        sb.Append("Friend Module ScriptGlobals" & vbCrLf)
        sb.Append("Public hs As HomeSeerAPI.IHSApplication" & vbCrLf)
        sb.Append("Public hs4 As HomeSeer.PluginSdk.IHsController" & vbCrLf)
        sb.Append("End Module" & vbCrLf)
        sb.Append(body)
        sb.Append("Friend Class VBWrapper" & vbCrLf)
        sb.Append("Inherits Global." & nspace & "." & VBScriptClass(scr) & vbCrLf)
        sb.Append("Public Sub InitHS(ByVal _hs As Object, ByVal _hs4 As Object)" & vbCrLf)
        sb.Append("Global." & nspace & ".ScriptGlobals.hs = CType(_hs, HomeSeerAPI.IHSApplication)" & vbCrLf)
        sb.Append("Global." & nspace & ".ScriptGlobals.hs4 = CType(_hs4, HomeSeer.PluginSdk.IHsController)" & vbCrLf)
        sb.Append("End Sub" & vbCrLf)
        sb.Append("End Class" & vbCrLf)
        sb.Append("End Namespace" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' True when the first line of code of a C# script (after using lines, comments, attributes
    ''' and preprocessor lines) opens a class or a namespace.
    ''' </summary>
    Friend Function IsClassShapedCS(ByVal scr As String) As Boolean
        Dim inComment As Boolean = False
        For Each raw As String In scr.Split(ControlChars.Lf)
            Dim t As String = raw.Trim
            If inComment Then
                If Not t.Contains("*/") Then Continue For
                inComment = False
                t = t.Substring(t.IndexOf("*/") + 2).Trim
            End If
            If t.StartsWith("/*") Then
                If Not t.Contains("*/") Then
                    inComment = True
                    Continue For
                End If
                t = t.Substring(t.IndexOf("*/") + 2).Trim
            End If
            If t = "" OrElse t.StartsWith("//") OrElse t.StartsWith("[") OrElse t.StartsWith("#") OrElse t.StartsWith("using ") Then Continue For
            Return CSClassLine.IsMatch(t) OrElse CSNamespaceLine.IsMatch(t)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compiles a class-shaped C# script and makes its first class: new API objects are put into
    ''' CSscripts.CSinit for the class's initialisers and handed back in hs_legacy and hs_hs4, so
    ''' the engine stamps the event reference on the objects the script holds.
    ''' </summary>
    Friend Function LoadClassShapedCS(ByVal code As String, ByRef hs_legacy As Object, ByRef hs_hs4 As Object) As Object
        hs_legacy = CType(New hsapplication, IHSApplication)
        hs_hs4 = CType(New hsapplication, HomeSeer.PluginSdk.IHsController)
        SyncLock CSinitLock
            CSscripts.CSinit.hsobject = CType(hs_legacy, IHSApplication)
            CSscripts.CSinit.hs4object = CType(hs_hs4, HomeSeer.PluginSdk.IHsController)
            Return CSScript.Evaluator.LoadCode(code)
        End SyncLock
    End Function

End Module
