Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports CA = Microsoft.CodeAnalysis
Imports RoslynVB = Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' Compiles the VB.NET script text of clsRunVBNetScript. The CodeDom provider is asked first; where
''' it cannot run its compiler (Mono has none behind VBCodeProvider, and the call throws), the same
''' text is compiled in process, in memory, by the VB compiler library (NuGet
''' Microsoft.CodeAnalysis.VisualBasic), with the CompilerParameters' references and options, and
''' the outcome comes back as CompilerResults: the errors, or the loaded assembly.
''' </summary>
Friend Module VBScriptCompiler

    ''' <summary>Set once the CodeDom compiler has failed to run, so it is not started again.</summary>
    Private _noCodeDom As Boolean = False
    Private ReadOnly _refCache As New Dictionary(Of String, CA.MetadataReference)(StringComparer.OrdinalIgnoreCase)

    Friend Function Compile(ByVal provider As CodeDomProvider, ByVal params As CompilerParameters, ByVal source As String) As CompilerResults
        If Not _noCodeDom Then
            Try
                Return provider.CompileAssemblyFromSource(params, source)
            Catch ex As Exception
                _noCodeDom = True
            End Try
        End If
        Return CompileInProcess(params, source)
    End Function

    ''' <summary>
    ''' The compiler's command line is made from the parameters as the CodeDom provider passes them
    ''' (CompilerOptions, warning options); Option Infer is on, as in the scripts' own project.
    ''' Only errors go into Errors: a warning does not stop a script.
    ''' </summary>
    Friend Function CompileInProcess(ByVal params As CompilerParameters, ByVal source As String) As CompilerResults
        Dim results As New CompilerResults(params.TempFiles)
        Dim sdkDir As String = RuntimeEnvironment.GetRuntimeDirectory()
        Dim args As New List(Of String) From {"/optioninfer+"}
        args.AddRange(CA.CommandLineParser.SplitCommandLineIntoArguments(If(params.CompilerOptions, ""), False))
        If params.TreatWarningsAsErrors Then args.Add("/warnaserror+")
        If params.WarningLevel = 0 Then args.Add("/nowarn")
        Dim cl As CA.CommandLineArguments = RoslynVB.VisualBasicCommandLineParser.Default.Parse(args, Directory.GetCurrentDirectory(), sdkDir, Nothing)
        ' BC2008 "no input sources": the source is given here in memory.
        For Each d As CA.Diagnostic In cl.Errors
            If d.Id <> "BC2008" Then AddError(results, d)
        Next

        ' mscorlib, the parameters' references, the compiler's own defaults and /r: items of the
        ' options, and the netstandard facade for libraries built against it.
        Dim wanted As New List(Of String) From {GetType(Object).Assembly.Location}
        For Each r As String In params.ReferencedAssemblies
            wanted.Add(r)
        Next
        For Each r As CA.CommandLineReference In cl.MetadataReferences
            wanted.Add(r.Reference)
        Next
        Dim facade As String = Path.Combine(sdkDir, "Facades", "netstandard.dll")
        If File.Exists(facade) Then wanted.Add(facade)

        Dim refs As New List(Of CA.MetadataReference)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r As String In wanted
            Dim found As String = FindReference(r, sdkDir)
            If found = "" Then
                results.Errors.Add(New CompilerError("", 0, 0, "BC2017", "could not find library '" & r & "'"))
                Continue For
            End If
            If Not seen.Add(Path.GetFileName(found)) Then Continue For
            SyncLock _refCache
                Dim mr As CA.MetadataReference = Nothing
                If Not _refCache.TryGetValue(found, mr) Then
                    mr = CA.MetadataReference.CreateFromFile(found)
                    _refCache(found) = mr
                End If
                refs.Add(mr)
            End SyncLock
        Next
        If results.Errors.Count > 0 Then
            results.NativeCompilerReturnValue = 1
            Return results
        End If

        Dim tree As CA.SyntaxTree = RoslynVB.VisualBasicSyntaxTree.ParseText(source, CType(cl.ParseOptions, RoslynVB.VisualBasicParseOptions))
        Dim name As String = If(String.IsNullOrEmpty(params.OutputAssembly), "script_" & Guid.NewGuid().ToString("N"), Path.GetFileNameWithoutExtension(params.OutputAssembly))
        Dim comp As RoslynVB.VisualBasicCompilation = RoslynVB.VisualBasicCompilation.Create(name, {tree}, refs, CType(cl.CompilationOptions, RoslynVB.VisualBasicCompilationOptions))
        Using image As New MemoryStream
            Dim emitted As CA.Emit.EmitResult = comp.Emit(image)
            For Each d As CA.Diagnostic In emitted.Diagnostics
                If d.Severity = CA.DiagnosticSeverity.Error Then AddError(results, d)
            Next
            If Not emitted.Success Then
                results.NativeCompilerReturnValue = 1
                Return results
            End If
            If params.GenerateInMemory OrElse String.IsNullOrEmpty(params.OutputAssembly) Then
                results.CompiledAssembly = Assembly.Load(image.ToArray())
            Else
                File.WriteAllBytes(params.OutputAssembly, image.ToArray())
                results.PathToAssembly = params.OutputAssembly
            End If
        End Using
        results.NativeCompilerReturnValue = 0
        Return results
    End Function

    ''' <summary>
    ''' A reference as the compiler would find it: a path as it stands, else a bare name in the
    ''' runtime's folder, its Facades folder or the program's folder. "" when none exists.
    ''' </summary>
    Private Function FindReference(ByVal r As String, ByVal sdkDir As String) As String
        If String.IsNullOrEmpty(r) Then Return ""
        If Path.DirectorySeparatorChar = "/"c Then r = r.Replace("\"c, "/"c)
        If File.Exists(r) Then Return Path.GetFullPath(r)
        If Path.IsPathRooted(r) Then Return ""
        Dim names As String() = If(r.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) OrElse r.EndsWith(".exe", StringComparison.OrdinalIgnoreCase), {r}, {r, r & ".dll"})
        For Each dir As String In {sdkDir, Path.Combine(sdkDir, "Facades"), AppDomain.CurrentDomain.BaseDirectory}
            For Each n As String In names
                Dim p As String = Path.Combine(dir, n)
                If File.Exists(p) Then Return Path.GetFullPath(p)
            Next
        Next
        Return ""
    End Function

    Private Sub AddError(ByVal results As CompilerResults, ByVal d As CA.Diagnostic)
        Dim span As CA.FileLinePositionSpan = d.Location.GetLineSpan()
        Dim e As New CompilerError(If(span.Path, ""), span.StartLinePosition.Line + 1, span.StartLinePosition.Character + 1, d.Id, d.GetMessage())
        e.IsWarning = d.Severity <> CA.DiagnosticSeverity.Error
        results.Errors.Add(e)
    End Sub

End Module
