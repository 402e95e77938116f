' Shows a DataTable as a chart in a dialog. The first column supplies the shared X values, and
' each later column becomes its own Y series. The constructor fills both combo boxes with fixed
' display names and preselects the theme and type it was given. Loading the form, and any change
' to either combo box, redraws the chart through RefreshChart, which maps those names to palette
' and chart-type enum values. Closing copies the selections back into the public fields for the
' caller to read, and the save button writes the drawn chart to a JPEG file.
Imports System.Windows.Forms.DataVisualization

Public Class form_Chart
    ''' <summary>
    ''' Set once in the constructor. RefreshChart reads its columns and TableName on every redraw.
    ''' </summary>
    Private _datatable As DataTable
    ''' <summary>
    ''' Holds a display name that matches a ComboBox_Theme item, not an enum value.
    ''' Button_Close_Click overwrites it with the final selection.
    ''' </summary>
    Public _theme As String
    Public _type As String

    Public Sub New(dt As DataTable, th As String, tp As String)
        ' This call is required by the designer.
        InitializeComponent()

        _datatable = dt
        _theme = th
        _type = tp

        ComboBox_Theme.Items.Clear()
        ComboBox_Theme.Items.Add("Berry")
        ComboBox_Theme.Items.Add("Bright")
        ComboBox_Theme.Items.Add("Bright Pastel")
        ComboBox_Theme.Items.Add("Chocolate")
        ComboBox_Theme.Items.Add("Earth Tones")
        ComboBox_Theme.Items.Add("Excel")
        ComboBox_Theme.Items.Add("Fire")
        ComboBox_Theme.Items.Add("Grayscale")
        ComboBox_Theme.Items.Add("Light")
        ComboBox_Theme.Items.Add("Pastel")
        ComboBox_Theme.Items.Add("Sea Green")
        ComboBox_Theme.Items.Add("Semi-Transparent")
        ' The theme must match one of the names above exactly to be preselected. Because the
        ' Handles clauses are already wired, this can call RefreshChart before the type list
        ' exists, so the load handler draws again once both boxes are set.
        ComboBox_Theme.SelectedItem = _theme

        ComboBox_Type.Items.Clear()
        ComboBox_Type.Items.Add("Bar")
        ComboBox_Type.Items.Add("Column")
        ComboBox_Type.Items.Add("Line")
        ComboBox_Type.Items.Add("Point")
        ComboBox_Type.Items.Add("Spline")
        ComboBox_Type.Items.Add("Stacked Area")
        ComboBox_Type.Items.Add("Stacked Column")
        ComboBox_Type.Items.Add("Stacked Bar")
        ComboBox_Type.Items.Add("Step Line")
        ComboBox_Type.SelectedItem = _type
    End Sub

    Private Sub form_Chart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Draws the chart once both combo boxes hold their starting selections.
        RefreshChart()
    End Sub


    Private Sub ComboBox_Theme_Changed(sender As Object, e As EventArgs) Handles ComboBox_Theme.SelectedIndexChanged
        Me.RefreshChart()
    End Sub

    Private Sub ComboBox_Type_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Type.SelectedIndexChanged
        Me.RefreshChart()
    End Sub

    Private Sub Button_SaveChart_Click(sender As Object, e As EventArgs) Handles Button_SaveChart.Click
        Try
            Dim _file As New clsFileDialogs
            Dim _name As String = "Image"
            Dim _ext As String = ".jpeg"
            Dim _filter As String = "JPEG Image Format | *.jpeg"

            ' A Nothing result skips the save without any message.
            Dim _fileLoc As String = _file.SaveFile(_name, _ext, _filter)

            If Not _fileLoc Is Nothing Then
                ' Always writes JPEG data, whatever extension the returned path has.
                Me.Chart_Grasshopper.SaveImage(_fileLoc, Imaging.ImageFormat.Jpeg)
                MessageBox.Show("File saved to " & _fileLoc)
            End If
        Catch ex As Exception
            ' Any failure in the dialog or the save is shown here instead of being thrown.
            MessageBox.Show("File not saved: " & ex.Message)
        End Try
    End Sub

    Private Sub Button_Close_Click(sender As System.Object, e As System.EventArgs) Handles Button_Close.Click
        ' Stores the selected item as a String. If nothing is selected, the field becomes Nothing.
        _type = Me.ComboBox_Type.SelectedItem
        _theme = Me.ComboBox_Theme.SelectedItem
        Me.Close()
    End Sub

    Private Sub RefreshChart()
        Try
            ' Refers to the same table as _datatable, not a copy. Any exception below is caught
            ' and ignored, so the chart keeps whatever state it had reached.
            Dim _chartTable As DataTable = _datatable
            Me.Chart_Grasshopper.Visible = True
            ' Titles and series are cleared first because Titles.Add and Series.Add below append.
            ' Without this, each redraw would stack another title and fail on duplicate series
            ' names.
            Me.Chart_Grasshopper.Titles.Clear()
            Me.Chart_Grasshopper.Series.Clear()
            Me.Chart_Grasshopper.DataSource = _chartTable

            'set up variables
            Dim _type As DataVisualization.Charting.SeriesChartType
            ' These locals hide the fields of the same names, so RefreshChart never changes the
            ' fields. If no name matches, each keeps its enum's zero value.
            Dim _theme As DataVisualization.Charting.ChartColorPalette

            ' Each If is checked on its own, and at most one can match, so the order of these
            ' lines does not matter.
            If Me.ComboBox_Type.SelectedItem = "Bar" Then _type = DataVisualization.Charting.SeriesChartType.Bar
            If Me.ComboBox_Type.SelectedItem = "Column" Then _type = DataVisualization.Charting.SeriesChartType.Column
            If Me.ComboBox_Type.SelectedItem = "Step Line" Then _type = DataVisualization.Charting.SeriesChartType.StepLine
            If Me.ComboBox_Type.SelectedItem = "Line" Then _type = DataVisualization.Charting.SeriesChartType.Line
            If Me.ComboBox_Type.SelectedItem = "Point" Then _type = DataVisualization.Charting.SeriesChartType.Point
            If Me.ComboBox_Type.SelectedItem = "Stacked Area" Then _type = DataVisualization.Charting.SeriesChartType.StackedArea
            If Me.ComboBox_Type.SelectedItem = "Stacked Column" Then _type = DataVisualization.Charting.SeriesChartType.StackedColumn
            If Me.ComboBox_Type.SelectedItem = "Stacked Bar" Then _type = DataVisualization.Charting.SeriesChartType.StackedBar
            If Me.ComboBox_Type.SelectedItem = "Spline" Then _type = DataVisualization.Charting.SeriesChartType.Spline

            If Me.ComboBox_Theme.SelectedItem = "Berry" Then _theme = DataVisualization.Charting.ChartColorPalette.Berry
            If Me.ComboBox_Theme.SelectedItem = "Bright" Then _theme = DataVisualization.Charting.ChartColorPalette.Bright
            If Me.ComboBox_Theme.SelectedItem = "Bright Pastel" Then _theme = DataVisualization.Charting.ChartColorPalette.BrightPastel
            If Me.ComboBox_Theme.SelectedItem = "Chocolate" Then _theme = DataVisualization.Charting.ChartColorPalette.Chocolate
            If Me.ComboBox_Theme.SelectedItem = "Earth Tones" Then _theme = DataVisualization.Charting.ChartColorPalette.EarthTones
            If Me.ComboBox_Theme.SelectedItem = "Excel" Then _theme = DataVisualization.Charting.ChartColorPalette.Excel
            If Me.ComboBox_Theme.SelectedItem = "Fire" Then _theme = DataVisualization.Charting.ChartColorPalette.Fire
            If Me.ComboBox_Theme.SelectedItem = "Grayscale" Then _theme = DataVisualization.Charting.ChartColorPalette.Grayscale
            If Me.ComboBox_Theme.SelectedItem = "Light" Then _theme = DataVisualization.Charting.ChartColorPalette.Light
            If Me.ComboBox_Theme.SelectedItem = "Pastel" Then _theme = DataVisualization.Charting.ChartColorPalette.Pastel
            If Me.ComboBox_Theme.SelectedItem = "Sea Green" Then _theme = DataVisualization.Charting.ChartColorPalette.SeaGreen
            If Me.ComboBox_Theme.SelectedItem = "Semi-Transparent" Then _theme = DataVisualization.Charting.ChartColorPalette.SemiTransparent

            'set chart theme properties
            Me.Chart_Grasshopper.Palette = _theme

            'set axis label angle and add chart title
            If Me.ComboBox_Type.SelectedItem = "Bar" Or Me.ComboBox_Type.SelectedItem = "Stacked Bar" Then
                ' Bar types draw categories on a vertical axis, so labels stay flat. All other
                ' types tilt them by -60 degrees to fit long names. An interval of 1 shows every
                ' category label.
                Me.Chart_Grasshopper.ChartAreas(0).AxisX.LabelStyle.Angle = 0
                Me.Chart_Grasshopper.ChartAreas(0).AxisX.Interval = 1
            Else
                Me.Chart_Grasshopper.ChartAreas(0).AxisX.LabelStyle.Angle = -60
                Me.Chart_Grasshopper.ChartAreas(0).AxisX.Interval = 1
            End If
            ' The chart title is the table's TableName, which can be empty.
            Me.Chart_Grasshopper.Titles.Add(_datatable.TableName)

            'set gridline colors
            Me.Chart_Grasshopper.ChartAreas(0).AxisX.MajorGrid.LineColor = System.Drawing.Color.LightGray
            Me.Chart_Grasshopper.ChartAreas(0).AxisY.MajorGrid.LineColor = System.Drawing.Color.LightGray

            'add series
            For x As Integer = 0 To _datatable.Columns.Count - 2
                ' Makes one series per column after the first. For example, 4 columns give x = 0,
                ' 1, 2, fed by columns 1, 2 and 3. A one-column table gives no series.
                Me.Chart_Grasshopper.Series.Add("Series" & x)
                ' The series name is the column's name, so the legend shows the column headers.
                Me.Chart_Grasshopper.Series(x).Name = _chartTable.Columns(x + 1).ToString
                Me.Chart_Grasshopper.Series(x).ChartType = _type

                'chart line formatting
                Me.Chart_Grasshopper.Series(x).BorderColor = Color.White

                ' Borders start white, then turn dark gray for the Light, Excel and
                ' SemiTransparent palettes or for Point charts, where white borders would fade
                ' into the background.
                If _theme = DataVisualization.Charting.ChartColorPalette.Light Or _theme = DataVisualization.Charting.ChartColorPalette.Excel Or _theme = DataVisualization.Charting.ChartColorPalette.SemiTransparent Then
                    Me.Chart_Grasshopper.Series(x).BorderColor = Drawing.Color.DarkGray
                End If

                If _type = DataVisualization.Charting.SeriesChartType.Point Then
                    Me.Chart_Grasshopper.Series(x).BorderColor = Drawing.Color.DarkGray
                End If

                If _theme = DataVisualization.Charting.ChartColorPalette.Light Or _theme = DataVisualization.Charting.ChartColorPalette.Excel Or _theme = DataVisualization.Charting.ChartColorPalette.SemiTransparent Then
                    Me.Chart_Grasshopper.Series(x).BorderColor = Drawing.Color.DarkGray
                End If

                ' Line-style series get a 2-pixel border so the line stands out. Filled and point
                ' types keep 1 pixel.
                If _type = DataVisualization.Charting.SeriesChartType.Line Or _type = DataVisualization.Charting.SeriesChartType.Spline Or _type = DataVisualization.Charting.SeriesChartType.StepLine Then
                    Me.Chart_Grasshopper.Series(x).BorderWidth = 2
                Else
                    Me.Chart_Grasshopper.Series(x).BorderWidth = 1
                End If

                Me.Chart_Grasshopper.Series(x).BorderDashStyle = DataVisualization.Charting.ChartDashStyle.Solid
                ' Every series shares column 0 as its X member, and each takes its own column as
                ' Y. For example, series 1 plots column 2 against column 0.
                Me.Chart_Grasshopper.Series(x).XValueMember = _chartTable.Columns(0).ToString
                Me.Chart_Grasshopper.Series(x).YValueMembers = _chartTable.Columns(x + 1).ToString
            Next

            ' Turns the table's rows into points using the members set in the loop, so it must run
            ' after the loop.
            Me.Chart_Grasshopper.DataBind()

            Me.Chart_Grasshopper.Visible = True

        Catch ex As Exception
            'do nothing on exception
        End Try
    End Sub

End Class
