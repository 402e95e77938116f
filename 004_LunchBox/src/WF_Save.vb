' Exports geometry from Grasshopper to a file by briefly adding it to the active Rhino document
' and then exporting just those objects. RegisterInputParams sets up the file location, file name,
' target layer, object name and two colours, both defaulting to white. SolveInstance adds,
' selects, exports and deletes in that order, and each step relies on the ids collected from the
' one before.
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports System

Public Class WF_Save
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Object Save", "Save", "Saves geometry to a specified file location.", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{6979c478-e349-46f8-89f2-202310f599f4}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_ExportMesh
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        'INPUT COLORS
        Dim col_obj As New System.Drawing.Color
        ' Both colours are created empty and then set to white below; white becomes the default of
        ' the two colour inputs.
        Dim col_layer As New System.Drawing.Color

        'MAKE
        col_obj = Drawing.Color.White
        col_layer = Drawing.Color.White

        'INPUTS
        pManager.AddBooleanParameter("Bake Toggle", "Bake", "Set to 'True' to bake objects.", Grasshopper.Kernel.GH_ParamAccess.item, False)
        pManager.AddTextParameter("File Directory", "Dir", "Target directory of the file", Grasshopper.Kernel.GH_ParamAccess.item)
        pManager.AddTextParameter("File Name", "File", "Name of the file with extension (*.3dm, *.dwg, *.sat, *.stl, *.obj, etc).", Grasshopper.Kernel.GH_ParamAccess.item, "GH_Obj.3dm")
        pManager.AddGenericParameter("Geometry Objects", "Objects", "Geometry to save.", Grasshopper.Kernel.GH_ParamAccess.list)
        pManager.AddTextParameter("Layer", "Layer", "Bake geometry to a layer.", Grasshopper.Kernel.GH_ParamAccess.item, "GH_Export")
        pManager.AddTextParameter("Object Name", "objName", "Name of the geometry object.", Grasshopper.Kernel.GH_ParamAccess.item, "GH_Obj")
        pManager.AddColourParameter("Object Color", "objColor", "Color of the geometry object.", Grasshopper.Kernel.GH_ParamAccess.item, col_obj)
        pManager.AddColourParameter("Layer Color", "layerColor", "Color of the geometry layer.", Grasshopper.Kernel.GH_ParamAccess.item, col_layer)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    End Sub

    ''' <summary>
    ''' While Bake is True, adds the objects to the active document on the layer (made with the layer
    ''' colour when missing) with the name and colour, exports exactly those to Dir\File, then removes them.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim bake As Boolean = False
        Dim fileDir As String = Nothing
        Dim fileName As String = Nothing
        Dim objs As New List(Of Rhino.Geometry.GeometryBase)
        Dim layerName As String = Nothing
        Dim objName As String = Nothing
        Dim objColor As System.Drawing.Color
        Dim layerColor As System.Drawing.Color
        DA.GetData(0, bake)
        DA.GetData(1, fileDir)
        DA.GetData(2, fileName)
        DA.GetDataList(3, objs)
        DA.GetData(4, layerName)
        DA.GetData(5, objName)
        DA.GetData(6, objColor)
        DA.GetData(7, layerColor)

        If bake = True Then
            Dim doc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
            Dim layerIndex As Integer = doc.Layers.Find(layerName, True)
            ' An existing layer is used as it is, so layerColor only takes effect when the layer
            ' is created here.
            If layerIndex < 0 Then layerIndex = doc.Layers.Add(layerName, layerColor)

            Dim att As New Rhino.DocObjects.ObjectAttributes
            att.LayerIndex = layerIndex
            att.Name = objName
            att.ObjectColor = objColor
            ' Without ColorFromObject the object would show its layer colour and objColor would be
            ' ignored.
            att.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject

            Dim ids As New List(Of Guid)
            For Each obj As Rhino.Geometry.GeometryBase In objs
                ' The returned ids are kept so that the later steps select, export and delete only
                ' these objects and leave the rest of the document alone.
                ids.Add(doc.Objects.Add(obj, att))
            Next

            ' Clearing the selection first keeps objects the user had selected out of the export.
            doc.Objects.UnselectAll()
            For Each id As Guid In ids
                doc.Objects.Select(id, True)
            Next
            ' Only the selected objects are exported. With Dir set to a folder named Exports and
            ' the default file name, Path.Combine gives Exports\GH_Obj.3dm.
            doc.ExportSelected(System.IO.Path.Combine(fileDir, fileName))
            For Each id As Guid In ids
                ' Deleting by the same ids removes the temporary objects again, so the document
                ' ends as it was, apart from any newly created layer and the cleared selection.
                doc.Objects.Delete(id, True)
            Next
        End If
    End Sub
End Class
