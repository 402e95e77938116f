' Builds a dodecahedron as one joined Brep, sized to a sphere of the given radius and oriented by
' an input plane. SolveInstance reads the plane and radius. It samples twelve points from the
' faces of a unit box aligned to the plane and pushes them out onto the sphere. It then takes the
' centroid of twenty triangles spanned by those points and pushes each centroid onto the sphere
' too. Those twenty sphere points become the corners of twelve planar pentagons, which are joined
' one after another into a single Brep and written to the only output.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

''' <summary>
''' Grasshopper component shown under LunchBox &gt; Math; all geometry is rebuilt from scratch on
''' each SolveInstance call, and no state is kept between calls.
''' </summary>
Public Class MATH_PlatoDodec
    Inherits GH_Component
    Public Sub New()
        ' Arguments are name, nickname, description, tab and panel.
        MyBase.New("Platonic Dodecahedron", "PlatoDodec", "Create a dodecahedron.", "LunchBox", "Math")
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            ' Secondary places the component in the second group of its panel in the Grasshopper
            ' toolbar.
            Return GH_Exposure.secondary
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper stores this id in saved definitions to find the component again, so
            ' changing it orphans existing instances.
            Return New System.Guid("{a9d8bc14-3bbf-4030-993f-d98820e1561f}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.MATH_PlatoDodec
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        ' The default plane is world XY at the origin, so with no input the solid is centred on
        ' the origin.
        Dim pln As New Plane(New Point3d(0.0, 0.0, 0.0), New Vector3d(0.0, 0.0, 1.0))
        pManager.AddPlaneParameter("Plane", "Pln", "Orientation plane.", GH_ParamAccess.item, pln)
        ' Default radius is 10; every final vertex lies on a sphere of this radius around the
        ' plane origin.
        pManager.AddNumberParameter("Radius", "Rad", "Spherical radius.", GH_ParamAccess.item, 10.0)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        ' Generic output at index 0; SolveInstance writes the joined Brep here.
        pManager.Register_GenericParam("Platonic Solid", "Plato", "The platonic solid")
    End Sub
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'INPUTS
        Dim pln As New Plane
        Dim rad As Double = 0
        ' The GetData success flags are not checked; if a read fails, the local keeps the value it
        ' was declared with.
        DA.GetData(0, pln)
        DA.GetData(1, rad)
        ' A zero radius puts every point at the centre, and no solid can be built from them.
        If rad = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Radius must not be zero.")
            Return
        End If

        'VARIABLES
        Dim phi As Double = 0.19099
        ' The half-unit interval on all three axes gives a unit cube centred on the plane origin.
        ' Its size does not matter because every sampled point is later projected onto the sphere.
        Dim dif As New Interval(-0.5, 0.5)

        'SPHERE
        Dim sphere As New Sphere(pln.Origin, rad)

        'CONVEX HULL POINTS
        Dim box As New Box(pln, dif, dif, dif)
        box.ToBrep()

        ' Each face surface is reparameterised to 0 to 1 in both directions, so phi and 1 - phi in
        ' PointAt are fractions across the face.
        Dim dom0 As New Interval(0.0, 1.0)
        Dim dom1 As New Interval(0.0, 1.0)

        ' The face list below relies on RhinoCommon's corner order, with 0-3 at one end of the box
        ' and 4-7 at the other. So surfaces 0-3 are the sides and 4-5 the two ends.
        Dim cornerPts() As Point3d = box.GetCorners()

        'TRANSLATE SURFACES
        Dim surfaceList As New List(Of Surface)
        Dim ptlist As New List(Of Point3d)
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(0), cornerPts(1), cornerPts(5), cornerPts(4)))
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(1), cornerPts(2), cornerPts(6), cornerPts(5)))
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(2), cornerPts(3), cornerPts(7), cornerPts(6)))
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(3), cornerPts(0), cornerPts(4), cornerPts(7)))
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(0), cornerPts(1), cornerPts(2), cornerPts(3)))
        surfaceList.Add(NurbsSurface.CreateFromCorners(cornerPts(4), cornerPts(5), cornerPts(6), cornerPts(7)))

        Dim srf As Surface
        Dim i As Integer = 0
        ' Each of the six faces adds two points, giving twelve in ptlist, at indices 2i and 2i+1
        ' for face i.
        For Each srf In surfaceList
            srf.SetDomain(0, dom0)
            srf.SetDomain(1, dom1)
            ' Faces 0 and 2 take their pair along the first surface direction at v = 0.5. Faces 1
            ' and 3 fall to the next branch, since i Mod 1 is 0 for any integer. The two end faces
            ' fall to the last branch. Both of those take their pair along the second direction.
            ' For example, with rad 10 the point at (phi, 0.5) on face 0 is moved along its
            ' direction from the origin until it sits 10 from it.
            If i Mod 2 = 0 And i < 4 Then
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(phi, 0.5)))
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(1 - phi, 0.5)))
            ElseIf i Mod 1 = 0 And i < 4 Then
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(0.5, phi)))
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(0.5, 1 - phi)))
            ElseIf i >= 4 Then
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(0.5, phi)))
                ptlist.Add(sphere.ClosestPoint(srf.PointAt(0.5, 1 - phi)))
            End If
            i += 1
        Next

        ' Collects twenty sphere points, one per triangle below. The position of each is fixed by
        ' the order of the triangle blocks, and the pentagon loops refer to those positions.
        Dim pts As New List(Of Point3d)

        'THE AREA COMMANDS FIND THE CENTER POINT OF A TRIANGLE/PENTAGON
        '!!!EXTREMLEY SENSITIVE TO LACK OF POINTS/ORDER!!!
        Dim area1 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(0), ptlist(1), ptlist(10), ptlist(0)}, 1))
        pts.Add(sphere.ClosestPoint(area1.Centroid))

        Dim area2 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(1), ptlist(3), ptlist(10), ptlist(1)}, 1))
        pts.Add(sphere.ClosestPoint(area2.Centroid))

        Dim area3 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(3), ptlist(11), ptlist(10), ptlist(3)}, 1))
        pts.Add(sphere.ClosestPoint(area3.Centroid))

        Dim area4 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(4), ptlist(11), ptlist(3), ptlist(4)}, 1))
        pts.Add(sphere.ClosestPoint(area4.Centroid))

        Dim area5 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(4), ptlist(5), ptlist(11), ptlist(4)}, 1))
        pts.Add(sphere.ClosestPoint(area5.Centroid))

        Dim area6 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(5), ptlist(7), ptlist(11), ptlist(5)}, 1))
        pts.Add(sphere.ClosestPoint(area6.Centroid))

        Dim area7 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(7), ptlist(10), ptlist(11), ptlist(7)}, 1))
        pts.Add(sphere.ClosestPoint(area7.Centroid))

        Dim area8 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(0), ptlist(10), ptlist(7), ptlist(0)}, 1))
        pts.Add(sphere.ClosestPoint(area8.Centroid))

        Dim area9 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(0), ptlist(8), ptlist(1), ptlist(0)}, 1))
        pts.Add(sphere.ClosestPoint(area9.Centroid))

        Dim area10 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(1), ptlist(8), ptlist(2), ptlist(1)}, 1))
        pts.Add(sphere.ClosestPoint(area10.Centroid))

        Dim area11 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(2), ptlist(8), ptlist(9), ptlist(2)}, 1))
        pts.Add(sphere.ClosestPoint(area11.Centroid))

        Dim area12 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(4), ptlist(2), ptlist(9), ptlist(4)}, 1))
        pts.Add(sphere.ClosestPoint(area12.Centroid))

        Dim area13 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(4), ptlist(9), ptlist(5), ptlist(4)}, 1))
        pts.Add(sphere.ClosestPoint(area13.Centroid))

        Dim area14 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(5), ptlist(9), ptlist(6), ptlist(5)}, 1))
        pts.Add(sphere.ClosestPoint(area14.Centroid))

        Dim area15 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(6), ptlist(9), ptlist(8), ptlist(6)}, 1))
        pts.Add(sphere.ClosestPoint(area15.Centroid))

        Dim area16 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(0), ptlist(6), ptlist(8), ptlist(0)}, 1))
        pts.Add(sphere.ClosestPoint(area16.Centroid))

        ' Triangles 17 to 20 produce pts(16) to pts(19). Together with the sixteen above, pts
        ' indices 0 to 19 are all filled before the pentagons read them.
        Dim area17 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(1), ptlist(2), ptlist(3), ptlist(1)}, 1))
        pts.Add(sphere.ClosestPoint(area17.Centroid))

        Dim area18 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(3), ptlist(2), ptlist(4), ptlist(3)}, 1))
        pts.Add(sphere.ClosestPoint(area18.Centroid))

        Dim area19 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(5), ptlist(6), ptlist(7), ptlist(5)}, 1))
        pts.Add(sphere.ClosestPoint(area19.Centroid))

        Dim area20 As AreaMassProperties = AreaMassProperties.Compute(Curve.CreateInterpolatedCurve({ptlist(7), ptlist(6), ptlist(0), ptlist(7)}, 1))
        pts.Add(sphere.ClosestPoint(area20.Centroid))

        'CREATE PLANAR BREP THROUGH DESIRED PTS
        Dim pentOne() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(0), pts(1), pts(2), pts(6), pts(7), pts(0)}, 1))
        Dim pentTwo() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(1), pts(16), pts(17), pts(3), pts(2), pts(1)}, 1))
        Dim pentThr() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(4), pts(5), pts(6), pts(2), pts(3), pts(4)}, 1))
        Dim pentFou() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(18), pts(19), pts(7), pts(6), pts(5), pts(18)}, 1))
        Dim pentFiv() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(15), pts(8), pts(0), pts(7), pts(19), pts(15)}, 1))
        Dim pentSix() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(8), pts(9), pts(16), pts(1), pts(0), pts(8)}, 1))
        Dim pentSev() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(9), pts(10), pts(11), pts(17), pts(16), pts(9)}, 1))
        Dim pentEig() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(17), pts(11), pts(12), pts(4), pts(3), pts(17)}, 1))
        Dim pentNin() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(4), pts(12), pts(13), pts(18), pts(5), pts(4)}, 1))
        Dim pentTen() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(13), pts(14), pts(15), pts(19), pts(18), pts(13)}, 1))
        Dim pentElv() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(15), pts(14), pts(10), pts(9), pts(8), pts(15)}, 1))
        Dim pentTwl() As Brep = Global.Rhino.Geometry.Brep.CreatePlanarBreps(Curve.CreateInterpolatedCurve({pts(11), pts(10), pts(14), pts(13), pts(12), pts(11)}, 1))

        ' The first pentagon's Brep becomes the accumulator, and only element 0 of each
        ' CreatePlanarBreps result is used.
        Dim brep As Brep = pentOne(0)
        ' Join merges each next face into brep at a tolerance of 0.001, without compacting. Its
        ' Boolean result is ignored, so the output is whatever the twelve calls leave in brep.
        brep.Join(pentTwo(0), 0.001, False)
        brep.Join(pentThr(0), 0.001, False)
        brep.Join(pentFou(0), 0.001, False)
        brep.Join(pentFiv(0), 0.001, False)
        brep.Join(pentSix(0), 0.001, False)
        brep.Join(pentSev(0), 0.001, False)
        brep.Join(pentEig(0), 0.001, False)
        brep.Join(pentNin(0), 0.001, False)
        brep.Join(pentTen(0), 0.001, False)
        brep.Join(pentElv(0), 0.001, False)
        brep.Join(pentTwl(0), 0.001, False)

        'OUTPUTS
        DA.SetData(0, brep)
    End Sub
End Class
