' Stand-in for the RSS toolkit library (RssToolkit.Rss): an RSS feed loaded from XML and given
' back as a DataSet. Plain XML parsing with the framework's System.Xml.Linq.
Imports System.Data
Imports System.Xml
Imports System.Xml.Linq

Namespace Rss

    ''' <summary>
    ''' An RSS feed (2.0 and the older RSS/RDF forms). ToDataSet gives one table per kind of
    ''' record, named as the element is ("channel", "item", "image" …): one row per record, one
    ''' text column per simple child element (title, link, description, pubDate …).
    ''' </summary>
    Public Class RssDocument

        Private ReadOnly _channel As XElement
        Private ReadOnly _items As List(Of XElement)

        Private Sub New(ByVal channel As XElement, ByVal items As List(Of XElement))
            _channel = channel
            _items = items
        End Sub

        ''' <summary>Reads a feed; throws XmlException for bad XML or when it holds no channel.</summary>
        Public Shared Function Load(ByVal reader As XmlReader) As RssDocument
            Dim root As XElement = XDocument.Load(reader).Root
            Dim channel As XElement = root.DescendantsAndSelf().FirstOrDefault(Function(e) e.Name.LocalName = "channel")
            If channel Is Nothing Then Throw New XmlException("The document has no RSS channel.")
            ' RSS 2.0 keeps the items inside the channel; RSS/RDF keeps them beside it.
            Dim items As List(Of XElement) = root.Descendants().Where(Function(e) e.Name.LocalName = "item" AndAlso Not e.Ancestors().Contains(channel)).ToList()
            Return New RssDocument(channel, items)
        End Function

        Public Function ToDataSet() As DataSet
            Dim ds As New DataSet("rss")
            AddRecord(ds, _channel)
            For Each item As XElement In _items
                AddRecord(ds, item)
            Next
            Return ds
        End Function

        ' A row for the element in the table of its name; its child records go to their own tables.
        Private Shared Sub AddRecord(ByVal ds As DataSet, ByVal record As XElement)
            Dim tableName As String = record.Name.LocalName
            If Not ds.Tables.Contains(tableName) Then ds.Tables.Add(tableName)
            Dim table As DataTable = ds.Tables(tableName)
            Dim row As DataRow = table.NewRow()
            For Each child As XElement In record.Elements()
                If child.HasElements Then
                    AddRecord(ds, child)
                    Continue For
                End If
                Dim column As String = child.Name.LocalName
                If Not table.Columns.Contains(column) Then table.Columns.Add(column, GetType(String))
                ' A repeated element (several category, say) keeps its first value.
                If row.IsNull(column) Then row(column) = child.Value
            Next
            table.Rows.Add(row)
        End Sub

    End Class

End Namespace
