' This page builds a two-level in-memory DataSet of ten parent rows and one hundred child rows
' joined by a relation. It caches that DataSet in session state under "Data" and binds it to the
' grid whdg. On the first GET any cached copy is removed, so the data is rebuilt. Postbacks bind
' the session copy again. Control flows from Page_Load to bindGrid, which calls fillData only when
' the session holds nothing.
Imports System.Data

Public Class WebForm1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The field is replaced on each fillData call, and a new page instance is created per request.
    ''' Only the session copy carries the data from one request to the next.
    ''' </summary>
    Dim objDS As New DataSet

    Public Function fillData() As DataSet
        objDS = New DataSet

        objDS.Tables.Add("Niv1")
        objDS.Tables("Niv1").Columns.Add("id", GetType(Integer))
        objDS.Tables("Niv1").Columns.Add("code", GetType(String))
        objDS.Tables("Niv1").Columns.Add("nom", GetType(String))
        objDS.Tables("Niv1").Columns.Add("HasHours", GetType(Integer))

        ' HasHours is 1 only for parents 1 and 9.
        objDS.Tables("Niv1").Rows.Add(1, "101", "Parent 1", 1)
        objDS.Tables("Niv1").Rows.Add(2, "102", "Parent 2", 0)
        objDS.Tables("Niv1").Rows.Add(3, "103", "Parent 3", 0)
        objDS.Tables("Niv1").Rows.Add(4, "104", "Parent 4", 0)
        objDS.Tables("Niv1").Rows.Add(5, "105", "Parent 5", 0)
        objDS.Tables("Niv1").Rows.Add(6, "106", "Parent 6", 0)
        objDS.Tables("Niv1").Rows.Add(7, "107", "Parent 7", 0)
        objDS.Tables("Niv1").Rows.Add(8, "108", "Parent 8", 0)
        objDS.Tables("Niv1").Rows.Add(9, "109", "Parent 9", 1)
        objDS.Tables("Niv1").Rows.Add(10, "110", "Parent 10", 0)

        ' Setting the key makes id unique, so a duplicate id would throw here.
        Dim pk(0) As DataColumn
        pk(0) = objDS.Tables("Niv1").Columns("id")
        objDS.Tables("Niv1").PrimaryKey = pk



        objDS.Tables.Add("Niv2")

        objDS.Tables("Niv2").Columns.Add("id", GetType(Integer))
        objDS.Tables("Niv2").Columns.Add("ref_WBS_Niv1_ID", GetType(Integer))
        objDS.Tables("Niv2").Columns.Add("code", GetType(String))
        objDS.Tables("Niv2").Columns.Add("nom", GetType(String))
        objDS.Tables("Niv2").Columns.Add("HasHours", GetType(Integer))

        ' i runs across all iterations. For k=1 the ids are 1 to 10, and the trailing increment
        ' leaves i at 11, so k=2 uses 12 to 21. The ids stay unique for the primary key.
        Dim i As Integer = 0
        For k = 1 To 10
            i += 1
            ' The second value is k, so each parent id from 1 to 10 receives ten children.
            objDS.Tables("Niv2").Rows.Add(i, k, "101", "Child 1", 1)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "102", "Child 2", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "103", "Child 3", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "104", "Child 4", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "105", "Child 5", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "106", "Child 6", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "107", "Child 7", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "108", "Child 8", 0)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "109", "Child 9", 1)
            i += 1
            objDS.Tables("Niv2").Rows.Add(i, k, "110", "Child 10", 0)
            i += 1
        Next

        Dim pk2(0) As DataColumn
        pk2(0) = objDS.Tables("Niv2").Columns("id")
        objDS.Tables("Niv2").PrimaryKey = pk2


        ' Every child's ref_WBS_Niv1_ID matches an existing parent id. This lets the relation link
        ' each parent to its ten children for the hierarchical grid.
        objDS.Relations.Add("Niv1_Niv2", objDS.Tables("Niv1").Columns("id"), objDS.Tables("Niv2").Columns("ref_WBS_Niv1_ID"))

        Session("Data") = objDS

        Return objDS


    End Function

    Public Sub bindGrid()
        ' TryCast yields Nothing if the session value is not a DataSet.
        If (Not Session("Data") Is Nothing) Then
            whdg.DataSource = TryCast(Session("Data"), DataSet)
        Else

            ' The old source is cleared before the newly built DataSet is attached.
            whdg.DataSource = Nothing
            whdg.GridView.ClearDataSource()
            whdg.DataSource = fillData()

        End If
        ' Binding happens in both branches, once a source is set.
        whdg.GridView.DataBind()

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first GET drops the cache, so a fresh visit rebuilds the data.
        If (Not Page.IsPostBack) Then

            If (Not Session("Data") Is Nothing) Then
                Session.Remove("Data")
            End If

        End If


        ' This runs on every load, both GET and postback.
        bindGrid()

    End Sub

End Class
