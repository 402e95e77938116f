Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Xunit

''' <summary>
''' Each test builds one component, solves it in a fresh document through Solve, and checks its
''' outputs against values worked out from Rect, the 10 by 4 rectangle in the world XY plane.
''' </summary>
Public Class GeometryTests
    ''' <summary>
    ''' The origin (1, 2, 3) with a +Z normal lies off the world origin, so a solid centred on the
    ''' world origin would fail the radius check.
    ''' </summary>
    Shared ReadOnly Pln As New Plane(New Point3d(1, 2, 3), New Vector3d(0, 0, 1))

    ' Solves a Platonic component; Nothing when it gives no output, else its face count after checking
    ' that the solid is closed, its faces planar and its vertices on the sphere of radius 5 about the plane.
    Shared Function Plato(c As GH_Component, Optional trunc As Object = Nothing) As Integer?
        ' The inputs are plane, radius 5 and truncation. Solve skips a Nothing truncation, so the
        ' test leaves that input unset.
        Dim o = Out(Solve(c, Pln, 5.0, trunc), 0)
        ' An empty output is the case that the negative truncations in TruncationRanges expect.
        If o.Count = 0 Then Return Nothing
        Dim b As Brep = CType(o.Single(), Brep)
        Assert.True(b.IsSolid)
        Assert.All(b.Faces, Sub(f) Assert.True(f.IsPlanar(0.001)))
        ' Each wireframe curve's end point must lie 5 from the plane origin to six decimal places.
        ' That holds only when the solid is centred on the plane and sized to the radius input.
        Assert.All(b.GetWireframe(-1), Sub(e) Assert.Equal(5.0, e.PointAtEnd.DistanceTo(Pln.Origin), 6))
        Return b.Faces.Count
    End Function

    ''' <summary>
    ''' A truncation of 0 is expected to give the plain solid: 6 faces here, and below 8 for the
    ''' octahedron and 4 for the tetrahedron. The dodecahedron is solved with no truncation input.
    ''' </summary>
    <Fact> Sub PlatonicCube()
        Assert.Equal(6, Plato(New LunchBox.MATH_PlatoCube(), 0.0))
    End Sub

    <Fact> Sub PlatonicDodecahedron()
        Assert.Equal(12, Plato(New LunchBox.MATH_PlatoDodec()))
    End Sub

    <Fact> Sub PlatonicOctahedron()
        Assert.Equal(8, Plato(New LunchBox.MATH_PlatoOcta(), 0.0))
    End Sub

    <Fact> Sub PlatonicTetrahedron()
        Assert.Equal(4, Plato(New LunchBox.MATH_PlatoTetra(), 0.0))
    End Sub

    <Fact> Sub HexagonCells()
        ' Split 2 by 2, Rect gives 5 cells. Cell 2 is centred at (5, 2), the middle of the
        ' rectangle, and spans its full width of 10. The expected polyline has 7 points because a
        ' closed polyline repeats its first point at the end.
        Dim c = Solve(New LunchBox.PANEL_HexCells(), Rect(), 2, 2, 0.25)
        Dim centres = Out(c, 1).Cast(Of Point3d)().ToList()
        Assert.Equal(5, Out(c, 0).Count)
        Assert.True(Near(centres(2), 5, 2))
        Dim hex As Polyline = Nothing
        CType(Out(c, 0)(2), Curve).TryGetPolyline(hex)
        Dim expected = {New Point3d(0, 2.5, 0), New Point3d(0, 1.5, 0), New Point3d(5, 0.5, 0), New Point3d(10, 1.5, 0), New Point3d(10, 2.5, 0), New Point3d(5, 3.5, 0), New Point3d(0, 2.5, 0)}
        Assert.Equal(expected, hex.ToArray())
    End Sub

    <Fact> Sub QuadGrid()
        ' Split 2 by 2, each cell is 5 wide and 2 tall. Item 3 is the cell from (5, 2) to (10, 4):
        ' outputs 0 to 3 are its corners counter-clockwise, 4 is its centre and 5 its normal,
        ' which is +Z on the flat rectangle.
        Dim c = Solve(New LunchBox.PANEL_QuadGrid(), Rect(), 2, 2)
        Dim corner = Function(i As Integer) CType(Out(c, i)(3), Point3d)
        Assert.True(Near(corner(0), 5, 2) And Near(corner(1), 10, 2) And Near(corner(2), 10, 4) And Near(corner(3), 5, 4))
        Assert.True(Near(corner(4), 7.5, 3))
        Assert.Equal(New Vector3d(0, 0, 1), CType(Out(c, 5)(3), Vector3d))
        Assert.Equal(4, Out(c, 5).Count)
    End Sub

    <Fact> Sub RandomQuadPanels()
        For Each seed As Integer In {3, 4}
            Dim panels = Out(Solve(New LunchBox.PANEL_QuadRand(), Rect(), 2, 10, seed), 0)
            ' The expected panels are rebuilt with a Random of the same seed. In each of the 2 U
            ' strips, 5 wide, the 10 V cells of 0.4 run in spans of 1 to 9 cells, and the last
            ' span is cut to what is left. The component passes only if it draws one number per
            ' span in this same order.
            Dim rnd As New Random(seed), k As Integer = 0
            For u As Integer = 0 To 1
                Dim v As Integer = 0
                While v < 10
                    Dim n As Integer = Math.Min(rnd.Next(1, 10), 10 - v)
                    Dim p = Corners(panels(k))
                    Assert.True(Near(p(0), 5 * u, 0.4 * v) And Near(p(2), 5 * u + 5, 0.4 * (v + n)))
                    v += n : k += 1
                End While
            Next
            ' Any panel beyond the last rebuilt span would make the count differ.
            Assert.Equal(k, panels.Count)
        Next
    End Sub

    <Fact> Sub StaggeredQuadPanels()
        Dim panels = Out(Solve(New LunchBox.PANEL_QuadStag(), Rect(), 2, 2), 0).Select(AddressOf Corners).ToList()
        ' After the transpose U runs along the input's V (y): rows of x 0..5 whole, x 5..10 shifted by half a cell.
        Dim spans = {({0.0, 0, 2}), ({5.0, 1, 3}), ({5.0, 0, 1}), ({0.0, 2, 4}), ({5.0, 3, 4})}
        Assert.Equal(5, panels.Count)
        ' Each spans entry is the panel's x start, its lower y and its upper y. The x 0 column
        ' holds two panels 2 tall. The x 5 column holds a half 1 tall at each end around one full
        ' panel from y 1 to 3.
        For k As Integer = 0 To 4
            Assert.True(Near(panels(k)(0), spans(k)(0), spans(k)(1)) And Near(panels(k)(2), spans(k)(0) + 5, spans(k)(2)))
        Next
    End Sub

    <Fact> Sub SkewedQuads()
        Dim c = Solve(New LunchBox.PANEL_SkewQuad(), Rect(), 2, 2, 0.25)
        Dim a = Out(c, 0).Select(AddressOf Corners).ToList(), b = Out(c, 1).Select(AddressOf Corners).ToList()
        Assert.Equal(2, a.Count) : Assert.Equal(4, b.Count)
        ' a(0) leans: its left side runs from y 0.5 to 2.5 and its right side from y 2 to 4. b(0)
        ' and b(1) share its left corners, (0, 0.5) and (0, 2.5).
        Assert.True(Near(a(0)(0), 0, 0.5) And Near(a(0)(1), 5, 2) And Near(a(0)(2), 5, 4) And Near(a(0)(3), 0, 2.5))
        Assert.True(Near(b(0)(3), 0, 0.5) And Near(b(1)(2), 0, 2.5))
    End Sub

    <Fact> Sub TriangularPanelsA()
        ' With 1 by 2 divisions, each of the 2 cells is cut into 2 triangles, 4 in all. Each
        ' triangle is a four-corner surface whose last corner falls back on its first, as (0, 0)
        ' does in p(0).
        Dim p = Out(Solve(New LunchBox.PANEL_TriA(), Rect(), 1, 2), 0).Select(AddressOf Corners).ToList()
        Assert.Equal(4, p.Count)
        Assert.True(Near(p(0)(0), 0, 0) And Near(p(0)(1), 10, 0) And Near(p(0)(2), 10, 2) And Near(p(0)(3), 0, 0))
        Assert.True(Near(p(1)(0), 10, 2) And Near(p(1)(1), 0, 2) And Near(p(1)(2), 0, 0))
    End Sub

    <Fact> Sub BracedGrid1D()
        Dim c = Solve(New LunchBox.STRUCT_BraceGrid1D(), Rect(), 2, 1)
        Assert.Equal(7, Out(c, 0).Count) : Assert.Equal(6, Out(c, 2).Count)
        ' With 2 by 1 divisions there are 2 braces, one per bay 5 wide. braces(1) crosses the
        ' second bay from (5, 0) to (10, 4).
        Dim braces = Out(c, 1).Cast(Of Line)().ToList()
        Assert.True(Near(braces(1).From, 5, 0) And Near(braces(1).To, 10, 4) And braces.Count = 2)
    End Sub

    <Fact> Sub Diagrid()
        Dim diamond = Solve(New LunchBox.STRUCT_Diagrid(), Rect(), 2, 2, True)
        Dim star = Solve(New LunchBox.STRUCT_Diagrid(), Rect(), 2, 2, False)
        ' True and False select the two patterns: 4 versus 5 items on output 1. In the False case
        ' every line of output 0 has an end at the centre (5, 2).
        Assert.Equal(4, Out(diamond, 1).Count) : Assert.Equal(5, Out(star, 1).Count)
        Assert.True(Near(CType(Out(diamond, 0)(0), Line).From, 0, 2) And Near(CType(Out(diamond, 0)(0), Line).To, 5, 0))
        Assert.True(Out(star, 0).Cast(Of Line)().All(Function(l) Near(l.From, 5, 2) Or Near(l.To, 5, 2)))
    End Sub

    <Fact> Sub Grid()
        Dim c = Solve(New LunchBox.STRUCT_Grid(), Rect(), 1, 2)
        Dim lines = Out(c, 0).Cast(Of Line)().ToList()
        Assert.Equal(7, lines.Count) : Assert.Equal(6, Out(c, 1).Count)
        ' lines(2) is the full-width line at y 2, the middle of the rectangle's height of 4.
        Assert.True(Near(lines(2).From, 0, 2) And Near(lines(2).To, 10, 2))
    End Sub

    <Fact> Sub TruncationRanges()
        ' The positive truncations 0.5, 1 and 2 all give 14 faces for the cube and octahedron and
        ' 8 for the tetrahedron. A truncation of -1 gives no solid at all.
        For Each t In {0.5, 1.0, 2.0}
            Assert.Equal(14, Plato(New LunchBox.MATH_PlatoCube(), t))
            Assert.Equal(14, Plato(New LunchBox.MATH_PlatoOcta(), t))
            Assert.Equal(8, Plato(New LunchBox.MATH_PlatoTetra(), t))
        Next
        Assert.Null(Plato(New LunchBox.MATH_PlatoCube(), -1.0))
        Assert.Null(Plato(New LunchBox.MATH_PlatoOcta(), -1.0))
        Assert.Null(Plato(New LunchBox.MATH_PlatoTetra(), -1.0))
    End Sub

    <Fact> Sub HexagonBoundaryCellsAndStaggerEnds()
        Dim c = Solve(New LunchBox.PANEL_HexCells(), Rect(), 3, 3, 0.25)
        ' A closed polyline repeats its first point, so point count minus one is its number of
        ' sides.
        Dim sides = Out(c, 0).Select(Function(o) CType(o, PolylineCurve).PointCount - 1).ToList()
        ' Nodes with even i + j, columns first: corner and edge cells lose their collapsed vertices.
        Assert.Equal({4, 5, 6, 5, 5, 6, 5, 4}, sides)
        Assert.Equal(8, Out(c, 1).Count)
        ' One column: the odd row holds only the two end halves.
        Dim p = Out(Solve(New LunchBox.PANEL_QuadStag(), Rect(), 1, 2), 0).Select(AddressOf Corners).ToList()
        Assert.Equal(3, p.Count)
        ' p(1) and p(2) split x 5 to 10 at y 2, each taking half the height of 4.
        Assert.True(Near(p(1)(0), 5, 0) And Near(p(1)(2), 10, 2) And Near(p(2)(0), 5, 2) And Near(p(2)(2), 10, 4))
    End Sub
End Class
