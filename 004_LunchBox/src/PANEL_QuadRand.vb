' Panelizes a surface into strips along U, and cuts each strip along V into panels whose lengths
' are a random whole number of grid cells drawn from a seeded generator. Each panel is a NURBS
' surface built through the grid points on its two long edges, so it passes through every grid row
' it spans. Because the generator is rebuilt from the Seed input on each solve, the same seed and
' divisions reproduce the same layout.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry


Public Class PANEL_QuadRand
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Random Quad Panels", "QuadRand", "Creates randomly staggered quad panels on a surface", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{baec1561-6b4d-43f1-a0a5-6bdc5e7a4546}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_QuadRand
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("Random Seed", "S", "Seed value for randomization.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Panels", "Panels", "Panel system.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim Srf As Surface = Nothing
        Dim uDiv As Integer = 0
        Dim vDiv As Integer = 0
        Dim Seed As Integer = 0
        DA.GetData(0, Srf)
        DA.GetData(1, uDiv)
        DA.GetData(2, vDiv)
        DA.GetData(3, Seed)

        Dim uCrv, vCrv As Double
        Srf.GetSurfaceSize(uCrv, vCrv)
        Dim uDom As New Interval(0, 1)
        Dim vDom As New Interval(0, 1)
        Srf.SetDomain(0, uDom)
        Srf.SetDomain(1, vDom)
        ' A single generator serves all strips, so the lengths in a strip depend on how many draws
        ' the earlier strips consumed.
        Dim rnd As New Random(Seed)

        Dim Panels As New List(Of NurbsSurface)
        Dim UMap As Double = 1 / uDiv
        Dim VMap As Double = 1 / vDiv
        For U As Integer = 0 To uDiv - 1
            Dim V As Integer = 0
            While V <= vDiv - 1
                ' Next(1, 10) returns 1 through 9. The clamp makes the last panel end exactly at
                ' vDiv; for example vDiv = 10, V = 7 and a draw of 5 become Stag = 3, covering
                ' cells 7 to 9.
                Dim Stag As Integer = rnd.Next(1, 10)
                If V + Stag > vDiv Then Stag = vDiv - V
                Dim Ptls As New List(Of Point3d)
                ' A span of Stag cells has Stag + 1 grid rows. Each row adds its point on the U
                ' edge and then its point on the U + 1 edge.
                For iVD As Integer = 0 To Stag
                    Dim P0 As Point3d = Srf.PointAt(U * UMap, (V + iVD) * VMap)
                    Dim P1 As Point3d = Srf.PointAt((U + 1) * UMap, (V + iVD) * VMap)
                    Ptls.Add(P0)
                    Ptls.Add(P1)
                Next
                ' The point counts passed are Stag + 1 by 2, matching the order in which the rows
                ' and edge pairs were added above.
                Dim P As NurbsSurface = NurbsSurface.CreateFromPoints(Ptls, Stag + 1, 2, 3, 3)
                Panels.Add(P)
                ' Advancing by Stag starts the next panel on the row where this one ended, so the
                ' panels in a strip tile it without gaps or overlap.
                V += Stag
            End While
        Next
        DA.SetDataList(0, Panels)
    End Sub

End Class
