' Splits each cell of a uDiv by vDiv parameter grid on a surface into two triangular panels along
' the diagonal from the cell's first corner to its third. After the surface domains are reset to
' 0..1, each cell is evaluated at its four corners and two three-point NURBS surfaces are
' appended. The output holds 2 * uDiv * vDiv panels, with each cell's pair adjacent.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

Public Class PANEL_TriA
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Triangular Panels A", "TriA", "Creates triangular panels on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{a1b5310f-eb7d-4534-9ca1-c0acad970a28}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_Tri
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
        ' With both domains set to 0..1, index times step is a valid parameter; the top index uDiv
        ' gives exactly 1.
        Srf.SetDomain(1, vDom)

        Dim Panels As New List(Of NurbsSurface)
        Dim UMap As Double = 1 / uDiv
        Dim VMap As Double = 1 / vDiv
        For U As Integer = 0 To uDiv - 1
            For V As Integer = 0 To vDiv - 1
                ' The corners go round the cell in parameter space, starting at its low u, low v
                ' corner.
                Dim P1 As Point3d = Srf.PointAt(U * UMap, V * VMap)
                Dim P2 As Point3d = Srf.PointAt((U + 1) * UMap, V * VMap)
                Dim P3 As Point3d = Srf.PointAt((U + 1) * UMap, (V + 1) * VMap)
                Dim P4 As Point3d = Srf.PointAt(U * UMap, (V + 1) * VMap)
                ' PA uses P1, P2, P3 and PB uses P3, P4, P1. Both triangles share the diagonal
                ' P1–P3 and list their corners in the same rotational order as the cell.
                Dim PA As NurbsSurface = NurbsSurface.CreateFromCorners(P1, P2, P3)
                Dim PB As NurbsSurface = NurbsSurface.CreateFromCorners(P3, P4, P1)

                Panels.Add(PA)
                Panels.Add(PB)
            Next
        Next
        DA.SetDataList(0, Panels)
    End Sub

End Class
