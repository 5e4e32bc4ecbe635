' Renders charts off screen with ZedGraph: the constructor builds a MasterPane of the given size
' holding one untitled GraphPane, with no margins and no master title. Callers read or replace
' that pane through GraphPane, call AxisChange after changing its data so the scales match, then
' take a bitmap from GenerateImage or write a file with SaveToImage.
Imports ZedGraph

Public Class Graph
    Private _masterPane As MasterPane

    Public Sub New(width As Integer, height As Integer)
        Dim rect As Drawing.Rectangle = New Drawing.Rectangle(0, 0, width, height)
        _masterPane = New MasterPane("", rect)
        _masterPane.Margin.All = 0
        _masterPane.Title.IsVisible = False

        Dim title As String = ""
        Dim xTitle As String = ""
        Dim yTitle As String = ""
        Dim myPane As GraphPane = New GraphPane(rect, title, xTitle, yTitle)
        _masterPane.Add(myPane)
    End Sub

    Public Property GraphPane As GraphPane
        Get
            SyncLock Me
                If _masterPane IsNot Nothing AndAlso _masterPane.PaneList.Count > 0 Then
                    ' Only the first pane is exposed; an empty pane list yields Nothing.
                    Return _masterPane(0)
                Else
                    Return Nothing
                End If
            End SyncLock
        End Get
        Set(value As GraphPane)
            SyncLock Me
                If _masterPane IsNot Nothing Then
                    ' Clearing first keeps exactly one pane, the new value, in the list.
                    _masterPane.PaneList.Clear()
                    _masterPane.Add(value)
                End If
            End SyncLock
        End Set
    End Property

    Public Overridable Sub AxisChange()
        SyncLock Me
            If _masterPane Is Nothing Then Exit Sub
            ' Recomputes axis ranges from the current curves; without it, images keep the old
            ' scales.
            _masterPane.AxisChange()
        End SyncLock
    End Sub

    Public Function GenerateImage() As Drawing.Image
        Return _masterPane.GetImage(_masterPane.IsAntiAlias)
    End Function

    Public Sub SaveToImage(FileName As String, Optional ImageType As ImageTypes = ImageTypes.jpeg)
        Dim format As Drawing.Imaging.ImageFormat
        ' Any unlisted value, jpeg included, falls through to Jpeg.
        Select Case ImageType
            Case ImageTypes.bmp
                format = Drawing.Imaging.ImageFormat.Bmp
            Case ImageTypes.emf
                format = Drawing.Imaging.ImageFormat.Emf
            Case ImageTypes.gif
                format = Drawing.Imaging.ImageFormat.Gif
            Case ImageTypes.png
                format = Drawing.Imaging.ImageFormat.Png
            Case ImageTypes.tiff
                format = Drawing.Imaging.ImageFormat.Tiff
            Case Else
                format = Drawing.Imaging.ImageFormat.Jpeg
        End Select
        ' The image is disposed once saved, so nothing is returned to the caller.
        Using img As Drawing.Image = _masterPane.GetImage(_masterPane.IsAntiAlias)
            img.Save(FileName, format)
        End Using
    End Sub

    Public Enum ImageTypes As Integer
        jpeg = 0
        bmp = 1
        gif = 2
        png = 3
        tiff = 4
        emf = 5
    End Enum
End Class
