' JsonZWScene copies a clsZWScene's settings into private fields tagged for Json.NET and back
' again. With OptIn, only the fields marked JsonProperty are written. The scene constructor fills
' the fields when saving. Json.NET fills them through the parameterless constructor when loading.
Imports Newtonsoft.Json

''' <summary>
''' A Z-Wave scene (clsZWScene) as zwscenes.json holds it: its settings, and its device data in the
''' scene's own string form (AllSceneData_String), read back with AllSceneData_Set_String.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Friend Class JsonZWScene
    <JsonProperty("name")> Private mvarSceneName As String = ""
    <JsonProperty("rampRate")> Private mvarRampRate As Integer
    <JsonProperty("includeHS")> Private mvarIncludeHS As Boolean
    <JsonProperty("aspireScene")> Private mvarAspireScene As Integer
    <JsonProperty("homeScene")> Private mvarHomeScene As Integer
    <JsonProperty("inController")> Private mvarInController As Boolean
    <JsonProperty("data")> Private mvarData As String = ""

    Friend Sub New(ByVal scene As clsZWScene)
        mvarSceneName = scene.SceneName
        mvarRampRate = scene.RampRate
        mvarIncludeHS = scene.IncludeHS
        mvarAspireScene = scene.AspireScene
        mvarHomeScene = scene.HomeScene
        mvarInController = scene.InController
        mvarData = scene.AllSceneData_String
    End Sub

    ''' <summary>
    ''' Json.NET builds with this constructor. A key missing from the JSON leaves its field at its
    ''' default.
    ''' </summary>
    <JsonConstructor>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new clsZWScene on each call, with no link back to this object or to the scene it
    ''' was copied from.
    ''' </summary>
    Friend Function GetScene() As clsZWScene
        Dim scene As New clsZWScene
        scene.SceneName = mvarSceneName
        scene.RampRate = mvarRampRate
        scene.IncludeHS = mvarIncludeHS
        scene.AspireScene = mvarAspireScene
        scene.HomeScene = mvarHomeScene
        scene.InController = mvarInController
        scene.AllSceneData_Set_String(mvarData)
        Return scene
    End Function

End Class
