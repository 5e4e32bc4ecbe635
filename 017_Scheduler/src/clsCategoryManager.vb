Imports System.Collections.Concurrent
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The device categories (Global_Vars2.gCategories): named groups of devices, each with an image
''' and a generated id (guid), shown on the device pages and used by the device filters and the
''' search. A category lists its devices by reference (ExplicitIncludeList). The categories are kept
''' in categories.json in the configuration's data folder (beside devices.json and events.json) and
''' written after every change.
''' </summary>
Public Class clsCategoryManager

    ''' <summary>
    ''' One category.
    ''' </summary>
    <Serializable()>
    Public Class category
        Public Name As String = ""
        Public guid As String = System.Guid.NewGuid.ToString
        Public image As String = ""
        Public ExplicitIncludeList As New List(Of Integer)
    End Class

    Private Const CategoryFileName As String = "categories.json"
    Private Const DefaultImage As String = "folder.svg"

    ''' <summary>
    ''' Every category, keyed by its guid. The old database importer replaces it as a whole.
    ''' </summary>
    Public AllCategories As New ConcurrentDictionary(Of String, category)

    Private ReadOnly FileLock As New Object

    Private Function CategoryFile() As String
        Return FixPath(gExePath & "\Data\" & Path.GetFileName(If(gConfigFilename, "")) & "\" & CategoryFileName)
    End Function

    ''' <summary>
    ''' Reads the categories of the loaded configuration; with no file yet, the default categories
    ''' are put in.
    ''' </summary>
    Public Sub LoadCategories()
        Dim loaded As List(Of category) = Nothing
        SyncLock FileLock
            Try
                Dim f As String = CategoryFile()
                If File.Exists(f) Then loaded = JsonConvert.DeserializeObject(Of List(Of category))(File.ReadAllText(f))
            Catch ex As Exception
                WriteMon("Error", "Unable to read the categories file: " & ex.Message, "", 0, "BravoBex", 0, True)
                loaded = Nothing
            End Try
        End SyncLock
        Dim d As New ConcurrentDictionary(Of String, category)
        If loaded IsNot Nothing Then
            For Each c As category In loaded
                If c Is Nothing OrElse String.IsNullOrEmpty(c.Name) Then Continue For
                If String.IsNullOrEmpty(c.guid) Then c.guid = System.Guid.NewGuid.ToString
                If c.ExplicitIncludeList Is Nothing Then c.ExplicitIncludeList = New List(Of Integer)
                d(c.guid) = c
            Next
        End If
        AllCategories = d
        If loaded Is Nothing Then DefaultCategories()
    End Sub

    ''' <summary>
    ''' Writes the categories to the configuration's data folder.
    ''' </summary>
    Private Sub SaveCategories()
        SyncLock FileLock
            Try
                Dim f As String = CategoryFile()
                Dim dir As String = Path.GetDirectoryName(f)
                If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                File.WriteAllText(f, JsonConvert.SerializeObject(New List(Of category)(AllCategories.Values), Formatting.Indented))
            Catch ex As Exception
                WriteMon("Error", "Unable to save the categories file: " & ex.Message, "", 0, "BravoBex", 0, True)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Puts in the categories a new configuration starts with.
    ''' </summary>
    Public Sub DefaultCategories()
        For Each n As String In New String() {"Lighting", "Climate", "Security", "Energy", "Sensors"}
            AddCategoryByName(n, DefaultImage)
        Next
    End Sub

    ''' <summary>
    ''' Adds a category and returns its guid. When a category of that name (case ignored) exists,
    ''' its guid is returned and Image is not used. "" for an empty name.
    ''' </summary>
    Public Function AddCategoryByName(ByVal Name As String, ByVal Image As String) As String
        If Name Is Nothing OrElse Name.Trim = "" Then Return ""
        Dim existing As category = GetCategoryByName(Name)
        If existing IsNot Nothing Then Return existing.guid
        Dim c As New category
        c.Name = Name.Trim
        c.image = If(Image, "")
        AllCategories(c.guid) = c
        SaveCategories()
        Return c.guid
    End Function

    Public Function GetCategoryByGUID(ByVal guid As String) As category
        If guid Is Nothing Then Return Nothing
        Dim c As category = Nothing
        AllCategories.TryGetValue(guid, c)
        Return c
    End Function

    Public Function GetCategoryByName(ByVal Name As String) As category
        If Name Is Nothing Then Return Nothing
        For Each c As category In AllCategories.Values
            If String.Equals(c.Name, Name.Trim, StringComparison.OrdinalIgnoreCase) Then Return c
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The names of every category, in name order.
    ''' </summary>
    Public Function GetAllCategories() As String()
        Dim l As New List(Of String)
        For Each c As category In AllCategories.Values
            l.Add(c.Name)
        Next
        l.Sort(StringComparer.OrdinalIgnoreCase)
        Return l.ToArray
    End Function

    ''' <summary>
    ''' Every category as guid and name.
    ''' </summary>
    Public Function GetAllCategoriesByID() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each c As category In AllCategories.Values
            d(c.guid) = c.Name
        Next
        Return d
    End Function

    ''' <summary>
    ''' Every category in name order, keyed by name, for the web templates.
    ''' </summary>
    Public Function GetAllCategoriesSorted() As System.Collections.Specialized.OrderedDictionary
        Dim l As New List(Of category)(AllCategories.Values)
        l.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
        Dim d As New System.Collections.Specialized.OrderedDictionary
        For Each c As category In l
            If Not d.Contains(c.Name) Then d.Add(c.Name, c)
        Next
        Return d
    End Function

    ''' <summary>
    ''' The names of the categories the device is in, in name order.
    ''' </summary>
    Public Function GetCategoriesForDevice(ByVal dvRef As Integer) As String()
        Dim l As New List(Of String)
        For Each c As category In AllCategories.Values
            If c.ExplicitIncludeList IsNot Nothing AndAlso c.ExplicitIncludeList.Contains(dvRef) Then l.Add(c.Name)
        Next
        l.Sort(StringComparer.OrdinalIgnoreCase)
        Return l.ToArray
    End Function

    ''' <summary>
    ''' True when the device is in a category whose name is Phrase, or contains it when PartialMatch
    ''' is set (case ignored).
    ''' </summary>
    Public Function CategoryMatch(ByVal dvRef As Integer, ByVal Phrase As String, ByVal PartialMatch As Boolean) As Boolean
        If Phrase Is Nothing Then Return False
        For Each n As String In GetCategoriesForDevice(dvRef)
            If PartialMatch Then
                If n.IndexOf(Phrase, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            ElseIf String.Equals(n, Phrase, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Puts the device in the category named Name; the category is made when it does not exist.
    ''' </summary>
    Public Sub AddCategoryToDevice(ByVal dvRef As Integer, ByVal Name As String)
        If Name Is Nothing OrElse Name.Trim = "" Then Exit Sub
        Dim c As category = GetCategoryByName(Name)
        If c Is Nothing Then
            AddCategoryByName(Name, DefaultImage)
            c = GetCategoryByName(Name)
            If c Is Nothing Then Exit Sub
        End If
        SyncLock c
            If c.ExplicitIncludeList Is Nothing Then c.ExplicitIncludeList = New List(Of Integer)
            If c.ExplicitIncludeList.Contains(dvRef) Then Exit Sub
            c.ExplicitIncludeList.Add(dvRef)
        End SyncLock
        SaveCategories()
    End Sub

    Public Sub RemoveCategoryFromDevice(ByVal dvRef As Integer, ByVal Name As String)
        Dim c As category = GetCategoryByName(Name)
        If c Is Nothing OrElse c.ExplicitIncludeList Is Nothing Then Exit Sub
        Dim removed As Boolean
        SyncLock c
            removed = c.ExplicitIncludeList.Remove(dvRef)
        End SyncLock
        If removed Then SaveCategories()
    End Sub

    Public Sub RemoveAllCategoriesFromDevice(ByVal dvRef As Integer)
        Dim removed As Boolean = False
        For Each c As category In AllCategories.Values
            If c.ExplicitIncludeList Is Nothing Then Continue For
            SyncLock c
                If c.ExplicitIncludeList.RemoveAll(Function(r) r = dvRef) > 0 Then removed = True
            End SyncLock
        Next
        If removed Then SaveCategories()
    End Sub

    Public Sub DeleteCategoryUsingGUID(ByVal guid As String)
        If guid Is Nothing Then Exit Sub
        Dim c As category = Nothing
        If AllCategories.TryRemove(guid, c) Then SaveCategories()
    End Sub

    Public Sub DeleteCategoryUsingName(ByVal Name As String)
        Dim c As category = GetCategoryByName(Name)
        If c IsNot Nothing Then DeleteCategoryUsingGUID(c.guid)
    End Sub

    Public Sub RenameCategoryUsingGUID(ByVal NewName As String, ByVal guid As String)
        If NewName Is Nothing OrElse NewName.Trim = "" Then Exit Sub
        Dim c As category = GetCategoryByGUID(guid)
        If c Is Nothing Then Exit Sub
        c.Name = NewName.Trim
        SaveCategories()
    End Sub

    Public Sub SetImageForCategoryByGUID(ByVal Image As String, ByVal guid As String)
        Dim c As category = GetCategoryByGUID(guid)
        If c Is Nothing Then Exit Sub
        c.image = If(Image, "")
        SaveCategories()
    End Sub

    Public Sub SetImageForCategoryByName(ByVal Name As String, ByVal Image As String)
        Dim c As category = GetCategoryByName(Name)
        If c Is Nothing Then Exit Sub
        c.image = If(Image, "")
        SaveCategories()
    End Sub

End Class
