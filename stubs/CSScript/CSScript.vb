' Stand-in for the CS-Script library (CSScriptLibrary): its evaluator compiles C# text in memory
' through Roslyn (NuGet Microsoft.CodeAnalysis.CSharp) and hands back an instance of the first
' class in it. The code may use every assembly of the calling AppDomain and what they reference.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.CSharp
Imports Microsoft.CodeAnalysis.CSharp.Syntax

''' <summary>
''' CSScript.Evaluator hands out one shared CSharpEvaluator. Its LoadCode compiles against
''' references gathered on every call from the loaded assemblies and their references, with each
''' file's MetadataReference cached by path. It then picks the first class declared at the top level
''' or inside a namespace, never a nested one, and creates it from the loaded image by its
''' namespace-qualified metadata name.
''' </summary>
Public Class CSScript

    Private Shared ReadOnly _evaluator As New CSharpEvaluator

    Public Shared ReadOnly Property Evaluator As CSharpEvaluator
        Get
            Return _evaluator
        End Get
    End Property
End Class

Public Class CSharpEvaluator

    Private Shared ReadOnly _cache As New Dictionary(Of String, MetadataReference)(StringComparer.Ordinal)

    ''' <summary>
    ''' Compiles the C# text and returns a new instance of its first top-level class. A compile
    ''' error raises an exception whose message is the compiler's error list.
    ''' </summary>
    Public Function LoadCode(scriptText As String) As Object
        Dim tree As SyntaxTree = CSharpSyntaxTree.ParseText(scriptText)
        Dim compilation As CSharpCompilation = CSharpCompilation.Create(
            "script_" & Guid.NewGuid().ToString("N"), {tree}, References(),
            New CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary))

        Using image As New MemoryStream
            Dim result As Emit.EmitResult = compilation.Emit(image)
            If Not result.Success Then
                Dim errors As IEnumerable(Of String) =
                    From d In result.Diagnostics Where d.Severity = DiagnosticSeverity.Error Select Text = d.ToString()
                Throw New InvalidOperationException(String.Join(Environment.NewLine, errors))
            End If

            Dim first As ClassDeclarationSyntax = tree.GetRoot().DescendantNodes(
                Function(n) TypeOf n Is CompilationUnitSyntax OrElse TypeOf n Is BaseNamespaceDeclarationSyntax).
                OfType(Of ClassDeclarationSyntax)().FirstOrDefault()
            If first Is Nothing Then Throw New InvalidOperationException("The script holds no class")
            Dim symbol As INamedTypeSymbol = compilation.GetSemanticModel(tree).GetDeclaredSymbol(first)
            Dim name As String = symbol.MetadataName
            If Not symbol.ContainingNamespace.IsGlobalNamespace Then name = symbol.ContainingNamespace.ToDisplayString() & "." & name

            Dim asm As Assembly = Assembly.Load(image.ToArray())
            Return Activator.CreateInstance(asm.GetType(name, True))
        End Using
    End Function

    ''' <summary>The assemblies loaded in this AppDomain, those they reference, and netstandard.</summary>
    Private Shared Function References() As List(Of MetadataReference)
        Dim byName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim loaded As Assembly() = AppDomain.CurrentDomain.GetAssemblies()
        For Each a As Assembly In loaded
            AddAssembly(byName, a)
        Next
        For Each a As Assembly In loaded
            If a.IsDynamic Then Continue For
            For Each r As AssemblyName In a.GetReferencedAssemblies()
                If byName.ContainsKey(r.Name) Then Continue For
                Try
                    AddAssembly(byName, Assembly.Load(r))
                Catch ex As Exception
                End Try
            Next
        Next
        Dim facade As String = Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "Facades", "netstandard.dll")
        If Not byName.ContainsKey("netstandard") AndAlso File.Exists(facade) Then byName("netstandard") = facade

        Dim list As New List(Of MetadataReference)
        SyncLock _cache
            For Each location As String In byName.Values
                Dim ref As MetadataReference = Nothing
                If Not _cache.TryGetValue(location, ref) Then
                    ref = MetadataReference.CreateFromFile(location)
                    _cache(location) = ref
                End If
                list.Add(ref)
            Next
        End SyncLock
        Return list
    End Function

    Private Shared Sub AddAssembly(byName As Dictionary(Of String, String), a As Assembly)
        If a.IsDynamic OrElse String.IsNullOrEmpty(a.Location) OrElse Not File.Exists(a.Location) Then Exit Sub
        Dim name As String = a.GetName().Name
        If Not byName.ContainsKey(name) Then byName(name) = a.Location
    End Sub
End Class
