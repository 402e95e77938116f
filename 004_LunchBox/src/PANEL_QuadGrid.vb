' Divides a surface into a uDiv by vDiv grid of quad cells. For each cell it reports the four
' corner points, the point at the cell's parametric centre and the surface normal there. The
' surface is first reparameterized to the unit square in both directions, so a cell index times
' 1/uDiv or 1/vDiv is directly a surface parameter. The six outputs are parallel lists: the same
' index in each refers to the same cell, ordered with V varying fastest inside U.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry


Public Class PANEL_QuadGrid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Quad Grid", "QGrid", "Creates a quad corner point grid on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Secondary exposure places the component in the second group of its toolbar panel
            ' rather than the first.
            Return GH_Exposure.secondary
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{bbfd3f3f-7c53-4842-b980-ecfd6de033e1}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_QuadGrid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Corner Point 1", "C1", "The first corner point")
        pManager.Register_GenericParam("Corner Point 2", "C2", "The second corner point")
        pManager.Register_GenericParam("Corner Point 3", "C3", "The third corner point")
        pManager.Register_GenericParam("Corner Point 4", "C4", "The fourth corner point")
        pManager.Register_GenericParam("Mid Point", "MPt", "The midpoint of the quad.")
        pManager.Register_GenericParam("Normals", "N", "Normal vector at midpoint.")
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
        ' Resetting both domains to 0..1 lets the loop treat U * UMap as a normalized parameter;
        ' without it the grid would cover only the 0..1 part of a surface whose domain is wider.
        Srf.SetDomain(0, uDom)
        Srf.SetDomain(1, vDom)

        Dim Corners1 As New List(Of Point3d)
        Dim Corners2 As New List(Of Point3d)
        Dim Corners3 As New List(Of Point3d)
        Dim Corners4 As New List(Of Point3d)
        Dim PtLs As New List(Of Point3d)
        Dim NrmLs As New List(Of Vector3d)

        ' One step in parameter space; for example uDiv = 4 gives UMap = 0.25, so cell U = 2 spans
        ' u parameters 0.5 to 0.75.
        Dim UMap As Double = 1 / uDiv
        Dim VMap As Double = 1 / vDiv
        For U As Integer = 0 To uDiv - 1
            For V As Integer = 0 To vDiv - 1
                ' Corners go round the cell in parameter space: P1 at the low u and low v corner,
                ' P2 at high u, P3 at high u and high v, P4 at high v. Neighbouring cells share
                ' corners, so an interior grid point appears once in each of the four corner
                ' lists.
                Dim P1 As Point3d = Srf.PointAt(U * UMap, V * VMap)
                Dim P2 As Point3d = Srf.PointAt((U + 1) * UMap, V * VMap)
                Dim P3 As Point3d = Srf.PointAt((U + 1) * UMap, (V + 1) * VMap)
                Dim P4 As Point3d = Srf.PointAt(U * UMap, (V + 1) * VMap)
                ' The centre parameter is the cell's lower bound plus half a step; with UMap =
                ' 0.25 and U = 2 the u parameter is 0.625. The normal is evaluated at the same
                ' parameters so it belongs to the midpoint output.
                Dim MPt As Point3d = Srf.PointAt((U * UMap) + (0.5 * UMap), (V * VMap) + (0.5 * VMap))
                Dim Nrm As Vector3d = Srf.NormalAt((U * UMap) + (0.5 * UMap), (V * VMap) + (0.5 * VMap))


                Corners1.Add(P1)
                Corners2.Add(P2)
                Corners3.Add(P3)
                Corners4.Add(P4)
                PtLs.Add(MPt)
                NrmLs.Add(Nrm)

            Next
        Next
        ' Output indices follow the registration order, and all six lists hold uDiv * vDiv items.
        DA.SetDataList(0, Corners1)
        DA.SetDataList(1, Corners2)
        DA.SetDataList(2, Corners3)
        DA.SetDataList(3, Corners4)
        DA.SetDataList(4, PtLs)
        DA.SetDataList(5, NrmLs)
    End Sub

End Class
