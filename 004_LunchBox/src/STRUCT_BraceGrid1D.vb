' Builds a braced grid of centerlines on a surface: nodes at every grid point, primary members
' along both parameter directions, and one diagonal brace per cell, with every brace running the
' same way. The loops visit (uDiv + 1) * (vDiv + 1) grid points. Each point emits the members to
' its +U and +V neighbours and, when it is a cell's lower corner, that cell's brace, so no member
' is produced twice. Primary lines from both directions share a single list.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry


Public Class STRUCT_BraceGrid1D
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Braced Grid 1-D Structure", "GridBraced1D", "Creates a 1-Direction braced grid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{1a94ee6b-7fec-4484-bd54-1e8376770b9b}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_BraceGrid1D
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Primary Lines", "LinesA", "Centerlines of the Primary structure.")
        pManager.Register_GenericParam("Brace Lines", "LinesB", "Centerlines of the Brace structure.")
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
        Srf.SetDomain(1, vDom)

        Dim PrimaryLines As New List(Of Line)
        Dim BraceLines As New List(Of Line)

        Dim Nodes As New List(Of Point3d)
        Dim UMap As Double = 1 / uDiv
        Dim VMap As Double = 1 / vDiv
        ' The bounds are inclusive because the loop walks grid points, not cells; uDiv = 10 gives
        ' 11 columns of nodes.
        For U As Integer = 0 To uDiv
            For V As Integer = 0 To vDiv
                Dim P As Point3d = Srf.PointAt(U * UMap, V * VMap)
                Nodes.Add(P)
                ' The guards stop members at the last column and row so no end is evaluated past
                ' parameter 1. For uDiv = vDiv = 2 this yields 9 nodes, 12 primary lines and 4
                ' braces.
                If U < uDiv Then
                    Dim P2 As Point3d = Srf.PointAt((U + 1) * UMap, V * VMap)
                    Dim Ln As New Line(P, P2)
                    PrimaryLines.Add(Ln)
                End If
                If V < vDiv Then
                    Dim P2 As Point3d = Srf.PointAt(U * UMap, (V + 1) * VMap)
                    Dim Ln As New Line(P, P2)
                    PrimaryLines.Add(Ln)
                End If
                If U < uDiv And V < vDiv Then
                    ' P2 is the same point as P. Each brace runs from the cell's low u, low v
                    ' corner to its high u, high v corner, in the same direction in every cell.
                    Dim P2 As Point3d = Srf.PointAt(U * UMap, V * VMap)
                    Dim P3 As Point3d = Srf.PointAt((U + 1) * UMap, (V + 1) * VMap)
                    Dim Ln As New Line(P2, P3)
                    BraceLines.Add(Ln)
                End If
            Next
        Next
        ' Primary lines alternate between the U and V directions where both exist, so the list is
        ' not sorted by direction.
        DA.SetDataList(0, PrimaryLines)
        DA.SetDataList(1, BraceLines)
        DA.SetDataList(2, Nodes)
    End Sub

End Class
