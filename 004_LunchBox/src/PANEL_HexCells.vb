' Lays out hexagonal cells over a surface as closed polylines and returns the center point of each
' cell. The surface domain is reset to 0..1 and split into a DivU by DivV grid. Only grid nodes
' whose i + j is even become cell centers, forming a checkerboard. Each cell takes its six
' vertices from its own column and the columns on either side, shifted in V by t or 1 - t steps.
' Cells on the grid boundary lose the vertices that would fall outside the surface and are built
' from fewer points.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry

Public Class PANEL_HexCells
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Hexagon Cells", "Hex", "Creates hexagonal cells on surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{56dba203-8834-40e4-8e98-cf64f2b791a6}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.PANEL_HexCells
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' t sets how far vertices move off grid rows: side vertices sit t steps above and below
        ' the node's row, and the top and bottom vertices sit 1 - t steps away.
        pManager.AddNumberParameter("t Parameter", "t", "A parameter value to transform the hexagon angle.", GH_ParamAccess.item, 0.25)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Hexagon Cells", "Cells", "Closed Polyline Cells.")
        pManager.Register_GenericParam("Centers", "Centers", "Centers of the hexagon cells")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        ' Set up variables for inputs
        Dim _Srf As Surface = Nothing
        Dim _DivU As Integer = Nothing
        Dim _DivV As Integer = Nothing
        Dim param As Double = Nothing

        DA.GetData(0, _Srf)
        DA.GetData(1, _DivU)
        DA.GetData(2, _DivV)
        DA.GetData(3, param)

        ' Seperate UV info from the surface
        Dim uVal As Double
        Dim vVal As Double

        _Srf.GetSurfaceSize(uVal, vVal)

        ' Normalize the Srf domain
        Dim itv1 As New Interval(0, 1)
        Dim itv2 As New Interval(0, 1)
        ' Resetting both domains to 0..1 lets i * stepU and j * stepV run from 0 to exactly 1;
        ' this changes the surface object read from input.
        _Srf.SetDomain(0, itv1)
        _Srf.SetDomain(1, itv2)

        Dim cellCrv As New List(Of PolylineCurve)

        ' Example: 10 divisions give a step of 0.1, and the loops below visit 11 node positions
        ' per direction.
        Dim stepU As Double = 1 / _DivU
        Dim stepV As Double = 1 / _DivV

        Dim vShift As Double = param

        ' Relative to node (i, j) in grid steps: ptUL is (i-1, j+t), ptUR (i-1, j-t), ptV (i,
        ' j-1+t), ptDR (i+1, j-t), ptDL (i+1, j+t), and the top vertex (i, j+1-t).
        Dim ptUL As Point3d ' Now the top left
        Dim ptUR As Point3d ' Now the bottom left
        Dim ptV As Point3d ' Now the top right
        Dim ptDL As Point3d ' Now the far left
        Dim ptDR As Point3d  'Now the far right
        ' cenPt first holds the node itself, which is stored in centers, and is then reused for
        ' the top vertex before the polyline is built.
        Dim cenPt As Point3d

        Dim ptListA As New List(Of Point3d)
        Dim ptListB As New List(Of Point3d)
        Dim ptListC As New List(Of Point3d)
        Dim ptListD As New List(Of Point3d)
        Dim ptListE As New List(Of Point3d)
        Dim ptListF As New List(Of Point3d)
        Dim centers As New List(Of Point3d)

        For i As Integer = 0 To _DivU
            For j As Integer = 0 To _DivV
                ' Checkerboard filter: with 10 by 10 divisions, 61 of the 121 nodes pass, and each
                ' passing node adds one center.
                If (i + j) Mod 2 = 0 Then

                    ' Set the first point with adustments so it does not go out of bounds
                    If i > 0 Then
                        ' When the offset would pass the last row, the vertex is clamped to row j,
                        ' so on the top row the upper side vertices fall back to the node's row.
                        If j + vShift > _DivV Then
                            ptUL = _Srf.PointAt((i - 1) * stepU, j * stepV)
                            ptListA.Add(ptUL)
                        Else
                            ptUL = _Srf.PointAt((i - 1) * stepU, (j + vShift) * stepV)
                            ptListA.Add(ptUL)
                        End If

                        ' For positive t this happens only at j = 0, which drops the lower side
                        ' vertex onto row 0.
                        If j - vShift < 0 Then
                            ptUR = _Srf.PointAt((i - 1) * stepU, j * stepV)
                            ptListB.Add(ptUR)
                        Else
                            ptUR = _Srf.PointAt((i - 1) * stepU, (j - vShift) * stepV)
                            ptListB.Add(ptUR)
                        End If

                        cenPt = _Srf.PointAt(i * stepU, j * stepV)
                        centers.Add(cenPt)
                    Else
                        ' The first column has no column to its left, so both left vertices
                        ' collapse onto the node.
                        ptUL = _Srf.PointAt(i * stepU, j * stepV)
                        ptListA.Add(ptUL)

                        ptUR = _Srf.PointAt(i * stepU, j * stepV)
                        ptListB.Add(ptUR)

                        cenPt = _Srf.PointAt(i * stepU, j * stepV)
                        centers.Add(cenPt)
                    End If

                    If j > 0 Then
                        ' Since j is at least 1 here, this is reached only for negative t, and row
                        ' j - 1 is used instead.
                        If j - (1 - vShift) < 0 Then
                            ptV = _Srf.PointAt(i * stepU, (j - 1) * stepV)
                            ptListC.Add(ptV)
                        Else
                            ptV = _Srf.PointAt(i * stepU, (j - (1 - vShift)) * stepV)
                            ptListC.Add(ptV)
                        End If
                    Else
                        ' On the bottom row the lower vertex collapses onto the node.
                        ptV = _Srf.PointAt(i * stepU, j * stepV)
                        ptListC.Add(ptV)
                    End If

                    ' In the last column (i = DivU) the right vertices collapse onto the node
                    ' instead.
                    If i < _DivU Then
                        If j + vShift > _DivV Then
                            ptDL = _Srf.PointAt((i + 1) * stepU, j * stepV)
                            ptListE.Add(ptDL)
                        Else
                            ptDL = _Srf.PointAt((i + 1) * stepU, (j + vShift) * stepV)
                            ptListE.Add(ptDL)
                        End If

                        If j - vShift < 0 Then
                            ptDR = _Srf.PointAt((i + 1) * stepU, j * stepV)
                            ptListD.Add(ptDR)
                        Else
                            ptDR = _Srf.PointAt((i + 1) * stepU, (j - vShift) * stepV)
                            ptListD.Add(ptDR)
                        End If
                    Else
                        ptDL = _Srf.PointAt(i * stepU, j * stepV)
                        ptListE.Add(ptDL)

                        ptDR = _Srf.PointAt(i * stepU, j * stepV)
                        ptListD.Add(ptDR)
                    End If

                    ' This overwrites cenPt with the top vertex after the node was stored; on the
                    ' last row the vertex collapses onto the node.
                    If j <= _DivV - 1 Then
                        cenPt = _Srf.PointAt(i * stepU, (j + (1 - vShift)) * stepV)
                        ptListF.Add(cenPt)
                    Else
                        cenPt = _Srf.PointAt(i * stepU, j * stepV)
                        ptListF.Add(cenPt)
                    End If

                    ' Regular end points
                    If i > 0 And j > 0 And i < _DivU And j <= _DivV - 1 Then

                        ' Interior node: six vertices in order around the cell, closed by
                        ' repeating ptUL. With 10 by 10 divisions, t 0.25 and node (3, 5), the UV
                        ' points are (0.2, 0.525), (0.2, 0.475), (0.3, 0.425), (0.4, 0.475), (0.4,
                        ' 0.525) and (0.3, 0.575), around (0.3, 0.5).
                        Dim ptGroup As New List(Of Point3d)
                        ptGroup.Add(ptUL)
                        ptGroup.Add(ptUR)
                        ptGroup.Add(ptV)
                        ptGroup.Add(ptDR)
                        ptGroup.Add(ptDL)
                        ptGroup.Add(cenPt)
                        ptGroup.Add(ptUL)

                        Dim hexPanel As New PolylineCurve(ptGroup)
                        cellCrv.Add(hexPanel)

                        ' Special end cases
                    Else
                        ' UL corner
                        If i = 0 And j = 0 Then
                            ' At node (0, 0), ptUL, ptUR and ptV all sit on the node, so the node
                            ' appears only once.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(ptDL)
                            ptGroup.Add(cenPt)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' LL corner
                        If i = 0 And j = _DivV And _DivV Mod 2 = 0 Then
                            ' Only even i + j reach here, so j = DivV at i = 0 occurs only for an
                            ' even DivV, which makes the parity test agree with the filter.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptV)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(ptDL)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' UR corner
                        If i = _DivU And j = 0 And _DivU Mod 2 = 0 Then
                            ' The same parity reasoning holds for DivU; ptDR, ptDL and ptV all
                            ' equal the node, and ptDR stands for it.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptUR)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(cenPt)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' LR corner
                        If i = _DivU And j = _DivV Then
                            ' Reached only when DivU + DivV is even; either arm builds ptUL, ptUR,
                            ' ptV and the node, which cenPt equals on the last row.
                            If _DivU Mod 2 = 0 And _DivV Mod 2 = 0 Then
                                Dim ptGroup As New List(Of Point3d)
                                ptGroup.Add(ptUL)
                                ptGroup.Add(ptUR)
                                ptGroup.Add(ptV)
                                ptGroup.Add(cenPt)
                                ptGroup.Add(ptUL)
                                Dim newEndCrv As New PolylineCurve(ptGroup)
                                cellCrv.Add(newEndCrv)
                            Else
                                Dim ptGroup As New List(Of Point3d)
                                ptGroup.Add(ptUL)
                                ptGroup.Add(ptUR)
                                ptGroup.Add(ptV)
                                ptGroup.Add(cenPt)
                                ptGroup.Add(ptUL)
                                Dim newEndCrv As New PolylineCurve(ptGroup)
                                cellCrv.Add(newEndCrv)
                            End If
                        End If

                        ' Edge cases
                        ' Left edge
                        If i = 0 And j > 0 And j < _DivV Then
                            ' On the left edge, ptUL and ptUR both equal the node, so only ptUL is
                            ' kept and the polygon closes back at the node.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptV)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(ptDL)
                            ptGroup.Add(cenPt)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' Right edge
                        If i = _DivU And j > 0 And j < _DivV Then
                            ' On the right edge, ptDR and ptDL both equal the node, and ptDR
                            ' stands for it between ptV and the top vertex.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptUR)
                            ptGroup.Add(ptV)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(cenPt)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' Bottom edge
                        If j = 0 And i > 0 And i < _DivU Then
                            ' On the bottom edge, ptV equals the node and is left out, while ptUR
                            ' and ptDR have been clamped onto row 0.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptUR)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(ptDL)
                            ptGroup.Add(cenPt)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                        ' Top edge
                        If j = _DivV And i > 0 And i < _DivU Then
                            ' On the top edge, cenPt equals the node and is left out, while ptUL
                            ' and ptDL have been clamped onto row DivV.
                            Dim ptGroup As New List(Of Point3d)
                            ptGroup.Add(ptUL)
                            ptGroup.Add(ptUR)
                            ptGroup.Add(ptV)
                            ptGroup.Add(ptDR)
                            ptGroup.Add(ptDL)
                            ptGroup.Add(ptUL)
                            Dim newEndCrv As New PolylineCurve(ptGroup)
                            cellCrv.Add(newEndCrv)
                        End If

                    End If

                End If
            Next
        Next

        ' For positive division counts, each boundary node meets exactly one of the cases above,
        ' so cells and centers have equal counts and the same order.
        DA.SetDataList(0, cellCrv)
        DA.SetDataList(1, centers)

    End Sub

End Class
