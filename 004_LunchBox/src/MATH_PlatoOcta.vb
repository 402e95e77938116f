' Builds a Grasshopper solid: an octahedron inscribed in a sphere around a plane's origin,
' optionally truncated. SolveInstance reads the plane, radius and truncation inputs. It projects
' the six face centres of a unit cube aligned to the plane onto the sphere to get the vertices,
' then joins eight triangles into a Brep. A truncation above zero places points on the
' octahedron's wireframe edges and rebuilds the solid from planar polygons, addressing those
' points by hard-coded indices. The indices read in SolveInstance follow the order in which
' RegisterInputParams adds the inputs.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class MATH_PlatoOcta
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Platonic Octahedron", "PlatoOcta", _
                   "Create a parametric octrahedron with a truncation parameter.", _
                   "LunchBox", "Math")
    End Sub

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            ' Places the component in the secondary group of its panel.
            Return Grasshopper.Kernel.GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Identifies the component in saved definitions, so changing it stops existing files
            ' from finding this component.
            Return New Guid("{9a4d18a1-87f0-428d-8c01-da8530f5fb7a}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.MATH_PlatoOcta
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)

        ' Default orientation is the world XY plane at the origin.
        Dim pDefault As New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1))
        pManager.AddPlaneParameter("Plane", "Pln", "Orientation plane.", GH_ParamAccess.item, pDefault)
        pManager.AddNumberParameter("Radius", "Rad", "Spherical radius.", GH_ParamAccess.item, 10.0)
        ' The value is halved in SolveInstance. Zero keeps the plain octahedron, and 1 or more
        ' gives the edge-midpoint form.
        pManager.AddNumberParameter("Truncation", "Trunc", "The truncation parameter (a value between 0 and 1).", GH_ParamAccess.item, 0.0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        ' A single generic output receives whichever Brep the chosen branch produces.
        pManager.Register_GenericParam("Platonic Solid", "Plato", "The platonic solid")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim pln As New Plane
        Dim radius_sphere As Double = 0.0
        Dim trunc_factor As Double = 0.0

        ' The return values are not checked. Indices 0, 1 and 2 match the plane, radius and
        ' truncation inputs in their registered order.
        DA.GetData(0, pln)
        DA.GetData(1, radius_sphere)
        DA.GetData(2, trunc_factor)

        ' Maps the 0 to 1 input onto an edge parameter from 0 to 0.5, because each edge is cut
        ' from both ends and the cuts meet at 0.5. For example, an input of 0.6 gives 0.3.
        Dim trunc As Double = trunc_factor / 2

        ' The cube's size does not matter, because only the directions of its face centres survive
        ' the projection onto the sphere.
        Dim unit_interval As New Interval(-0.5, 0.5)
        Dim sphere_base As New Sphere(pln.Origin, radius_sphere)
        ' With radius 10 on world XY, the face centre (0.5, 0, 0) projects to (10, 0, 0), so the
        ' vertices sit at plus and minus the radius along each plane axis.
        Dim base_box As New Box(pln, unit_interval, unit_interval, unit_interval)

        Dim interval1 As New Interval(0, 1)
        Dim interval2 As New Interval(0, 1)

        ' RhinoCommon returns corners 0 to 3 on one square face of the box and corners 4 to 7 on
        ' the opposite one, which the face construction below relies on.
        Dim corners As Point3d() = base_box.GetCorners()
        Dim box_srf_list As New List(Of Surface)
        Dim octa_vert_list As New List(Of Point3d)

        ' The first four surfaces form the ring of sides and the last two are the caps. Vertices 0
        ' to 3 therefore form the equator, and vertices 4 and 5 the opposite poles.
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(0), corners(1), corners(5), corners(4)))
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(1), corners(2), corners(6), corners(5)))
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(2), corners(3), corners(7), corners(6)))
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(3), corners(0), corners(4), corners(7)))
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(0), corners(1), corners(2), corners(3)))
        box_srf_list.Add(NurbsSurface.CreateFromCorners(corners(4), corners(5), corners(6), corners(7)))

        For Each srf As Surface In box_srf_list
            ' Reparameterising both directions to 0 to 1 makes (0.5, 0.5) the centre of each
            ' bilinear face.
            srf.SetDomain(0, interval1)
            srf.SetDomain(1, interval2)
            ' The closest point on the sphere pushes the face centre outward along its direction
            ' to the sphere's radius.
            octa_vert_list.Add(sphere_base.ClosestPoint(srf.PointAt(0.5, 0.5)))
        Next

        ' Repeating the first point as the fourth corner collapses the quad into a triangle. Faces
        ' 1 to 4 share vertex 5 and faces 5 to 8 share vertex 4, with each consecutive pair of
        ' equator vertices.
        Dim oct_srf_1 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(0), octa_vert_list(1), octa_vert_list(5), octa_vert_list(0))
        Dim oct_srf_2 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(1), octa_vert_list(2), octa_vert_list(5), octa_vert_list(1))
        Dim oct_srf_3 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(2), octa_vert_list(3), octa_vert_list(5), octa_vert_list(2))
        Dim oct_srf_4 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(3), octa_vert_list(0), octa_vert_list(5), octa_vert_list(3))

        Dim oct_srf_5 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(0), octa_vert_list(1), octa_vert_list(4), octa_vert_list(0))
        Dim oct_srf_6 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(1), octa_vert_list(2), octa_vert_list(4), octa_vert_list(1))
        Dim oct_srf_7 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(2), octa_vert_list(3), octa_vert_list(4), octa_vert_list(2))
        Dim oct_srf_8 As NurbsSurface = NurbsSurface.CreateFromCorners(octa_vert_list(3), octa_vert_list(0), octa_vert_list(4), octa_vert_list(3))

        ' Join adds each triangle into brep_octa in place, with a tolerance of 0.001 model units.
        ' Its Boolean result is not inspected.
        Dim brep_octa As Brep = oct_srf_1.ToBrep()
        brep_octa.Join(oct_srf_2.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_3.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_4.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_5.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_6.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_7.ToBrep(), 0.001, False)
        brep_octa.Join(oct_srf_8.ToBrep(), 0.001, False)

        ' A negative truncation matches none of the branches, so no output is set for it.
        If trunc = 0 Then
            DA.SetData(0, brep_octa)

        ElseIf (trunc > 0 And trunc < 0.5) Then
            ' The indices used below assume this call returns the octahedron's 12 edges in the
            ' order it produces for the Brep joined above.
            Dim crvArray As Curve() = brep_octa.GetWireframe(-1)
            Dim pts_trunc As New List(Of Point3d)

            For Each crv As Curve In crvArray
                Dim strPt As Point3d = crv.PointAtStart
                Dim endPt As Point3d = crv.PointAtEnd
                Dim edge_line As New Line(strPt, endPt)

                ' For trunc 0.3, the points lie 30% and 70% along each edge before projection onto
                ' the sphere. Curve k contributes indices 2k and 2k+1, giving 24 points.
                pts_trunc.Add(sphere_base.ClosestPoint(edge_line.PointAt(trunc)))
                pts_trunc.Add(sphere_base.ClosestPoint(edge_line.PointAt(1 - trunc)))
            Next

            ' A degree-1 interpolated curve through points whose last equals the first is a closed
            ' polyline. Surfaces 1 to 8 are the hexagons left inside the original triangles, and
            ' CreatePlanarBreps fills each one. Only element 0 of each array is used.
            Dim truncSrf1 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(0), pts_trunc(1), pts_trunc(2), pts_trunc(3), pts_trunc(4), pts_trunc(5), pts_trunc(0)}, 1))
            Dim truncSrf2 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(6), pts_trunc(7), pts_trunc(8), pts_trunc(9), pts_trunc(3), pts_trunc(2), pts_trunc(6)}, 1))
            Dim truncSrf3 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(10), pts_trunc(11), pts_trunc(12), pts_trunc(13), pts_trunc(9), pts_trunc(8), pts_trunc(10)}, 1))
            Dim truncSrf4 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(14), pts_trunc(15), pts_trunc(5), pts_trunc(4), pts_trunc(13), pts_trunc(12), pts_trunc(14)}, 1))
            Dim truncSrf5 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(18), pts_trunc(17), pts_trunc(16), pts_trunc(1), pts_trunc(0), pts_trunc(19), pts_trunc(18)}, 1))
            Dim truncSrf6 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(17), pts_trunc(21), pts_trunc(20), pts_trunc(7), pts_trunc(6), pts_trunc(16), pts_trunc(17)}, 1))
            Dim truncSrf7 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(21), pts_trunc(23), pts_trunc(22), pts_trunc(11), pts_trunc(10), pts_trunc(20), pts_trunc(21)}, 1))
            Dim truncSrf8 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(23), pts_trunc(18), pts_trunc(19), pts_trunc(15), pts_trunc(14), pts_trunc(22), pts_trunc(23)}, 1))

            ' Surfaces 9 to 14 are the quads that replace the six cut-off vertices, each joining
            ' the four points nearest one original vertex.
            Dim truncSrf9 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(1), pts_trunc(16), pts_trunc(6), pts_trunc(2), pts_trunc(1)}, 1))
            Dim truncSrf10 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(7), pts_trunc(20), pts_trunc(10), pts_trunc(8), pts_trunc(7)}, 1))
            Dim truncSrf11 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(11), pts_trunc(22), pts_trunc(14), pts_trunc(12), pts_trunc(11)}, 1))
            Dim truncSrf12 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(15), pts_trunc(19), pts_trunc(0), pts_trunc(5), pts_trunc(15)}, 1))
            Dim truncSrf13 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(4), pts_trunc(3), pts_trunc(9), pts_trunc(13), pts_trunc(4)}, 1))
            Dim truncSrf14 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(17), pts_trunc(18), pts_trunc(23), pts_trunc(21), pts_trunc(17)}, 1))

            ' Hexagons and quads are joined alternately into the first hexagon, at the same 0.001
            ' tolerance as the octahedron.
            Dim brep_truncated As Brep = truncSrf1(0)
            brep_truncated.Join(truncSrf9(0), 0.001, False)
            brep_truncated.Join(truncSrf2(0), 0.001, False)
            brep_truncated.Join(truncSrf10(0), 0.001, False)
            brep_truncated.Join(truncSrf3(0), 0.001, False)
            brep_truncated.Join(truncSrf11(0), 0.001, False)
            brep_truncated.Join(truncSrf4(0), 0.001, False)
            brep_truncated.Join(truncSrf12(0), 0.001, False)
            brep_truncated.Join(truncSrf5(0), 0.001, False)
            brep_truncated.Join(truncSrf6(0), 0.001, False)
            brep_truncated.Join(truncSrf7(0), 0.001, False)
            brep_truncated.Join(truncSrf8(0), 0.001, False)
            brep_truncated.Join(truncSrf13(0), 0.001, False)
            brep_truncated.Join(truncSrf14(0), 0.001, False)

            ' Outputs the truncated octahedron.
            DA.SetData(0, brep_truncated)

        ElseIf trunc >= 0.5 Then

            Dim crvArray As Curve() = brep_octa.GetWireframe(-1)
            Dim pts_trunc As New List(Of Point3d)

            For Each crv As Curve In crvArray
                Dim strPt As Point3d = crv.PointAtStart
                Dim endPt As Point3d = crv.PointAtEnd
                Dim edge_line As New Line(strPt, endPt)

                ' Both cuts from the same edge would coincide here, so only the midpoint is kept
                ' and curve k maps directly to index k, giving 12 points.
                pts_trunc.Add(sphere_base.ClosestPoint(edge_line.PointAt(0.5)))
            Next

            ' Triangles 1 to 8 sit inside the original faces, and quads 9 to 14 sit at the
            ' original vertices, joining the four edge midpoints around each one.
            Dim truncSrf1 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(0), pts_trunc(1), pts_trunc(2), pts_trunc(0)}, 1))
            Dim truncSrf2 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(3), pts_trunc(4), pts_trunc(1), pts_trunc(3)}, 1))
            Dim truncSrf3 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(5), pts_trunc(6), pts_trunc(4), pts_trunc(5)}, 1))
            Dim truncSrf4 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(7), pts_trunc(2), pts_trunc(6), pts_trunc(7)}, 1))
            Dim truncSrf5 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(9), pts_trunc(8), pts_trunc(0), pts_trunc(9)}, 1))
            Dim truncSrf6 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(8), pts_trunc(10), pts_trunc(3), pts_trunc(8)}, 1))
            Dim truncSrf7 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(10), pts_trunc(11), pts_trunc(5), pts_trunc(10)}, 1))
            Dim truncSrf8 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(11), pts_trunc(9), pts_trunc(7), pts_trunc(11)}, 1))

            Dim truncSrf9 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(0), pts_trunc(8), pts_trunc(3), pts_trunc(1), pts_trunc(0)}, 1))
            Dim truncSrf10 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(3), pts_trunc(10), pts_trunc(5), pts_trunc(4), pts_trunc(3)}, 1))
            Dim truncSrf11 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(5), pts_trunc(11), pts_trunc(7), pts_trunc(6), pts_trunc(5)}, 1))
            Dim truncSrf12 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(7), pts_trunc(9), pts_trunc(0), pts_trunc(2), pts_trunc(7)}, 1))
            Dim truncSrf13 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(2), pts_trunc(1), pts_trunc(4), pts_trunc(6), pts_trunc(2)}, 1))
            Dim truncSrf14 As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {pts_trunc(9), pts_trunc(11), pts_trunc(10), pts_trunc(8), pts_trunc(9)}, 1))

            ' Uses the same alternating join order as the other truncation branch.
            Dim brep_truncated As Brep = truncSrf1(0)
            brep_truncated.Join(truncSrf9(0), 0.001, False)
            brep_truncated.Join(truncSrf2(0), 0.001, False)
            brep_truncated.Join(truncSrf10(0), 0.001, False)
            brep_truncated.Join(truncSrf3(0), 0.001, False)
            brep_truncated.Join(truncSrf11(0), 0.001, False)
            brep_truncated.Join(truncSrf4(0), 0.001, False)
            brep_truncated.Join(truncSrf12(0), 0.001, False)
            brep_truncated.Join(truncSrf5(0), 0.001, False)
            brep_truncated.Join(truncSrf6(0), 0.001, False)
            brep_truncated.Join(truncSrf7(0), 0.001, False)
            brep_truncated.Join(truncSrf8(0), 0.001, False)
            brep_truncated.Join(truncSrf13(0), 0.001, False)
            brep_truncated.Join(truncSrf14(0), 0.001, False)
            ' Outputs the solid in which the cuts from both ends of every edge meet at its
            ' midpoint.
            DA.SetData(0, brep_truncated)
        End If

    End Sub
End Class
