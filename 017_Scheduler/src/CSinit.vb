Imports HomeSeerAPI
Imports HomeSeer.PluginSdk

Namespace Global.CSscripts

    ''' <summary>
    ''' The API objects for class-shaped C# scripts, which read them in their field initialisers
    ''' (hs = CSscripts.CSinit.hsobject, hs4 = CSscripts.CSinit.hs4object). The C# script engine
    ''' sets both just before it makes the script's class (ScriptShapes.LoadClassShapedCS).
    ''' </summary>
    Public Class CSinit
        Public Shared hsobject As IHSApplication
        Public Shared hs4object As IHsController
    End Class

End Namespace
