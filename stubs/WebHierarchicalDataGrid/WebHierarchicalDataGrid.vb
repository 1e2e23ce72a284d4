' Stand-in for the commercial WebHierarchicalDataGrid control, which no registry serves: only the
' members that WebForm1 calls. It renders the bound DataSet's first table as an HTML table and,
' under each row, that row's child rows found through the DataSet's relations.
Imports System.Data
Imports System.Web.UI

Namespace Infragistics.Web.UI.GridControls

    Public Class WebHierarchicalDataGrid
        Inherits Control

        Public Property DataSource As Object

        Public ReadOnly Property GridView As New HierarchicalGridView(Me)

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim data As DataSet = TryCast(GridView.BoundData, DataSet)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            If data IsNot Nothing AndAlso data.Tables.Count > 0 Then
                RenderRows(writer, data.Tables(0), data.Tables(0).Select())
            End If
            writer.RenderEndTag()
        End Sub

        Private Shared Sub RenderRows(ByVal writer As HtmlTextWriter, ByVal table As DataTable, ByVal rows As DataRow())
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            For Each column As DataColumn In table.Columns
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(column.ColumnName)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For Each row As DataRow In rows
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For Each value As Object In row.ItemArray
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(Convert.ToString(value))
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
                For Each relation As DataRelation In table.ChildRelations
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                    writer.AddAttribute(HtmlTextWriterAttribute.Colspan, table.Columns.Count.ToString())
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    RenderRows(writer, relation.ChildTable, row.GetChildRows(relation))
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Next
            Next
            writer.RenderEndTag()
        End Sub
    End Class

    ' The grid's top level: DataBind takes the grid's data source, ClearDataSource drops it.
    Public Class HierarchicalGridView
        Private ReadOnly grid As WebHierarchicalDataGrid

        Friend BoundData As Object

        Friend Sub New(ByVal grid As WebHierarchicalDataGrid)
            Me.grid = grid
        End Sub

        Public Sub DataBind()
            BoundData = grid.DataSource
        End Sub

        Public Sub ClearDataSource()
            BoundData = Nothing
        End Sub
    End Class

End Namespace
