Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Xunit

''' <summary>
''' Several tests run against the live RhinoDoc.ActiveDoc and leave their objects and layers in it,
''' so layer names carry a new Guid to stay distinct. The assembly-level CollectionBehavior
''' attribute runs the tests one at a time.
''' </summary>
Public Class WorkflowTests
    Shared Function Temp(name As String) As String
        ' Each call gets a new Guid directory, so two calls with the same file name never share a
        ' file.
        Dim dir = Path.Combine(Path.GetTempPath(), "lunchbox-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    ' A workbook whose sheet Data holds Name/Value headings and the rows a,1.5 and b,3.
    Shared Function Workbook() As String
        ' The workbook is written with ClosedXML, apart from the components under test. The 3 in
        ' row 3 is stored as a number and comes back from the reader as the text 3.
        Dim target = Temp("in.xlsx")
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("Data")
            ws.Cell(1, 1).Value = "Name" : ws.Cell(1, 2).Value = "Value"
            ws.Cell(2, 1).Value = "a" : ws.Cell(2, 2).Value = 1.5
            ws.Cell(3, 1).Value = "b" : ws.Cell(3, 2).Value = 3
            wb.SaveAs(target)
        End Using
        Return target
    End Function

    Shared Function Branches(ParamArray items()() As String) As Param_String
        Dim p As New Param_String()
        ' Array index b becomes path {b}, which GhTreeToTable turns into column b, so each inner
        ' array is one column, not one row.
        For b As Integer = 0 To items.Length - 1
            For Each s In items(b)
                p.PersistentData.Append(New GH_String(s), New GH_Path(b))
            Next
        Next
        Return p
    End Function

    Shared Function Writer(target As String, write As Boolean, clear As Boolean, ParamArray items()() As String) As GH_Component
        ' The inputs in order are the write toggle, the file path, sheet Data, the two headings,
        ' the column tree and the clear toggle.
        Return Solve(New LunchBox.WF_ExcelWriteNew(), write, target, "Data", {"Name", "Value"}, Branches(items), clear)
    End Function

    <Fact> Sub CreateXml()
        Dim ds As New DataSet("Set")
        ds.Tables.Add("T").Columns.Add("a")
        ds.Tables(0).Rows.Add("1")
        Dim target = Temp("set.xml")
        Dim c = Solve(New LunchBox.DATA_JsonWrite(), True, target, ds)
        ' Output 0 is the DataSet's XML, and the file holds the same layout: a T element with an a
        ' child.
        Assert.Equal(ds.GetXml(), Out(c, 0).Single())
        Assert.Equal("1", Xml.Linq.XDocument.Load(target).Root.Element("T").Element("a").Value)
        ' An empty path yields an Error-level message rather than an exception.
        Assert.Equal(GH_RuntimeMessageLevel.Error, Solve(New LunchBox.DATA_JsonWrite(), True, "", ds).RuntimeMessageLevel)
    End Sub

    <Fact> Sub ReadXmlByTag()
        ' Output 0 joins each matching element's text with its descendants' (x and y give xy),
        ' while output 1 keeps the inner markup. Both matches go into branch {0}.
        Dim c = Solve(New LunchBox.DATA_XMLReadByTag(), "<r><a>x<b>y</b></a><a>z</a></r>", "a")
        Assert.Equal({"{0}xy|z"}, Tree(c, 0))
        Assert.Equal({"{0}x<b>y</b>|z"}, Tree(c, 1))
        ' Unclosed markup gives an empty output 0 and an Error message.
        Dim bad = Solve(New LunchBox.DATA_XMLReadByTag(), "<r><a>", "a")
        Assert.Empty(Tree(bad, 0))
        Assert.Equal(GH_RuntimeMessageLevel.Error, bad.RuntimeMessageLevel)
    End Sub

    <Fact> Sub ExcelReader()
        Dim c = Solve(New LunchBox.WF_ExcelReadNew(), True, Workbook(), "Data")
        ' The heading row adds no items: each column is one branch of its data rows, with numbers
        ' as text.
        Assert.Equal({"{0}a|b", "{1}1.5|3"}, Tree(c, 1))
        Dim missing = Solve(New LunchBox.WF_ExcelReadNew(), True, Temp("none.xlsx"), "Data")
        ' A missing file gives one message item naming FileNotFoundException, and no data tree.
        Assert.Contains("FileNotFoundException", CStr(Out(missing, 0).Single()))
        Assert.Empty(Tree(missing, 1))
    End Sub

    <Fact> Sub ExcelWrite()
        Dim target = Workbook()
        ' With clear set, the sheet is emptied first. Row 3 (b, 3 from Workbook) is gone, so cell
        ' (3, 1) reads empty and the joined text ends with a separator.
        Dim c = Writer(target, True, True, {"c"}, {"7"})
        Assert.Equal("Data written to Excel worksheet!", Out(c, 0).Single())
        Using wb As New XLWorkbook(target)
            Dim ws = wb.Worksheet("Data")
            Assert.Equal("Name|Value|c|7|", String.Join("|", {ws.Cell(1, 1), ws.Cell(1, 2), ws.Cell(2, 1), ws.Cell(2, 2), ws.Cell(3, 1)}.Select(Function(x) x.Value.ToString())))
        End Using
    End Sub

    <Fact> Sub PreviewExcelData()
        Dim rows As New List(Of Integer)
        ' form_DataGrid turns off the new-row line, so Rows.Count is just the table's rows.
        Dim preview As Action(Of Form) = Sub(f) rows.Add(f.Controls.OfType(Of DataGridView)().Single().Rows.Count)
        Dim reader = Solve(New LunchBox.WF_ExcelReadNew(), False, "", "Data")
        ' Before any read, with the toggle off and an empty path, the preview shows an empty grid
        ' of 0 rows.
        ClickMenu(reader, "Preview Excel Data...", preview)
        reader.Params.Input(0).SetPersistentData(True)
        reader.Params.Input(1).SetPersistentData(Workbook())
        ' Solving again with the toggle on and a real workbook fills the table, giving 2 rows.
        reader.OnPingDocument().NewSolution(False)
        ClickMenu(reader, "Preview Excel Data...", preview)
        ' The writer previews its input tree even with writing off: column a's 3 values make 3
        ' rows.
        ClickMenu(Writer(Temp("w.xlsx"), False, False, {"a", "b", "c"}, {"1"}), "Preview Excel Data...", preview)
        Assert.Equal({0, 2, 3}, rows)
    End Sub

    <Fact> Sub ChartOfBothExcelComponents()
        Dim reader = Solve(New LunchBox.WF_ExcelReadNew(), True, Workbook(), "Data")
        Dim jpeg = Temp("chart.jpeg")
        ClickMenu(reader, "Chart...",
            Sub(f)
                Dim chart = Find(Of Chart)(f, "Chart_Grasshopper")
                Dim theme = Find(Of ComboBox)(f, "ComboBox_Theme"), type = Find(Of ComboBox)(f, "ComboBox_Type")
                ' The series is named after the second column and takes its values, while the
                ' first column gives the axis labels.
                Assert.Equal("Value", chart.Series.Single().Name)
                Assert.Equal({1.5, 3.0}, chart.Series(0).Points.Select(Function(p) p.YValues(0)))
                Assert.Equal({"a", "b"}, chart.Series(0).Points.Select(Function(p) p.AxisLabel))
                For Each item As String In theme.Items
                    theme.SelectedItem = item
                    ' Each theme item must name a Palette value once spaces and hyphens are
                    ' removed, and each type item must name a chart type once spaces are removed.
                    Assert.Equal(item.Replace(" ", "").Replace("-", ""), chart.Palette.ToString())
                Next
                For Each item As String In type.Items
                    type.SelectedItem = item
                    Assert.Equal(item.Replace(" ", ""), chart.Series(0).ChartType.ToString())
                Next
                theme.SelectedItem = "Fire"
                type.SelectedItem = "Line"
                ' PerformClick on Button_SaveChart blocks inside the save dialog's message loop.
                ' So the handler for that dialog, and the nested one for the box that follows
                ' Save, must be registered before their clicks.
                OnNextModal(Sub(d)
                                d.Controls.OfType(Of ComboBox)().Single(Function(x) x.Text = "Image").Text = jpeg
                                OnNextModal(Sub(m) m.Close())
                                d.Controls.OfType(Of Button)().Single(Function(x) x.Text = "Save").PerformClick()
                            End Sub)
                Find(Of Button)(f, "Button_SaveChart").PerformClick()
                Find(Of Button)(f, "Button_Close").PerformClick()
            End Sub)
        ' A JPEG file starts with the bytes FF D8, so this checks that the saved file is a JPEG.
        Assert.Equal({&HFF, &HD8}, File.ReadAllBytes(jpeg).Take(2).Select(Function(b) CInt(b)))
        ' Reopening the chart for the same reader shows the theme and type chosen last time.
        ClickMenu(reader, "Chart...", Sub(f) Assert.Equal("Fire|Line", Find(Of ComboBox)(f, "ComboBox_Theme").SelectedItem & "|" & Find(Of ComboBox)(f, "ComboBox_Type").SelectedItem))
        ' The writer charts its own input tree, taking the values 4 and 5 from the second branch.
        ClickMenu(Writer(Temp("w.xlsx"), False, False, {"x", "y"}, {"4", "5"}), "Chart...",
            Sub(f) Assert.Equal({4.0, 5.0}, Find(Of Chart)(f, "Chart_Grasshopper").Series(0).Points.Select(Function(p) p.YValues(0))))
    End Sub

    <Fact> Sub LaunchApplication()
        Dim script = Temp("run.sh"), marker = script & ".done"
        ' The script only creates a marker file, which shows that it ran. chmod +x below makes it
        ' executable.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        ' Success leaves output 0 empty. The process is not waited on, so the marker is polled up
        ' to 100 times at 50 ms, 5 seconds in all.
        Assert.Empty(Out(Solve(New LunchBox.WF_LaunchApp(), True, script), 0))
        Dim waited = 0
        While Not File.Exists(marker) AndAlso waited < 100
            Threading.Thread.Sleep(50) : waited += 1
        End While
        Assert.True(File.Exists(marker))
        ' A missing file gives a message containing Exception.
        Assert.Contains("Exception", CStr(Out(Solve(New LunchBox.WF_LaunchApp(), True, Temp("missing")), 0).Single()))
    End Sub

    <Fact> Sub LayerReference()
        Dim doc = RhinoDoc.ActiveDoc
        Dim a = "A" & Guid.NewGuid().ToString(), b = "B" & Guid.NewGuid().ToString()
        Dim att As New ObjectAttributes() With {.LayerIndex = doc.Layers.Add(a, Color.Red), .Name = "one"}
        att.SetUserString("k1", "v1") : att.SetUserString("k2", "v2")
        Dim id1 = doc.Objects.Add(New LineCurve(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), att)
        Dim id2 = doc.Objects.Add(New LineCurve(New Point3d(0, 0, 0), New Point3d(2, 0, 0)), New ObjectAttributes() With {.LayerIndex = att.LayerIndex, .Name = "two"})
        Dim id3 = doc.Objects.Add(New LineCurve(New Point3d(0, 0, 0), New Point3d(3, 0, 0)), New ObjectAttributes() With {.LayerIndex = doc.Layers.Add(b, Color.Red), .Name = "three"})
        ' The name missing matches no layer, so path {1} appears in no output. Each branch {i}
        ' holds the objects of the i-th layer name.
        Dim c = Solve(New LunchBox.WF_LayerReference(), True, {a, "missing", b})
        Assert.Equal({"{0}Curve|Curve", "{2}Curve"}, Tree(c, 0))
        Assert.Equal({"{0}one|two", "{2}three"}, Tree(c, 1))
        ' User strings go one branch per object, {i;j}. Object one has v1 and v2, and the others
        ' get a single null item, shown as -.
        Assert.Equal({"{0;0}v1|v2", "{0;1}-", "{2;0}-"}, Tree(c, 2))
        Assert.Equal({"{0}" & id1.ToString() & "|" & id2.ToString(), "{2}" & id3.ToString()}, Tree(c, 3))
    End Sub

    <Fact> Sub RhinoCommand()
        ' The Guid hash puts a fresh x value in the command, so a history line from an earlier run
        ' cannot match.
        Dim command = "_Line 0,0,0 " & Guid.NewGuid().GetHashCode() & ",0,0"
        Solve(New LunchBox.WF_RhinoCommand(), False, command)
        ' With the toggle off, nothing reaches the command history.
        Assert.DoesNotContain(command, RhinoApp.CommandHistoryWindowText)
        Solve(New LunchBox.WF_RhinoCommand(), True, command)
        Assert.EndsWith(command & Environment.NewLine, RhinoApp.CommandHistoryWindowText)
    End Sub

    <Fact> Sub ObjectSave()
        Dim doc = RhinoDoc.ActiveDoc, count = doc.Objects.Count
        Dim target = Temp("out.3dm"), layer = "Export" & Guid.NewGuid().ToString()
        Dim geometry As New List(Of Object) From {New LineCurve(New Point3d(0, 0, 0), New Point3d(1, 2, 0)), Rect().ToBrep()}
        ' The inputs are toggle, folder, file name, geometry list, layer, object name, object
        ' colour and layer colour. The file shows Blue as the object colour and Green, RGB
        ' 0,128,0, on the layer.
        Solve(New LunchBox.WF_Save(), True, Path.GetDirectoryName(target), "out.3dm", geometry, layer, "part", Color.Blue, Color.Green)
        Dim lines = File.ReadAllLines(target)
        Assert.Equal(10, lines.Length)
        Assert.Equal({"  layer: " & layer & " (0,128,0)", "  name: part", "  colour: 0,0,255", "  geometry: LineCurve from 0,0,0 to 1,2,0"}, lines.Skip(1).Take(4))
        Assert.Equal("  geometry: Brep from 0,0,0 to 10,4,0", lines(9))
        ' No object is left in the document, but the layer stays with the colour given.
        Assert.Equal(count, doc.Objects.Count)
        Assert.Equal(Color.Green, doc.Layers(doc.Layers.Find(layer, True)).Color)
    End Sub

    <Fact> Sub TreeToTableAndBackEmptyLayerAndWriteOff()
        Dim target = Temp("t.xlsx")
        Writer(target, False, False, {"a"}, {"1"})
        ' With writing off, no file is created.
        Assert.False(File.Exists(target))
        Writer(target, True, False, {"a", "b", "c"}, {"1"}, {"ignored"})
        ' The third branch has no heading and is dropped, because GhTreeToTable fills only the
        ' smaller of the heading and branch counts. The shorter second column is padded with empty
        ' cells, which read back as nulls (-).
        Assert.Equal({"{0}a|b|c", "{1}1|-|-"}, Tree(Solve(New LunchBox.WF_ExcelReadNew(), True, target, "Data"), 1))
        Dim doc = RhinoDoc.ActiveDoc
        Dim full = "F" & Guid.NewGuid().ToString(), empty = "E" & Guid.NewGuid().ToString()
        doc.Objects.Add(New LineCurve(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), New ObjectAttributes() With {.LayerIndex = doc.Layers.Add(full, Color.Red)})
        doc.Layers.Add(empty, Color.Red)
        Assert.Single(Tree(Solve(New LunchBox.WF_LayerReference(), True, {full}), 0))
        ' A layer with no objects adds no branch, so naming an empty layer next to a full one
        ' still gives a single branch.
        Assert.Single(Tree(Solve(New LunchBox.WF_LayerReference(), True, {full, empty}), 0))
    End Sub
End Class
