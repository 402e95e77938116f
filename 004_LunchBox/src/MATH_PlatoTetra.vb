' Builds a tetrahedron, a truncated tetrahedron or an octahedron as one joined Brep, with every
' vertex lying on a sphere of the given radius about the input plane's origin. Four corners of a
' unit box on the plane are pushed onto the sphere and joined into four triangular faces. The
' truncation value then picks a branch. The first outputs that tetrahedron as is. The second cuts
' each wireframe edge at two points and rebuilds hexagon and triangle faces. The third cuts each
' edge at its midpoint and rebuilds eight triangles.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry

Public Class MATH_PlatoTetra
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Platonic Tetrahedron", "PlatoTetra", "Create a parametric tetrahedron with a truncation parameter.", "LunchBox", "Math")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{1d27e28c-c3e9-4371-ac6a-416bac497b78}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.MATH_PlatoTetra
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' The default is the world XY plane at the origin; the plane places both the box corners
        ' and the sphere center, so rotating it rotates the whole solid.
        Dim oriPlane As New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1))
        pManager.AddPlaneParameter("Plane", "Pln", "Orientation plane.", GH_ParamAccess.item, oriPlane)
        pManager.AddNumberParameter("Radius", "Rad", "Spherical radius.", GH_ParamAccess.item, 10)
        ' Zero gives the plain tetrahedron, values strictly between 0 and 1 truncate it, and 1 or
        ' more gives the midpoint solid; a negative value matches no branch below, so nothing is
        ' output.
        pManager.AddNumberParameter("Truncation", "Trunc", "The truncation parameter (a value between 0 and 1).", GH_ParamAccess.item, 0.0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Platonic Solid", "Plato", "The platonic solid")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim basePlane As Plane = Nothing
        Dim rad As Double = 0
        Dim trunc As Double = 0

        DA.GetData(Of Plane)(0, basePlane)
        DA.GetData(Of Double)(1, rad)
        DA.GetData(Of Double)(2, trunc)

        ' Set truncation
        Dim half As Double = trunc / 2
        ' A unit cube from -0.5 to 0.5 on each plane axis, centered on the plane origin; its size
        ' does not matter because only the corners' directions from the center survive projection.
        Dim itvs As New Rhino.Geometry.Interval(-0.5, 0.5)

        Dim baseSphere As New Sphere(basePlane.Origin, rad)
        Dim baseBox As New Box(basePlane, itvs, itvs, itvs)

        ' Collect Box's corner points
        Dim boxPoints() As Point3d = baseBox.GetCorners()
        Dim sphereSrfPoints As New List(Of Point3d)

        ' Calculate shortest point to Sphere
        For Each pt In boxPoints
            ' The closest point on a sphere lies along the ray from its center. A corner sits
            ' about 0.866 from the center (the square root of 0.75), so with radius 10 it moves
            ' outward by a factor of about 11.55.
            sphereSrfPoints.Add(baseSphere.ClosestPoint(pt))
        Next

        ' Create 4 surface patches
        Dim surfaceA As NurbsSurface = NurbsSurface.CreateFromCorners(sphereSrfPoints(0), sphereSrfPoints(2), sphereSrfPoints(5), sphereSrfPoints(0))
        ' Each patch repeats its first corner as its fourth, giving a triangle; together the four
        ' use every three-corner subset of 0, 2, 5 and 7, which act as the tetrahedron's vertices.
        Dim surfaceB As NurbsSurface = NurbsSurface.CreateFromCorners(sphereSrfPoints(2), sphereSrfPoints(7), sphereSrfPoints(5), sphereSrfPoints(2))
        Dim surfaceC As NurbsSurface = NurbsSurface.CreateFromCorners(sphereSrfPoints(2), sphereSrfPoints(0), sphereSrfPoints(7), sphereSrfPoints(2))
        Dim surfaceD As NurbsSurface = NurbsSurface.CreateFromCorners(sphereSrfPoints(0), sphereSrfPoints(5), sphereSrfPoints(7), sphereSrfPoints(0))

        ' Create a brep
        Dim breps As Brep = surfaceA.ToBrep
        ' Join grows breps in place with a 0.001 tolerance, and its Boolean result is ignored; the
        ' resulting edges are what GetWireframe walks below, so their order sets the fixed indices
        ' there.
        breps.Join(surfaceB.ToBrep, 0.001, False)
        breps.Join(surfaceC.ToBrep, 0.001, False)
        breps.Join(surfaceD.ToBrep, 0.001, False)

        '------------------------
        ' Endpoints
        If half = 0 Then
            ' Taken only for an exact zero, since half is trunc divided by 2.
            DA.SetData(0, breps)

            ' Truncated 
        ElseIf half > 0 And half < 0.5 Then
            ' create a wireframe
            Dim breptCurves() As Curve = breps.GetWireframe(-1)

            ' create a list to hold points
            Dim truncPoints As New List(Of Point3d)

            ' iterate through each curve, and create two points on each curve
            For Each crv As Curve In breptCurves
                ' Only the edge endpoints are used, so the cut points are measured along the
                ' straight chord between them, not along the edge curve.
                Dim pA As Point3d = crv.PointAtStart
                Dim pB As Point3d = crv.PointAtEnd
                Dim curveLine As New Line(pA, pB)

                ' get both truncation points
                Dim curvePt1 As Point3d = curveLine.PointAt(half)
                ' Example: trunc 0.5 gives half 0.25, so each edge yields points at 25% and 75% of
                ' its chord. Edge k fills truncPoints at 2k (near its start) and 2k+1 (near its
                ' end), 12 points for six edges.
                Dim curvePt2 As Point3d = curveLine.PointAt(1 - half)

                ' cast points on the Sphere's surface
                truncPoints.Add(baseSphere.ClosestPoint(curvePt1))
                truncPoints.Add(baseSphere.ClosestPoint(curvePt2))
            Next

            '-----------------------
            Dim hexD() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(1), truncPoints(2), truncPoints(3), truncPoints(4), truncPoints(5), truncPoints(0)}, 1))

            '-----------------------
            ' Make hexagons
            Dim hexA() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(1), truncPoints(0), truncPoints(10), truncPoints(11), truncPoints(7), truncPoints(6), truncPoints(1)}, 1))
            ' Like hexA and hexD, each hexagon strings the two cut points of three edges, e.g.
            ' hexA uses edges 0, 5 and 3. Degree 1 makes each interpolated curve a closed
            ' polyline, and only the first planar Brep is kept.
            Dim hexB() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(2), truncPoints(6), truncPoints(7), truncPoints(8), truncPoints(9), truncPoints(3), truncPoints(2)}, 1))
            Dim hexC() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(10), truncPoints(5), truncPoints(4), truncPoints(9), truncPoints(8), truncPoints(11), truncPoints(10)}, 1))

            '-----------------------
            ' Make triangles
            Dim triA() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(5), truncPoints(10), truncPoints(0)}, 1))
            ' Each triangle takes one cut point from each of three different edges, e.g. triA uses
            ' points 0, 5 and 10 from edges 0, 2 and 5.
            Dim triB() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(1), truncPoints(6), truncPoints(2), truncPoints(1)}, 1))
            Dim triC() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(4), truncPoints(3), truncPoints(9), truncPoints(4)}, 1))
            Dim triD() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(7), truncPoints(11), truncPoints(8), truncPoints(7)}, 1))

            ' Create new brep
            Dim platoBrep As Brep = hexD(0)

            ' Join all the platonic faces together
            platoBrep.Join(triA(0), 0.001, False)
            ' Eight faces in all, four hexagons and four triangles, are joined onto hexD's Brep,
            ' which becomes the output.
            platoBrep.Join(hexA(0), 0.001, False)
            platoBrep.Join(triB(0), 0.001, False)
            platoBrep.Join(hexB(0), 0.001, False)
            platoBrep.Join(triC(0), 0.001, False)
            platoBrep.Join(hexC(0), 0.001, False)
            platoBrep.Join(triD(0), 0.001, False)

            ' Output the results
            DA.SetData(0, platoBrep)

            ' Endpoints
        ElseIf half >= 0.5 Then
            ' Create a wireframe
            Dim breptCurves() As Curve = breps.GetWireframe(-1)

            ' create a list to hold points
            Dim truncPoints As New List(Of Point3d)

            ' iterate through each curve, and create a point on each curve
            For Each crv As Curve In breptCurves
                ' Midpoint branch: the same chord walk, but with one point per edge, so edge k
                ' fills truncPoints at index k.
                Dim pA As Point3d = crv.PointAtStart
                Dim pB As Point3d = crv.PointAtEnd
                Dim curveLine As New Line(pA, pB)

                ' create center point
                Dim curvePt1 As Point3d = curveLine.PointAt(0.5)

                ' cast points on the Sphere's surface
                truncPoints.Add(baseSphere.ClosestPoint(curvePt1))
            Next

            ' Make triangles
            Dim triA() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(1), truncPoints(2), truncPoints(0)}, 1))
            ' Eight triangles over the six projected midpoints; each midpoint appears in exactly
            ' four of them.
            Dim triB() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(5), truncPoints(3), truncPoints(0)}, 1))
            Dim triC() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(1), truncPoints(3), truncPoints(4), truncPoints(1)}, 1))
            Dim triD() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(5), truncPoints(2), truncPoints(4), truncPoints(5)}, 1))
            Dim triE() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(2), truncPoints(5), truncPoints(0)}, 1))
            Dim triF() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(0), truncPoints(3), truncPoints(1), truncPoints(0)}, 1))
            Dim triG() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(2), truncPoints(1), truncPoints(4), truncPoints(2)}, 1))
            Dim triH() As Brep = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({truncPoints(3), truncPoints(5), truncPoints(4), truncPoints(3)}, 1))

            ' Create new brep
            Dim platoBrep As Brep = triA(0)

            ' Join all the platonic faces together
            platoBrep.Join(triE(0), 0.001, False)
            platoBrep.Join(triB(0), 0.001, False)
            platoBrep.Join(triF(0), 0.001, False)
            platoBrep.Join(triC(0), 0.001, False)
            platoBrep.Join(triG(0), 0.001, False)
            platoBrep.Join(triD(0), 0.001, False)
            platoBrep.Join(triH(0), 0.001, False)

            ' Output the results
            DA.SetData(0, platoBrep)
        End If

    End Sub

End Class
