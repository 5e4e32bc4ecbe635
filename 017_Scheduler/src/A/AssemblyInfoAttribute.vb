' Tags the assembly with a version and build string ending in True or False, picked by whether
' DEBUG is defined, through the attribute class declared below.
Imports Scheduler
#If DEBUG Then
#Const Debug = True
#Else
#Const Debug = False
#End If

#Const Build = "30_1"

#If Debug Then
<Assembly: A.AssemblyInfoAttribute("Scheduler v3.0 Build:30.1 True")>
#Else
<Assembly: A.AssemblyInfoAttribute("Scheduler v3.0 Build:30.1 False")>
#End If

Namespace Global.A
Friend Class AssemblyInfoAttribute
    Inherits Attribute
    Public Sub New(ByVal str As String)
        MyBase.New()
    End Sub
End Class

End Namespace
