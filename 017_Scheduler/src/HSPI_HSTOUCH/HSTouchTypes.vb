Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Xml.Linq

Namespace HSPI_HSTOUCH

    ''' <summary>
    ''' The player commands a touch client sends with playercommand (the third field, a number).
    ''' </summary>
    Public Enum music_commands As Integer
        play = 1
        pause = 2
        [stop] = 3
        track_next = 4
        track_previous = 5
        volume_up = 6
        volume_down = 7
        set_volume = 8
        mute = 9
        unmute = 10
        shuffle = 11
        shuffle_toggle = 12
        repeat = 13
        position = 14
        track_seek = 15
        play_if_paused = 16
        playstart = 17
        add = 18
        clear_playlist = 19
        prev_playlist = 20
    End Enum

    ''' <summary>
    ''' Reads RSS/XML text that the data set reader cannot take (repeated names at different
    ''' levels, name spaces) into a DataSet of flat tables: every element that has child elements
    ''' gives a row in the table of its name, with a column per child element that holds only text
    ''' and per attribute (names without their name space).
    ''' </summary>
    Friend Class clsRSSParser

        Public Function ProcessData(ByVal xml As String) As DataSet
            If String.IsNullOrEmpty(xml) Then Return Nothing
            Dim settings As New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Ignore, .XmlResolver = Nothing}
            Dim doc As XDocument
            Using sr As New IO.StringReader(xml)
                Using xr As System.Xml.XmlReader = System.Xml.XmlReader.Create(sr, settings)
                    doc = XDocument.Load(xr)
                End Using
            End Using
            If doc.Root Is Nothing Then Return Nothing
            Dim ds As New DataSet("rss")
            AddElement(ds, doc.Root)
            Return ds
        End Function

        Private Sub AddElement(ByVal ds As DataSet, ByVal el As XElement)
            Dim kids As New List(Of XElement)(el.Elements)
            If kids.Count = 0 AndAlso Not el.HasAttributes Then Exit Sub
            Dim name As String = el.Name.LocalName
            Dim t As DataTable
            If ds.Tables.Contains(name) Then
                t = ds.Tables(name)
            Else
                t = ds.Tables.Add(name)
            End If
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each a As XAttribute In el.Attributes
                If a.IsNamespaceDeclaration Then Continue For
                values(a.Name.LocalName) = a.Value
            Next
            For Each k As XElement In kids
                If Not k.HasElements Then
                    Dim n As String = k.Name.LocalName
                    If values.ContainsKey(n) Then
                        values(n) &= Chr(4) & k.Value
                    Else
                        values(n) = k.Value
                    End If
                    ' A text element with attributes also gives a row of its own.
                    If k.HasAttributes Then AddElement(ds, k)
                Else
                    AddElement(ds, k)
                End If
            Next
            If values.Count = 0 Then Exit Sub
            For Each c As String In values.Keys
                If Not t.Columns.Contains(c) Then t.Columns.Add(c, GetType(String))
            Next
            Dim row As DataRow = t.NewRow
            For Each kv As KeyValuePair(Of String, String) In values
                row(kv.Key) = kv.Value
            Next
            t.Rows.Add(row)
        End Sub

    End Class

End Namespace
