' Panels a surface with quadrilaterals whose left side is shifted along V relative to the right
' side, so panels in neighboring columns meet with an offset. The surface domain is reset to 0..1
' and split into DivU by DivV cells. Rows after the first give full panels. The first row and an
' optional triangle on the top row fill the surface edges and go to the second output.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry

Public Class PANEL_SkewQuad
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Skewed Quads", "SQuads", "Creates 'skewed' quadrangular panels on a surface", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{f8895db4-74e9-40b6-a8dc-1ec8bb5bb6a3}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.PANEL_SkewQuad
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' With t 0, each panel's left side spans the row below its right side, a full step of
        ' skew; raising t moves the left side up by t steps.
        pManager.AddNumberParameter("t Parameter", "t", "A parameter value to set the amount of skew.", GH_ParamAccess.item, 0.0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Full Panels", "PanelsA", "Panel system.")
        pManager.Register_GenericParam("Edge Panels", "PanelsB", "Panel system.")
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
        ' Normalizing the domains makes i * stepU and j * stepV span 0 to 1; the surface object
        ' read from input is changed.
        _Srf.SetDomain(0, itv1)
        _Srf.SetDomain(1, itv2)

        Dim fullPanels As List(Of NurbsSurface) = New List(Of NurbsSurface)
        Dim edgePanels As List(Of NurbsSurface) = New List(Of NurbsSurface)

        Dim stepU As Double = 1 / _DivU
        Dim stepV As Double = 1 / _DivV

        For i As Integer = 0 To _DivU - 1
            For j As Integer = 0 To _DivV - 1
                ' Handles most cases
                If j > 0 Then
                    ' Corners in grid steps are A (i, j-1+t), B (i+1, j), C (i+1, j+1) and D (i,
                    ' j+t). Example with 10 V divisions, t 0.25 and j 3: A lands at V 0.225, D at
                    ' 0.325, B at 0.3 and C at 0.4.
                    Dim ptsA As Point3d = _Srf.PointAt(i * stepU, (j - (1 - param)) * stepV)
                    Dim ptsB As Point3d = _Srf.PointAt((i + 1) * stepU, j * stepV)
                    Dim ptsC As Point3d = _Srf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim ptsD As Point3d = _Srf.PointAt(i * stepU, (j + param) * stepV)

                    Dim panel As NurbsSurface = NurbsSurface.CreateFromCorners(ptsA, ptsB, ptsC, ptsD)
                    fullPanels.Add(panel)
                    ' Handles only indexing 0 in the j direction
                ElseIf j = 0 Then
                    ' On the first row, the left side starts at row 0 instead of t - 1, which
                    ' would fall below the surface; at t 0, ptsDBot equals ptsABot and the panel
                    ' degenerates to a triangle.
                    Dim ptsABot As Point3d = _Srf.PointAt(i * stepU, j * stepV)
                    Dim ptsBBot As Point3d = _Srf.PointAt((i + 1) * stepU, j * stepV)
                    Dim ptsCBot As Point3d = _Srf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim ptsDBot As Point3d = _Srf.PointAt(i * stepU, (j + param) * stepV)

                    Dim botPanel As NurbsSurface = NurbsSurface.CreateFromCorners(ptsABot, ptsBBot, ptsCBot, ptsDBot)
                    edgePanels.Add(botPanel)
                End If

                ' This test is separate, so the last row gets both its panel and this triangle,
                ' which spans from the left side's top at j + t up to row DivV. At t 1 that point
                ' would equal ptsC2, so the triangle is skipped.
                If j = _DivV - 1 And param < 1 Then
                    Dim ptsA2 As Point3d = _Srf.PointAt(i * stepU, (j + param) * stepV)
                    Dim ptsB2 As Point3d = _Srf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim ptsC2 As Point3d = _Srf.PointAt(i * stepU, (j + 1) * stepV)

                    Dim triPanel As NurbsSurface = NurbsSurface.CreateFromCorners(ptsB2, ptsC2, ptsA2)
                    edgePanels.Add(triPanel)
                End If
            Next
        Next

        ' Example: 10 by 10 divisions with t below 1 give 90 full panels and 20 edge panels, one
        ' bottom panel and one top triangle per column.
        DA.SetDataList(0, fullPanels)
        DA.SetDataList(1, edgePanels)

    End Sub

End Class
