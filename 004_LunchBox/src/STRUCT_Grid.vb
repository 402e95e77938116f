' Builds a plain rectangular grid of centerlines on a surface. It places a node at every point of
' a (uDiv + 1) by (vDiv + 1) parameter grid and draws a line from each node to its next neighbour
' in U and in V. The surface domains are reset to 0..1 first so grid indices scale directly into
' parameters. Nodes come out ordered with V varying fastest, and lines of both directions are
' interleaved in one list.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

Public Class STRUCT_Grid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Grid Structure", "Grid", "Creates a simple grid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{5eb96a5f-25c4-4e53-8d8f-d31479da272e}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_Grid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Structure Lines", "Lines", "Centerlines of the structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim Srf As Surface = Nothing
        Dim uDiv As Integer = 0
        Dim vDiv As Integer = 0
        DA.GetData(0, Srf)
        DA.GetData(1, uDiv)
        DA.GetData(2, vDiv)

        Dim uCrv, vCrv As Double
        Srf.GetSurfaceSize(uCrv, vCrv)
        Dim uDom As New Interval(0, 1)
        Dim vDom As New Interval(0, 1)
        Srf.SetDomain(0, uDom)
        ' With both domains set to 0..1, the top index uDiv times uMap reaches the surface edge at
        ' parameter 1.
        Srf.SetDomain(1, vDom)
        Dim Lns As New List(Of Line)
        Dim Nodes As New List(Of Point3d)
        Dim uMap As Double = 1 / uDiv
        Dim vMap As Double = 1 / vDiv

        ' The bounds are inclusive because the loop visits grid points. For uDiv = 3 and vDiv = 2
        ' this gives 12 nodes, 9 lines along U and 8 along V, 17 lines in all.
        For U As Integer = 0 To uDiv
            For V As Integer = 0 To vDiv
                Dim Pt As Point3d = Srf.PointAt(U * uMap, V * vMap)
                Nodes.Add(Pt)
                ' Only nodes before the last column draw a U line, so each edge is emitted once
                ' and none is evaluated beyond parameter 1.
                If U < uDiv Then
                    Dim P1 As Point3d = Srf.PointAt((U + 1) * uMap, V * vMap)

                    Dim Ln As New Line(Pt, P1)
                    Lns.Add(Ln)
                End If
                ' The V line uses the same rule along the other direction, stopping at the last
                ' row.
                If V < vDiv Then
                    Dim P1 As Point3d = Srf.PointAt(U * uMap, (V + 1) * vMap)
                    Dim Ln As New Line(Pt, P1)
                    Lns.Add(Ln)
                End If
            Next
        Next
        DA.SetDataList(0, Lns)
        DA.SetDataList(1, Nodes)


    End Sub
End Class
