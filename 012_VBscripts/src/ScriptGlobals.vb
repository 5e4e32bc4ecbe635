Imports HomeSeerAPI
Imports HomeSeer.PluginSdk

''' <summary>
''' What the script engine gives every script class: the API objects under the names the scripts
''' use, hs (the legacy API) and hs4 (the plug-in SDK controller). The core's engine compiles each
''' script file with a module like this one beside it and sets both before the script runs
''' (clsRunVBNetScript, ScriptShapes.ClassShapedVB). This file is not a script: it only lets this
''' project compile the scripts as the engine does.
''' </summary>
Public Module ScriptGlobals
    Public hs As IHSApplication
    Public hs4 As IHsController
End Module
