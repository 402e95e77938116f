Imports Grasshopper
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

''' <summary>
''' Turns a data tree of text into a DataTable and back: branch c is column c, item r is row r.
''' </summary>
Public Class clsGrasshopperDatasetUtils
    ''' <summary>A table named tableName with one column per heading, filled from the first branches.</summary>
    Public Function GhTreeToTable(tableName As String, headings As List(Of String), tree As GH_Structure(Of GH_String)) As DataTable
        Dim dt As New DataTable(tableName)
        For Each heading As String In headings
            dt.Columns.Add(heading)
        Next
        For c As Integer = 0 To Math.Min(headings.Count, tree.PathCount) - 1
            Dim branch As List(Of GH_String) = tree.Branches(c)
            For r As Integer = 0 To branch.Count - 1
                If r = dt.Rows.Count Then dt.Rows.Add(dt.NewRow())
                If branch(r) IsNot Nothing Then dt.Rows(r)(c) = branch(r).Value
            Next
        Next
        Return dt
    End Function

    ''' <summary>One branch {c} per column holding its values as text (Nothing for an empty cell).</summary>
    Public Function DataTableToGhTree(dt As DataTable) As DataTree(Of String)
        Dim tree As New DataTree(Of String)
        For c As Integer = 0 To dt.Columns.Count - 1
            Dim path As New GH_Path(c)
            tree.EnsurePath(path)
            For Each row As DataRow In dt.Rows
                tree.Add(If(IsDBNull(row(c)), Nothing, row(c).ToString()), path)
            Next
        Next
        Return tree
    End Function
End Class
