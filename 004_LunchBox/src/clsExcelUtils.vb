Imports Microsoft.Office.Interop

''' <summary>
''' Opens an Excel workbook, finds a worksheet by name and reads or writes it through a DataTable.
''' </summary>
Public Class clsExcelUtils
    ''' <summary>The Excel application of the last workbook opened; the callers close its workbooks and quit it.</summary>
    Public _appXL As Excel.Application

    ''' <summary>Opens the workbook at the path, read-only unless writing; for writing a missing file is created.</summary>
    Public Function OpenExcelWorkbook(path As String, write As Boolean) As Excel.Workbook
        _appXL = New Excel.Application
        If write And Not System.IO.File.Exists(path) Then
            Dim wb As Excel.Workbook = _appXL.Workbooks.Add()
            wb.SaveAs(path)
            Return wb
        End If
        Return _appXL.Workbooks.Open(path, 0, Not write)
    End Function

    ''' <summary>The worksheet with the name; for writing a missing one is added, for reading it is an error.</summary>
    Public Function GetExcelWorksheetByName(wb As Excel.Workbook, name As String, write As Boolean) As Excel.Worksheet
        For Each ws As Excel.Worksheet In wb.Worksheets
            If ws.Name = name Then Return ws
        Next
        If Not write Then Throw New ArgumentException("The workbook has no worksheet named '" & name & "'.")
        Dim added As Excel.Worksheet = wb.Worksheets.Add()
        added.Name = name
        Return added
    End Function

    ''' <summary>The used range as a table named after the sheet: its first row gives the column names.</summary>
    Public Function ReadExcelWorksheet(ws As Excel.Worksheet) As DataTable
        Dim rng As Excel.Range = ws.UsedRange
        Dim dt As New DataTable(ws.Name)
        For c As Integer = 1 To rng.Columns.Count
            dt.Columns.Add(CStr(rng(1, c).Value2))
        Next
        For r As Integer = 2 To rng.Rows.Count
            Dim row As DataRow = dt.NewRow()
            For c As Integer = 1 To rng.Columns.Count
                row(c - 1) = rng(r, c).Value2
            Next
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    ''' <summary>Writes the headings in row 1 and the rows below them, after emptying the sheet when asked.</summary>
    Public Function WriteExcelWorksheet(ws As Excel.Worksheet, dt As DataTable, clear As Boolean) As Boolean
        Try
            If clear Then ws.Cells.Clear()
            For c As Integer = 0 To dt.Columns.Count - 1
                ws.Cells(1, c + 1).Value2 = dt.Columns(c).ColumnName
            Next
            For r As Integer = 0 To dt.Rows.Count - 1
                For c As Integer = 0 To dt.Columns.Count - 1
                    ws.Cells(r + 2, c + 1).Value2 = dt.Rows(r)(c)
                Next
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
