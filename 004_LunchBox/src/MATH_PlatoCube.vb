' Builds a cube-family solid inscribed in a sphere, as a Grasshopper component with a plane, a
' radius and a truncation input. SolveInstance makes a unit cube centred on the plane origin and
' takes points on its corners or edges. It pushes each point onto the sphere with
' Sphere.ClosestPoint, which scales the cube up to the given radius. It then builds flat faces
' through those points and joins them into one Brep. The truncation value picks one of three face
' layouts: plain cube, cut corners, or edge midpoints only.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Public Class MATH_PlatoCube
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Platonic Cube", "PlatoCube", "Create a parametric cube with a truncation parameter.", "LunchBox", "Math")
    End Sub

    ''' <summary>
    ''' Places the component in the secondary group of the LunchBox Math panel.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    ''' <summary>
    ''' Grasshopper identifies the component by this GUID when definitions are saved and reopened,
    ''' so it has to stay fixed.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{e2607438-8337-4885-a831-3c0d58a3f784}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.MATH_PlatoCube
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' The default plane is world XY at the origin, so with no input the solid is centred on
        ' the world origin.
        Dim PL As New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1))
        pManager.AddPlaneParameter("Plane", "Pln", "Orientation plane.", GH_ParamAccess.item, PL)
        pManager.AddNumberParameter("Radius", "Rad", "Spherical radius.", GH_ParamAccess.item, 10.0)
        pManager.AddNumberParameter("Truncation", "Trunc", "The truncation parameter (a value between 0 and 1).", GH_ParamAccess.item, 0.0)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Platonic Solid", "Plato", "The platonic solid")
    End Sub

    ''' <summary>
    ''' Reads the inputs, builds the unit cube and sphere, and outputs one joined Brep from
    ''' whichever branch the halved truncation selects.
    ''' </summary>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim PL As New Plane
        Dim Radius As Double = 0
        Dim trunc As Double = 0
        DA.GetData(0, PL)
        DA.GetData(1, Radius)
        DA.GetData(2, trunc)

        ' Halving maps the documented 0–1 truncation onto a fraction of each edge length, 0 to
        ' 0.5; for example trunc 0.4 gives 0.2, and trunc 1 gives 0.5, the edge midpoints.
        Dim Trunc_Clp As Double = trunc / 2
        Dim domain As New Interval(-0.5, 0.5)
        Dim Sphere As New Sphere(PL.Origin, Radius)
        ' The cube spans -0.5 to 0.5 on every plane axis, so its size is fixed and only the sphere
        ' sets the final scale.
        Dim Cube As New Box(PL, domain, domain, domain)
        Dim Ocube As Brep = Cube.ToBrep

        ' A negative truncation matches none of the three branches, so nothing is written to the
        ' output.
        If Trunc_Clp = 0 Then
            Dim corners() As Point3d = Cube.GetCorners
            Dim cpts As New List(Of Point3d)
            Dim surfaceList As New List(Of Surface)
            For Each eachpoint As Point3d In corners
                ' Because the sphere shares the cube's centre, the closest point is a radial
                ' projection. With Radius 10, the corner (0.5, 0.5, 0.5), at distance about 0.866,
                ' lands at about (5.77, 5.77, 5.77).
                cpts.Add(Sphere.ClosestPoint(eachpoint))
            Next
            ' The index groups rely on GetCorners returning corners 0–3 on one face and 4–7 on the
            ' opposite face. The first four surfaces are side faces, and the last two are the end
            ' faces.
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(0), cpts(1), cpts(5), cpts(4)))
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(1), cpts(2), cpts(6), cpts(5)))
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(2), cpts(3), cpts(7), cpts(6)))
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(3), cpts(0), cpts(4), cpts(7)))
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(0), cpts(1), cpts(2), cpts(3)))
            surfaceList.Add(NurbsSurface.CreateFromCorners(cpts(4), cpts(5), cpts(6), cpts(7)))
            ' Join is called on the first face for each remaining face, and its Boolean result is
            ' not checked. A face that fails to join is simply left out.
            Dim Sphere_Cube As Brep = surfaceList(0).ToBrep
            Sphere_Cube.Join(surfaceList(1).ToBrep, 0.001, False)
            Sphere_Cube.Join(surfaceList(2).ToBrep, 0.001, False)
            Sphere_Cube.Join(surfaceList(3).ToBrep, 0.001, False)
            Sphere_Cube.Join(surfaceList(4).ToBrep, 0.001, False)
            Sphere_Cube.Join(surfaceList(5).ToBrep, 0.001, False)
            DA.SetData(0, Sphere_Cube)
        ElseIf (Trunc_Clp > 0 And Trunc_Clp < 0.5) Then
            Dim cubeedges() As Curve = Ocube.GetWireframe(-1)
            Dim cpts As New List(Of Point3d)
            For Each edge As Curve In cubeedges
                ' Each of the 12 wireframe edges adds two points, at parameters Trunc_Clp and 1 -
                ' Trunc_Clp, giving 24 points. Edge k owns cpts(2k) and cpts(2k+1). On a 0-to-1
                ' edge with Trunc_Clp 0.2, these sit 0.2 in from each end.
                cpts.Add(Sphere.ClosestPoint(edge.PointAt(Trunc_Clp)))
                cpts.Add(Sphere.ClosestPoint(edge.PointAt(1 - Trunc_Clp)))
            Next
            ' A, B, C, D, F and H are the six octagons left from the cube faces. Each one is
            ' closed by repeating its first point, and each is made as a degree-1 interpolated
            ' curve, which is a polyline.
            Dim A As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(0), cpts(1), cpts(18), cpts(19), cpts(9), cpts(8), cpts(17), cpts(16), cpts(0)}, 1))
            Dim B As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(2), cpts(3), cpts(20), cpts(21), cpts(11), cpts(10), cpts(19), cpts(18), cpts(2)}, 1))
            Dim C As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(4), cpts(5), cpts(22), cpts(23), cpts(13), cpts(12), cpts(21), cpts(20), cpts(4)}, 1))
            Dim D As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(6), cpts(7), cpts(16), cpts(17), cpts(15), cpts(14), cpts(23), cpts(22), cpts(6)}, 1))
            Dim F As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(0), cpts(1), cpts(2), cpts(3), cpts(4), cpts(5), cpts(6), cpts(7), cpts(0)}, 1))
            Dim H As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(8), cpts(9), cpts(10), cpts(11), cpts(12), cpts(13), cpts(14), cpts(15), cpts(8)}, 1))
            ' Ax through Dy are the eight triangles that replace the cut corners. Each joins the
            ' two cut points beside a corner with a third point from a neighbouring edge.
            Dim Ax As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(1), cpts(2), cpts(18), cpts(1)}, 1))
            Dim Bx As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(3), cpts(4), cpts(20), cpts(3)}, 1))
            Dim Cx As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(5), cpts(6), cpts(22), cpts(5)}, 1))
            Dim Dx As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(7), cpts(0), cpts(16), cpts(7)}, 1))
            Dim Ay As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(10), cpts(9), cpts(19), cpts(10)}, 1))
            Dim By As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(12), cpts(11), cpts(21), cpts(12)}, 1))
            Dim Cy As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(14), cpts(13), cpts(23), cpts(14)}, 1))
            Dim Dy As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(8), cpts(15), cpts(17), cpts(8)}, 1))
            ' Only the first Brep from each CreatePlanarBreps array is used. The join order adds
            ' each piece next to faces already joined; for example, Ax meets A along
            ' cpts(1)–cpts(18), and B meets Ax along cpts(2)–cpts(18).
            Dim SolidCube As Brep = A(0)
            SolidCube.Join(Ax(0), 0.001, False)
            SolidCube.Join(Ay(0), 0.001, False)
            SolidCube.Join(B(0), 0.001, False)
            SolidCube.Join(Bx(0), 0.001, False)
            SolidCube.Join(By(0), 0.001, False)
            SolidCube.Join(C(0), 0.001, False)
            SolidCube.Join(Cx(0), 0.001, False)
            SolidCube.Join(Cy(0), 0.001, False)
            SolidCube.Join(D(0), 0.001, False)
            SolidCube.Join(Dx(0), 0.001, False)
            SolidCube.Join(Dy(0), 0.001, False)
            SolidCube.Join(F(0), 0.001, False)
            SolidCube.Join(H(0), 0.001, False)
            DA.SetData(0, SolidCube)
        ElseIf Trunc_Clp >= 0.5 Then
            Dim cubeedges() As Curve = Ocube.GetWireframe(-1)
            Dim cpts As New List(Of Point3d)
            For Each edge As Curve In cubeedges
                ' One projected midpoint per wireframe edge, so cpts holds 12 points indexed by
                ' edge order.
                cpts.Add(Sphere.ClosestPoint(edge.PointAt(0.5)))
            Next
            ' A to F are six squares, each spanning the midpoints of one cube face's four edges.
            Dim A As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(0), cpts(9), cpts(4), cpts(8), cpts(0)}, 1))
            Dim B As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(1), cpts(10), cpts(5), cpts(9), cpts(1)}, 1))
            Dim C As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(2), cpts(11), cpts(6), cpts(10), cpts(2)}, 1))
            Dim D As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(3), cpts(8), cpts(7), cpts(11), cpts(3)}, 1))
            Dim E As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(0), cpts(1), cpts(2), cpts(3), cpts(0)}, 1))
            Dim F As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(4), cpts(5), cpts(6), cpts(7), cpts(4)}, 1))
            ' Hr through Ho are eight triangles, one per cube corner, each linking the midpoints
            ' of the three edges that meet there.
            Dim Hr As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(0), cpts(1), cpts(9), cpts(0)}, 1))
            Dim Hb As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(1), cpts(2), cpts(10), cpts(1)}, 1))
            Dim Hy As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(2), cpts(3), cpts(11), cpts(2)}, 1))
            Dim Hp As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(3), cpts(0), cpts(8), cpts(3)}, 1))
            Dim Hw As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(5), cpts(4), cpts(9), cpts(5)}, 1))
            Dim Hg As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(6), cpts(5), cpts(10), cpts(6)}, 1))
            Dim Hc As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(7), cpts(6), cpts(11), cpts(7)}, 1))
            Dim Ho As Brep() = Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve(New List(Of Point3d) From {cpts(4), cpts(7), cpts(8), cpts(4)}, 1))
            ' As above, each joined piece shares an edge with what is already joined; for example,
            ' Hr meets A along cpts(0)–cpts(9), and Hw meets A along cpts(4)–cpts(9).
            Dim SolidCube As Brep = A(0)
            SolidCube.Join(Hr(0), 0.001, False)
            SolidCube.Join(Hw(0), 0.001, False)
            SolidCube.Join(B(0), 0.001, False)
            SolidCube.Join(Hb(0), 0.001, False)
            SolidCube.Join(Hg(0), 0.001, False)
            SolidCube.Join(C(0), 0.001, False)
            SolidCube.Join(Hy(0), 0.001, False)
            SolidCube.Join(Hc(0), 0.001, False)
            SolidCube.Join(D(0), 0.001, False)
            SolidCube.Join(Hp(0), 0.001, False)
            SolidCube.Join(Ho(0), 0.001, False)
            SolidCube.Join(E(0), 0.001, False)
            SolidCube.Join(F(0), 0.001, False)
            DA.SetData(0, SolidCube)
        End If

    End Sub

End Class
