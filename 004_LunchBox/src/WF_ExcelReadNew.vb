' Reads a worksheet of an Excel workbook through the Excel interop helpers and outputs its cells
' as a Grasshopper data tree. It also keeps the last table read for the right-click preview and
' chart windows. SolveInstance opens the workbook, picks the sheet by name, reads it into a
' DataTable, converts that to a tree, stores the table and then closes Excel; the menu handlers
' only consume the stored table. Nothing happens while Read is False, and errors go to the first
' output as text.
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports System
Imports Grasshopper
Imports Grasshopper.Kernel.Types

Public Class WF_ExcelReadNew
    Inherits GH_Component

    ''' <summary>
    ''' Holds the table from the last successful read. It is Nothing until then, and that Nothing is
    ''' what the preview and chart forms receive if they are opened before any read.
    ''' </summary>
    Dim _datatable As DataTable
    ''' <summary>
    ''' Starting values for the first chart window; Menu_Chart overwrites them afterwards.
    ''' </summary>
    Dim _chartTheme As String = "Bright Pastel"
    Dim _chartType As String = "Column"

    Public Sub New()
        MyBase.New("Excel Reader", "ExcelRead", "Reads an open Excel file.", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{c8fc4bbe-2107-499d-bdd8-5acca1c5b985}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_XLRead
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
        ' ShowDialog blocks until the window closes, so these reads pick up the choices made in
        ' it.
        _chartTheme = form._theme
        _chartType = form._type
    End Sub

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Read Excel Data", "Read", "Set to 'True' to read information from an open Excel file.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("Workbook Path", "Path", "The path to the Excel workbook.", GH_ParamAccess.item, "")
        pManager.AddTextParameter("Worksheet Name", "Worksheet", "The name of the worksheet to write to.", GH_ParamAccess.item, "Sheet1")
    End Sub


    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Exceptions", "out", "Prints error or success streams.")
        pManager.Register_GenericParam("Excel Data", "Data", "Data from the Excel Spreadsheet.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'DEFINE INPUTS
        Dim readExcel As Boolean = False
        Dim excelPath As String = Nothing
        Dim excelSheetName As String = Nothing
        DA.GetData(0, readExcel)
        DA.GetData(1, excelPath)
        DA.GetData(2, excelSheetName)

        'IF ACTIVE
        If readExcel = True Then
            'INIT CLASS
            Dim clsExcelUtils As New clsExcelUtils

            'EXECUTE
            Try
                ' The workbook, sheet and table steps run inside the Try, while the Excel helper
                ' is created outside it so the Catch can still reach its _appXL.
                Dim clsDataSetUtils As New clsGrasshopperDatasetUtils

                'OPEN WORKBOOK
                Dim wb As Microsoft.Office.Interop.Excel.Workbook = clsExcelUtils.OpenExcelWorkbook(excelPath, False)

                'DEFINE WORKSHEET
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = clsExcelUtils.GetExcelWorksheetByName(wb, excelSheetName, False)

                'READ SPREADSHEET INFORMATION
                Dim dt As DataTable = clsExcelUtils.ReadExcelWorksheet(ws)

                'CONVERT TO TREE
                Dim tree As DataTree(Of String) = clsDataSetUtils.DataTableToGhTree(dt)

                ' The table is stored only after the tree conversion succeeds, so a failed read
                ' keeps the previous table for preview and chart.
                _datatable = dt

                'PROPERLY CLOSE EXCEL INSTANCE (HOPEFULLY!)
                clsExcelUtils._appXL.Workbooks.Close()
                ' Workbooks are closed before Quit. On success output 0 is left unset, so it only
                ' carries text after a failure.
                clsExcelUtils._appXL.Quit()

                'SET DATA TO OUTPUT
                DA.SetDataTree(1, tree)
            Catch ex As Exception
                ' The full exception text, stack trace included, goes to the out parameter instead
                ' of a runtime message, and the Data output stays unset.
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
