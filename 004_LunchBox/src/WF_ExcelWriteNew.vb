' Builds a DataTable from column headings and a tree of text columns. When Write is True, it
' writes that table into a named worksheet of an Excel workbook through the interop helpers, saves
' the workbook and closes Excel. The table is built and stored on every solve, before the Write
' check, so the right-click preview and chart windows show the current inputs even when nothing is
' written. The single output carries a success message, a failure message or the text of any
' exception raised while writing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms
Imports System
Imports System.Collections.Generic

Public Class WF_ExcelWriteNew
    Inherits GH_Component

    ''' <summary>
    ''' Holds the table from the latest solve and is shared with the preview and chart handlers; it
    ''' is replaced on every solve whatever the Write toggle says.
    ''' </summary>
    Dim _datatable As DataTable
    ''' <summary>
    ''' Starting values for the first chart window; Menu_Chart overwrites them with the form's
    ''' choices.
    ''' </summary>
    Dim _chartTheme As String = "Bright Pastel"
    Dim _chartType As String = "Column"

    Public Sub New()
        MyBase.New("Excel Write", "ExcelWrite", "Write to an open Excel file.", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{5e42bffd-677b-4db5-9358-24079f0b80fb}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_XLWrite
        End Get
    End Property

    'METHOD TO ADD BUTTON TO READORT COMPONENT RIGH CLICK MENU
    Public Overrides Function AppendMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown) As Boolean
        Menu_AppendItem(menu, "Preview Excel Data...", AddressOf Menu_Datagrid)
        Menu_AppendItem(menu, "Chart...", AddressOf Menu_Chart)
        Return True
    End Function

    'METHOD RUN WHEN READORT PREVIEW BUTTON CLICKED
    Private Sub Menu_Datagrid(ByVal sender As Object, ByVal e As System.EventArgs)
        'DIM DATAGRID FORM
        Dim form As New form_DataGrid(_datatable)

        'SHOW DATAGRID
        form.ShowDialog()
    End Sub

    ''' <summary>Opens the chart of the table with the last theme and type chosen, and keeps the ones it hands back.</summary>
    Private Sub Menu_Chart(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim form As New form_Chart(_datatable, _chartTheme, _chartType)
        form.ShowDialog()
        ' ShowDialog returns only after the window closes, so these are the final choices made in
        ' it.
        _chartTheme = form._theme
        _chartType = form._type
    End Sub

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Write Excel Data", "Write", "Set to 'True' to write information to an open Excel file.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("Workbook Path", "Path", "The path to the Excel workbook.", GH_ParamAccess.item, "")
        pManager.AddTextParameter("Worksheet Name", "Worksheet", "The name of the worksheet to write to.", GH_ParamAccess.item, "Sheet1")
        ' Headings use list access, while Data uses tree access so that each branch keeps its own
        ' items.
        pManager.AddTextParameter("Column Headings", "Headings", "The column headings.", GH_ParamAccess.list)
        pManager.AddTextParameter("Data", "Data", "Column data organized as data tree branches", GH_ParamAccess.tree)
        pManager.AddBooleanParameter("Clear Sheet", "Clear", "Set to 'True' to clear existing information on the worksheet.", GH_ParamAccess.item, False)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Exceptions", "out", "Prints error or success streams.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'DEFINE INPUTS
        Dim writeExcel As Boolean = False
        Dim excelPath As String = Nothing
        Dim excelSheetName As String = Nothing
        Dim fieldNames As New List(Of String)
        Dim tree As New GH_Structure(Of GH_String)
        Dim clearSheet As Boolean = False
        DA.GetData(0, writeExcel)
        DA.GetData(1, excelPath)
        DA.GetData(2, excelSheetName)
        DA.GetDataList(3, fieldNames)
        DA.GetDataTree(4, tree)
        DA.GetData(5, clearSheet)

        'INIT CLASS
        Dim clsExcelUtils As New clsExcelUtils

        'CAST TREE TO DATATABLE
        Dim clsGrasshopperDatasetUtils As New clsGrasshopperDatasetUtils
        ' This runs outside the Try, so its failures do not reach the out parameter as text, and
        ' they end the solve before any Excel work.
        Dim DataTable As DataTable = clsGrasshopperDatasetUtils.GhTreeToTable(excelSheetName, fieldNames, tree)

        'SET DATATABLE TO GLOBAL VARIABLE
        _datatable = DataTable

        'WRITE DATA TO EXCEL
        'IF ACTIVE
        If writeExcel = True Then
            'EXECUTE
            Try
                'OPEN WORKBOOK
                Dim wb As Microsoft.Office.Interop.Excel.Workbook = clsExcelUtils.OpenExcelWorkbook(excelPath, True)

                'DEFINE WORKSHEET
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = clsExcelUtils.GetExcelWorksheetByName(wb, excelSheetName, True)

                'WRITE FIELDS TO SPREADSHEET
                Dim success As Boolean = clsExcelUtils.WriteExcelWorksheet(ws, DataTable, clearSheet)

                'SAVE
                wb.Save()

                'PROPERLY CLOSE EXCEL INSTANCE
                clsExcelUtils._appXL.Workbooks.Close()
                ' Save and close happen whether or not WriteExcelWorksheet reported success;
                ' success only picks the message below.
                clsExcelUtils._appXL.Quit()

                'SET DATA TO OUTPUT
                If success = True Then
                    ' A False result gives a plain message rather than an exception text, so the
                    ' output has to be read to tell the two outcomes apart.
                    DA.SetData(0, "Data written to Excel worksheet!")
                Else
                    DA.SetData(0, "Data was not written to the Excel worksheet...")
                End If
            Catch ex As Exception
                ' Any exception from opening, writing, saving or closing ends up here with its
                ' full text, and Excel is shut down if the helper had started it.
                DA.SetData(0, ex.ToString)

                'CLOSE THE EXCEL INSTANCE THAT WAS STARTED BEFORE THE FAILURE
                If clsExcelUtils._appXL IsNot Nothing Then
                    clsExcelUtils._appXL.Workbooks.Close()
                    clsExcelUtils._appXL.Quit()
                End If
            End Try

        End If
    End Sub
End Class
