' Builds a diagrid on a surface by keeping only grid points whose index sum U + V has a chosen
' parity, and joining each kept point to the kept points diagonally ahead of it in U. The Type
' toggle picks the parity: True keeps odd sums and False keeps even sums, which shifts the whole
' lattice by one cell. Lines and nodes go to two separate flat lists.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

Public Class STRUCT_Diagrid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Diagrid Structure", "Diagrid", "Creates a diagrid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{370e8c20-a977-45d1-987d-d26c4a4df0ca}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_Diagrid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        pManager.AddBooleanParameter("Type", "T", "Toggle diagrid type.", GH_ParamAccess.item, True)

    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Structure Lines", "Lines", "Centerlines of the structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim Srf As Surface = Nothing
        Dim uDiv As Integer = 0
        Dim vDiv As Integer = 0
        Dim Tgl As Boolean = False
        DA.GetData(0, Srf)
        DA.GetData(1, uDiv)
        DA.GetData(2, vDiv)
        DA.GetData(3, Tgl)

        Dim uCrv, vCrv As Double
        Srf.GetSurfaceSize(uCrv, vCrv)
        Dim uDom As New Interval(0, 1)
        Dim vDom As New Interval(0, 1)
        Srf.SetDomain(0, uDom)
        Srf.SetDomain(1, vDom)
        Dim Lns As New List(Of Line)
        Dim Nodes As New List(Of Point3d)
        Dim uMap As Double = 1 / uDiv
        Dim vMap As Double = 1 / vDiv
        Dim T As Integer
        ' T is the required remainder of (U + V) Mod 2, so True selects odd index sums.
        If Tgl = True Then
            T = 1
        Else
            T = 0
        End If
        For U As Integer = 0 To uDiv
            For V As Integer = 0 To vDiv
                ' This forms a checkerboard. The diagonal neighbours (U + 1, V ± 1) have an index
                ' sum that differs by 0 or 2, so they share the parity and each line joins two
                ' kept nodes.
                If (U + V) Mod 2 = T Then
                    Dim Pt As Point3d = Srf.PointAt(U * uMap, V * vMap)
                    Nodes.Add(Pt)
                End If
                ' Each kept node draws lines only toward U + 1, so each diagonal is produced once;
                ' the last column has no further column to reach.
                If (U + V) Mod 2 = T And U < uDiv Then
                    Dim P1 As Point3d = Srf.PointAt(U * uMap, V * vMap)
                    ' The V guards drop the diagonal that would leave the grid at the bottom or
                    ' top edge. For uDiv = vDiv = 2 with T = 0, five nodes are kept and four lines
                    ' meet at the centre node (1,1).
                    If V > 0 Then
                        Dim P2 As Point3d = Srf.PointAt((U + 1) * uMap, (V - 1) * vMap)
                        Dim Ln As New Line(P1, P2)
                        Lns.Add(Ln)
                    End If
                    If V < vDiv Then
                        Dim P3 As Point3d = Srf.PointAt((U + 1) * uMap, (V + 1) * vMap)
                        Dim Ln As New Line(P1, P3)
                        Lns.Add(Ln)
                    End If
                End If
            Next
        Next
        DA.SetDataList(0, Lns)
        DA.SetDataList(1, Nodes)

    End Sub


End Class
