' Lays out a running-bond pattern of four-corner panels on a surface. Rows of whole cells
' alternate with rows shifted by half a cell, and half-width panels fill both ends of each shifted
' row. The surface is reparameterized to the unit square and then transposed, so the loop's U
' index walks the original V direction and the rows alternate along the original U. Each panel is
' a NURBS surface spanned by four evaluated corner points, and all panels go into one flat list in
' loop order.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry


Public Class PANEL_QuadStag
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Staggered Quad Panels", "QuadStag", "Creates staggered quad panels on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{797e3a90-16e6-4cfc-9a0b-d0d494d9d598}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_QuadStag
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Panels", "Panels", "Panel system.")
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
        Srf.SetDomain(1, vDom)
        ' Transpose swaps the parameter directions. Both domains are already 0..1, so the
        ' parameters below stay in range, and the U Divisions input now divides what was the
        ' surface's V direction.
        Srf = Srf.Transpose()

        Dim Panels As New List(Of NurbsSurface)
        Dim UMap As Double = 1 / uDiv
        Dim VMap As Double = 1 / vDiv
        For U As Integer = 0 To uDiv - 1
            For V As Integer = 0 To vDiv - 1
                ' Even rows use whole cells aligned with the grid, giving uDiv panels per row.
                If V Mod 2 = 0 Then

                    Dim P0 As Point3d = Srf.PointAt(U * UMap, V * VMap)
                    Dim P1 As Point3d = Srf.PointAt((U + 1) * UMap, V * VMap)
                    Dim P2 As Point3d = Srf.PointAt((U + 1) * UMap, (V + 1) * VMap)
                    Dim P3 As Point3d = Srf.PointAt(U * UMap, (V + 1) * VMap)
                    Dim P As NurbsSurface = NurbsSurface.CreateFromCorners(P0, P1, P2, P3)
                    Panels.Add(P)
                End If
                If V Mod 2 = 1 Then
                    ' Odd rows are shifted by half a cell, running from U + 0.5 to U + 1.5. The
                    ' last column is skipped because U + 1.5 would pass parameter 1. With uDiv = 4
                    ' the shifted panels span 0.125–0.375, 0.375–0.625 and 0.625–0.875.
                    If U < uDiv - 1 Then
                        Dim P0 As Point3d = Srf.PointAt((U + 0.5) * UMap, V * VMap)
                        Dim P1 As Point3d = Srf.PointAt((U + 1.5) * UMap, V * VMap)
                        Dim P2 As Point3d = Srf.PointAt((U + 1.5) * UMap, (V + 1) * VMap)
                        Dim P3 As Point3d = Srf.PointAt((U + 0.5) * UMap, (V + 1) * VMap)
                        Dim P As NurbsSurface = NurbsSurface.CreateFromCorners(P0, P1, P2, P3)
                        Panels.Add(P)
                    End If
                    ' The first column of an odd row gets a half panel from the 0 edge to U + 0.5
                    ' so the row starts flush with the surface edge.
                    If U = 0 Then
                        Dim P0 As Point3d = Srf.PointAt(U * UMap, V * VMap)
                        Dim P1 As Point3d = Srf.PointAt((U + 0.5) * UMap, V * VMap)
                        Dim P2 As Point3d = Srf.PointAt((U + 0.5) * UMap, (V + 1) * VMap)
                        Dim P3 As Point3d = Srf.PointAt(U * UMap, (V + 1) * VMap)
                        Dim P As NurbsSurface = NurbsSurface.CreateFromCorners(P0, P1, P2, P3)
                        Panels.Add(P)
                    End If
                    ' The last column gets the matching half panel up to the 1 edge (0.875 to 1
                    ' when uDiv = 4), so an odd row holds uDiv + 1 panels. When uDiv = 1, both
                    ' half panels come from the same iteration and there is no whole shifted
                    ' panel.
                    If U = uDiv - 1 Then
                        Dim P0 As Point3d = Srf.PointAt((U + 0.5) * UMap, V * VMap)
                        Dim P1 As Point3d = Srf.PointAt((U + 1) * UMap, V * VMap)
                        Dim P2 As Point3d = Srf.PointAt((U + 1) * UMap, (V + 1) * VMap)
                        Dim P3 As Point3d = Srf.PointAt((U + 0.5) * UMap, (V + 1) * VMap)
                        Dim P As NurbsSurface = NurbsSurface.CreateFromCorners(P0, P1, P2, P3)
                        Panels.Add(P)
                    End If
                End If

            Next
        Next
        DA.SetDataList(0, Panels)
    End Sub

End Class
