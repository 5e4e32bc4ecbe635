' Builds the category management page: a table with one row per category showing its name, a
' thumbnail, an image picker and uploader, and a delete button. It also handles the postbacks
' those controls send. GetPage renders the table through AddRow. postBackProc then dispatches on
' whichever posted field is present: "action" from a submitted form or upload, "dir" from the
' client-side file tree asking for a directory listing, or "id" from a clicked button. Button
' clicks answer either by queuing dialog HTML into divToUpdate with an "opendialog" command, or by
' queuing a "newpage" command that reloads this page so the table shows the change. The empty
' "textinputdialog" div written by GetPage is the shared target for both the new-category form and
' the image selection dialog.
Imports System.IO
Imports System.Text
Imports System.Web
Imports Scheduler.Classes
Imports Scheduler.clsJQuery
Imports PageBuilderAndMenu

''' <summary>
''' Works through inherited state (body text, divToUpdate, pageCommands) that GetPage and
''' postBackProc fill before the base class produces the response.
''' </summary>
Public Class Web_UI_CategoriesDisplay
    Inherits clsPageBuilder


    Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Sent back in every "newpage" command so the browser reloads this same page after a change,
    ''' and passed as the postback page of both dialogs.
    ''' </summary>
    Public Const PAGE_NAME As String = "categories"

    ''' <summary>
    ''' Returns the complete web page node that is requested by the user.
    ''' </summary>
    ''' <param name="state">State instance passed from the web server.</param>
    ''' <param name="queryString">For GET pages, the query string.</param>
    ''' <returns>String containing the generated web page.</returns>
    Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim stb As StringBuilder = New StringBuilder

        reset()

        ' Set before any control is built, because the buttons, uploader and dialogs rendered
        ' below are jQuery controls.
        UsesJqAll = True
        ' Create Confirmation Dialog
        stb.Append(clsPageBuilder.DivStart("textinputdialog", ""))
        stb.Append(clsPageBuilder.DivEnd)

        stb.Append(AddTitleBar(sOEMProduct & " Category Management", state.UserName))

        ' The early return means guests get only the title bar and the notice, and no form or
        ' per-category control is ever sent to them.
        If Global_Utils.CheckUserAccess(1) Then ' if web user, don't let them access admin stuff
            stb.Append("<b>Web guests cannot access this page</b>")
            AddBody(stb.ToString)
            Return BuildPage()
        End If

        Try

            ' controls
            stb.Append(clsPageBuilder.FormStart("Cat_Form", "Cat_Form", "post"))

            stb.Append(Web_UI_Util.HTML_StartTable())

            stb.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 8, HTML_Align.LEFT, True) & vbCrLf)
            stb.Append("Categories")

            stb.Append(Web_UI_Util.AddNBSP(4) & vbCrLf)

            ' A click posts back with id "add_category", which postBackProc answers by loading the
            ' new-category form into the dialog div.
            Dim b As clsJQuery.jqButton = New clsJQuery.jqButton("add_category", "", PageName, False)
            b.imagePathNormal = "\images\HomeSeer\ui\Add.png"
            b.toolTip = "Add a New Category"
            stb.Append(b.Build())

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , , , "width: 150px;"))
            stb.Append("Category")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , , , "width: 32px;"))
            stb.Append("Image")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1, , , , "width: 150px;"))
            stb.Append("Edit Image")
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn"))
            stb.Append("Manage")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' Adds one row per entry in gCategories.AllCategories, in the collection's enumeration
            ' order. With no categories, only the two header rows are sent.
            For Each kvp As KeyValuePair(Of String, clsCategoryManager.category) In gCategories.AllCategories
                Dim cat As clsCategoryManager.category = kvp.Value
                AddRow(stb, cat)
            Next

            stb.Append("</table>" & vbCrLf) ' end of table

            stb.Append(clsPageBuilder.FormEnd)

        Catch ex As Exception
            ' The error is logged and its message is appended to the page, so the user gets
            ' whatever part of the table was built followed by the message, instead of a failed
            ' request.
            Console.WriteLine("Error in categories GetPage: " & ex.Message)
            stb.Append(ex.Message)
        End Try

        AddBody(stb.ToString)
        Return BuildPage()
    End Function


    ''' <summary>
    ''' Builds using the class instance and returns the new row
    ''' </summary>
    ''' <param name="stb">String builder instance.</param>
    Private Sub AddRow(ByRef stb As StringBuilder, ByVal cat As clsCategoryManager.category)
        ' An exception is only logged, leaving the row as far as it got, and GetPage carries on
        ' with the next category.
        Try
            stb.Append(Web_UI_Util.HTML_StartRow)

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell"))
            If cat IsNot Nothing Then
                ' Name
                stb.Append(HttpUtility.HtmlEncode(cat.Name))
            End If
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell"))
            Dim imageurl As String = ""
            ' Picks the thumbnail in this order: the category's stored image file, then a file
            ' named after the lower-cased category name with .png, .gif, then .jpg. For a category
            ' "Lights" with no usable stored image, images\Categories\lights.png is tried first.
            ' An empty stored image makes the first test name the folder itself, which File.Exists
            ' reports as false. If nothing matches, the cell stays empty.
            If File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\images\Categories\" & cat.image)) Then
                imageurl = "images\Categories\" & cat.image
            Else
                Dim png As String = "images\Categories\" & cat.Name.ToLower & ".png"
                Dim gif As String = "images\Categories\" & cat.Name.ToLower & ".gif"
                Dim jpg As String = "images\Categories\" & cat.Name.ToLower & ".jpg"
                If File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\" & png)) Then
                    imageurl = png
                ElseIf File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\" & gif)) Then
                    imageurl = gif
                ElseIf File.Exists(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\" & jpg)) Then
                    imageurl = jpg
                End If
            End If
            If imageurl <> "" Then
                stb.Append("<img style='max-width:32px; max-height:32px;'  src=""" & imageurl & """/>")
            End If

            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell"))
            ' The id carries the category guid after the nine-character "catimage_" prefix;
            ' postBackProc strips that prefix to find the category and open the file selection
            ' dialog.
            Dim bb As clsJQuery.jqButton = New clsJQuery.jqButton("catimage_" & cat.guid, "Select", PAGE_NAME, True)
            stb.Append(bb.Build)
            ' The upload posts back action "uploadfile" plus the guid, and postBackProc finds the
            ' temporary and original file names in fields named "CatFileUpload_" & guid &
            ' "_Temp_File"/"_Original_File", so this id and those field names must stay in step.
            Dim upl As clsJQuery.jqFileUploader = New clsJQuery.jqFileUploader("CatFileUpload_" & cat.guid, PageName)
            upl.width = 90
            upl.label = "Upload"
            upl.acceptFiles = "image/*"
            upl.allowMultipleFiles = False
            upl.AddExtension(".png")
            upl.AddExtension(".gif")
            upl.AddExtension(".jpg")
            upl.values.Add("guid", cat.guid)
            upl.values.Add("action", "uploadfile")
            stb.Append(upl.Build())
            stb.Append("</td>")

            stb.Append(Web_UI_Util.HTML_StartCell("tablecell"))
            ' postBackProc takes everything after the four-character "del_" prefix as the guid of
            ' the category to delete.
            Dim b2 As clsJQuery.jqButton = New clsJQuery.jqButton("del_" & cat.guid, "", PageName, False)
            b2.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
            b2.toolTip = "Delete this Category"
            stb.Append(b2.Build())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        Catch ex As Exception
            Console.WriteLine("Error in categories AddRow: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a drop list headed by "Not Used" (value "0"), followed by every category that
    ''' resolves by name, each with value "guid_" plus its guid. The entry whose name equals
    ''' cat.Name is preselected. Putting order in the id keeps several such lists on one page
    ''' distinct.
    ''' </summary>
    Private Function BuildCategoryDrop(ByVal order As Integer, cat As clsCategoryManager.category) As clsJQuery.jqDropList
        Dim dl As New clsJQuery.jqDropList("dl_name_" & order.ToString, PageName, False)

        Dim allcats() As String = gCategories.GetAllCategories

        ' Starts False by the language default, so "Not Used" is never preselected.
        Dim isSelected As Boolean
        dl.AddItem("Not Used", "0", isSelected)

        If allcats IsNot Nothing Then
            For i = 0 To allcats.Count - 1
                If allcats(i) = cat.Name Then isSelected = True Else isSelected = False
                ' A name returned by GetAllCategories that no longer resolves to a category is
                ' skipped instead of listed.
                Dim mycat As clsCategoryManager.category = gCategories.GetCategoryByName(allcats(i))
                If mycat IsNot Nothing Then
                    dl.AddItem(mycat.Name, "guid_" & mycat.guid, isSelected)
                End If
            Next
        End If

        Return dl

    End Function

    ''' <summary>
    ''' Process the postback
    ''' </summary>
    ''' <param name="state">State object instance passed from the web server.</param>
    ''' <param name="Data">String containing data posted from the browser.</param>
    ''' <returns>A string to return to the web server.</returns>
    Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String

        Dim parts As Collections.Specialized.NameValueCollection
        parts = HttpUtility.ParseQueryString(Data)
        Dim cat As clsCategoryManager.category = Nothing

        If parts("action") IsNot Nothing Then
            Select Case parts("action")

                Case "uploadfile"
                    ' file uploaded
                    Dim guid As String = parts("guid")
                    ' Only the final name component of both posted values is used, so the copy
                    ' always reads from gExePath\temp and always writes into
                    ' html\images\Categories.
                    Dim filepath As String = parts("CatFileUpload_" & guid & "_Temp_File")
                    Dim filename As String = System.IO.Path.GetFileName(parts("CatFileUpload_" & guid & "_Original_File"))
                    Try
                        ' File.Copy is called without overwrite, so uploading a name that already
                        ' exists in the folder throws. The user sees that through "popmessage",
                        ' and the category keeps its previous image.
                        File.Copy(FixPath(gExePath & "\temp\" & System.IO.Path.GetFileName(filepath)), gExePath & "\html\images\Categories\" & filename)
                        cat = gCategories.GetCategoryByGUID(guid)
                        If cat IsNot Nothing Then
                            cat.image = filename
                        End If
                    Catch ex As Exception
                        pageCommands.Add("popmessage", "Error uploading file: " & ex.Message)
                    End Try
                    ' Queued whether the copy succeeded or not, so the table is redrawn in both
                    ' cases.
                    pageCommands.Add("newpage", PAGE_NAME)
                Case "newcategory"
                    Dim newcat As String = parts("category")
                    ' An empty or missing name leaves the Select without adding anything or
                    ' queuing a reload.
                    If newcat Is Nothing OrElse newcat = "" Then
                        Exit Select
                    End If
                    gCategories.AddCategoryByName(newcat, "")
                    pageCommands.Add("newpage", PAGE_NAME)
                Case "setcatimage"
                    Dim path As String = parts("path")
                    ' The posted value is whatever the dialog's text box held, e.g.
                    ' "images/Categories/lights.png". Only "lights.png" is stored, so AddRow finds
                    ' it only if it sits in the Categories folder.
                    path = System.IO.Path.GetFileName(path)
                    Dim guid As String = parts("guid")
                    cat = gCategories.GetCategoryByGUID(guid)
                    ' An unknown guid changes nothing and queues no reload.
                    If cat IsNot Nothing Then
                        gCategories.SetImageForCategoryByName(cat.Name, path)
                        pageCommands.Add("newpage", PAGE_NAME)
                    End If
            End Select
        End If

        ' Answers a listing request from the file tree built in BuildAndShowFileSelectionDialog
        ' with a hidden <ul>: subdirectories first, then files matching each comma-separated
        ' pattern in ext, which defaults to "*.*".
        If parts("dir") <> "" Then
            ' dir post back
            Dim sb As New StringBuilder
            Dim ext As String = "*.*"
            Dim dir As String = parts("dir")
            If parts("ext") <> "" Then ext = HttpUtility.UrlDecode(parts("ext"))
            Dim di As DirectoryInfo = Nothing
            Try
                di = New DirectoryInfo(FixPath(dir))
                Dim root As String = New DirectoryInfo(FixPath("html/images/Categories/")).FullName
                ' Both paths get a trailing separator before the prefix test. A directory outside
                ' html/images/Categories, including a sibling such as "CategoriesOld" whose name
                ' merely starts the same, therefore gets an empty list.
                If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar) Then root &= System.IO.Path.DirectorySeparatorChar
                Dim full As String = di.FullName
                If Not full.EndsWith(System.IO.Path.DirectorySeparatorChar) Then full &= System.IO.Path.DirectorySeparatorChar
                If Not full.StartsWith(root, StringComparison.Ordinal) Then
                    Return "<ul class=""jqueryFileTree"" style=""display: none;""></ul>" & vbCrLf
                End If
                sb.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" & vbLf)
                For Each subdir As DirectoryInfo In di.GetDirectories()
                    ' The rel value is the requested dir plus the subfolder name and "/", which
                    ' the tree posts back as the next "dir" when the folder is expanded.
                    sb.Append(vbTab & "<li class=""directory collapsed""><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(dir & subdir.Name & "/") & """>" & HttpUtility.HtmlEncode(subdir.Name) & "</a></li>" & vbLf)
                Next
            Catch ex As Exception
                Return "<ul class=""jqueryFileTree"" style=""display: none;""></ul>" & vbCrLf
            End Try
            ' GetFiles runs once per pattern, and results are appended in pattern order.
            For Each filter As String In Split(ext, ",")
                For Each fi As FileInfo In di.GetFiles(filter)
                    Dim fileext As String = ""
                    ' For "Photo.PNG" the extension ".PNG" becomes "png" and then "*png", giving
                    ' the class "ext_*png". A name with no extension, or a bare ".", gets an empty
                    ' class suffix.
                    If fi.Extension.Length > 1 Then
                        fileext = fi.Extension.Substring(1).ToLower
                        If Not fileext.StartsWith("*") Then
                            fileext = "*" & fileext
                        End If
                    End If
                    Dim rel As String = dir
                    ' Files whose names contain "_64_64" are left out of the listing.
                    If Not fi.Name.Contains("_64_64") Then
                        sb.Append(vbTab & "<li class=""file ext_" & HttpUtility.HtmlAttributeEncode(fileext) & """><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(rel & fi.Name) & """>" & HttpUtility.HtmlEncode(fi.Name) & "</a></li>" & vbLf)
                    End If
                Next
            Next
            sb.Append("</ul>" & vbCrLf)
            Return sb.ToString
        End If

        If parts("id") IsNot Nothing Then
            Try
                Dim id As String = parts("id")
                If id = "add_category" Then
                    Dim stb As New StringBuilder
                    stb.Append(clsPageBuilder.FormStart("newcategory", "controlform", "post"))
                    ' The hidden action field makes the Submit post back action=newcategory
                    ' together with the "category" text box, which the "newcategory" case above
                    ' handles.
                    stb.Append("<input name='action' value='newcategory' type='hidden'>")
                    stb.Append(Web_UI_Util.FormTextBox("Category:", "category", "", 40))
                    stb.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "New Category", "Submit"))
                    stb.Append(clsPageBuilder.FormEnd)

                    divToUpdate.Add("textinputdialog", stb.ToString)
                    pageCommands.Add("opendialog", "textinputdialog")
                ElseIf id.StartsWith("del_") Then
                    Dim guid As String = id.Substring(4)
                    cat = gCategories.GetCategoryByGUID(guid)
                    gCategories.DeleteCategoryUsingName(cat.Name)
                    pageCommands.Add("newpage", PAGE_NAME)
                ElseIf id.StartsWith("catimage_") Then
                    Dim guid As String = id.Substring(9)
                    ' These pairs become hidden inputs in the dialog form, so its Submit posts
                    ' action=setcatimage with the guid, handled by the "setcatimage" case above.
                    Dim kvc As clsPageBuilder.clsKeyValueCollection = New clsPageBuilder.clsKeyValueCollection
                    kvc.Add("action", "setcatimage")
                    kvc.Add("guid", guid)
                    Dim path As String = ""
                    cat = gCategories.GetCategoryByGUID(guid)
                    If cat IsNot Nothing Then path = cat.image
                    ' Sizing is disabled, so the 64×64 values are not rendered. The returned
                    ' string is not used, because the dialog is delivered through divToUpdate and
                    ' pageCommands.
                    BuildAndShowFileSelectionDialog(path, "textinputdialog", PAGE_NAME, kvc, 64, 64, False)
                End If
            Catch ex As Exception
            End Try
        End If

        ' Reached after any action or id handling; only a "dir" request returns earlier with its
        ' own listing.
        Return MyBase.postBackProc(state, Data)
    End Function


    ''' <summary>
    ''' Loads an image-picker form into dialogDIV and queues "opendialog" for it, always returning
    ''' an empty string. The form holds hidden inputs from values, a path text box, an optional size
    ''' pair, a preview image and a file tree.
    ''' </summary>
    Private Function BuildAndShowFileSelectionDialog(ByVal path As String, dialogDIV As String, page As String, ByVal values As clsPageBuilder.clsKeyValueCollection, size_width As String, size_height As String, enablesizing As Boolean) As String
        Dim stb As New StringBuilder
        path = path.Replace("\", "/")
        stb.Append("<script>" & vbCrLf)
        stb.Append("$(function() {" & vbCrLf)
        ' The tree posts "dir" requests back to the "categories" page, rooted at
        ' html/images/Categories/. Picking a file strips the leading "html/", e.g.
        ' "html/images/Categories/a.png" becomes "images/Categories/a.png", then writes the result
        ' into the path box and the preview.
        stb.Append("$('#files').fileTree({ root: 'html/images/Categories/',script: 'categories'  }, function(file) {" & vbCrLf)
        stb.Append(" file=file.replace('html/','');" & vbCrLf)
        stb.Append(" $('#_filepath').val(file);" & vbCrLf)
        stb.Append(" $('#image').attr('src', file);" & vbCrLf)
        stb.Append(" });" & vbCrLf)
        stb.Append("});" & vbCrLf)
        stb.Append("</script>" & vbCrLf)
        stb.Append(FormStart("fileselectiondialog", "controlform", "post"))

        If path = "" Then path = "/"
        Dim kvp As clsPageBuilder.clsKeyValue
        If values IsNot Nothing Then
            For Each kvp In values.col
                stb.Append("<input  name='" & kvp.Key & "' value='" & kvp.Value & "' type='hidden'>")
            Next
        End If

        stb.Append("Note: Select image from file system or enter a URL.<br><br>")

        ' Gives a path relative to the html folder. A stored "lights.png" becomes
        ' "images\Categories\lights.png", "html/images/x.png" is cut to "images/x.png", and an
        ' empty path becomes "/" and then "images\Categories\/".
        If path.Contains("images") Then
            path = path.Substring(path.IndexOf("images"))
        Else
            path = "images\Categories\" & path
        End If
        stb.Append("<input id='_filepath' name='path' size=60 value='" & path & "'>")
        If enablesizing Then
            stb.Append("<br>Image Width:<br>")
            stb.Append("<input id='_sizewidth' name='sizewidth' value='" & size_width & "'>")
            stb.Append("<br>Image Height:<br>")
            stb.Append("<input id='_sizeheight' name='sizeheight' value='" & size_height & "'>")
        End If
        stb.Append("<br><br>")

        If path <> "" Then
            ' check for existing file
            If Not File.Exists(FixPath(gExePath & "\html\" & path)) Then
                path = "images\HomeSeer\status\unknown.png"
            End If

            stb.Append("<img id='image' class='filetree-image' style='max-width:64px; max-height:64px;'  src=""" & path & """/>")
        End If
        stb.Append("<br><br>")

        ' The file tree script above renders into this div by its "files" id.
        stb.Append(DivStart("files", "class='filetreeview'"))
        stb.Append(clsPageBuilder.DivEnd)

        stb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, PAGE_NAME, "", "Select Image", "Submit"))

        stb.Append(clsPageBuilder.FormEnd)
        divToUpdate.Add(dialogDIV, stb.ToString)
        pageCommands.Add("opendialog", dialogDIV)

        Return ""

    End Function


End Class
