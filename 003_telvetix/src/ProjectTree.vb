' Builds the project hierarchy from ts_projects. Every non-null id is loaded as a TS_Project over
' one connection, and projects whose ParentID is -1 become TopNodes. SortProjects then hangs the
' remaining projects under their parents, removing each one from the working list as it is placed,
' so a project appears in the tree at most once.
Imports Devart.Data.MySql
Imports ToolKit

Public Class ProjectTree
    Inherits DataTree(Of TS_Project)
    Sub New()
    End Sub
    Public Overrides Sub FillTree()
        Using cn As MySqlConnection = mysql.NewCN(False)
            FillTree(cn)
        End Using
    End Sub
    Public Overloads Sub FillTree(ByRef SqlConn As MySqlConnection)
        Dim dt As DataTable = mysql.FillDT(SqlConn, "SELECT prj_project_id FROM ts_projects")

        Dim ProjectsToSort As New List(Of TS_Project)

        For Each dr As DataRow In dt.Rows
            If Not IsDBNull(dr.Item("prj_project_id")) Then
                ' Each TS_Project runs its own load queries on the shared connection, so the
                ' queries grow with the number of projects.
                Dim dp As New TS_Project(dr.Field(Of Int32)("prj_project_id"), SqlConn)
                ProjectsToSort.Add(dp)
            End If
        Next

        'Adds nodes with no parent
        TopNodes.AddRange(ProjectsToSort.Where(Function(p) p.ParentID = -1))

        'Removes them from the list to sort
        For Each dp As TS_Project In TopNodes
            ProjectsToSort.Remove(dp)
        Next

        ' A project whose parent chain never reaches a top node, such as one pointing at a missing
        ' id, is never removed from ProjectsToSort, so it is left out of the tree.
        For Each ProjectNode As TS_Project In TopNodes
            SortProjects(ProjectNode, ProjectsToSort)
        Next

        ProjectsToSort = Nothing

    End Sub
    Private Sub SortProjects(ByRef Node As TS_Project, ByRef ProjectsToSort As List(Of TS_Project))
        ' VB lambdas cannot capture a ByRef parameter, so the node is copied into a local for the
        ' Where filter.
        Dim ParentNode As TS_Project = Node
        Node.SubNodes = ProjectsToSort.Where(Function(p) p.ParentID = ParentNode.ProjectID).ToList

        For Each dp As TS_Project In Node.SubNodes
            ProjectsToSort.Remove(dp)
        Next

        For Each SubNode As TS_Project In Node.SubNodes
            SubNode.Parent = Node
            SortProjects(SubNode, ProjectsToSort)
        Next
    End Sub

End Class
