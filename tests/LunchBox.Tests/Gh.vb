Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs a component in a document as the host does and reads its outputs.
Module Gh
    ' An input given as a param is wired to it as its source; other values are set as its persistent data.
    Function Solve(c As GH_Component, ParamArray inputs() As Object) As GH_Component
        Dim doc As New GH_Document()
        For i As Integer = 0 To inputs.Length - 1
            If TypeOf inputs(i) Is IGH_Param Then
                doc.AddObject(CType(inputs(i), GH_DocumentObject), False)
                c.Params.Input(i).AddSource(CType(inputs(i), IGH_Param))
            ElseIf inputs(i) IsNot Nothing Then
                c.Params.Input(i).SetPersistentData(inputs(i))
            End If
        Next
        doc.AddObject(c, False)
        doc.NewSolution(False)
        Return c
    End Function

    Function Out(c As GH_Component, i As Integer) As List(Of Object)
        Return c.Params.Output(i).VolatileData.AllData(False).Select(Function(g) If(g Is Nothing, Nothing, g.ScriptVariable())).ToList()
    End Function

    ' The output's branches as "{path}a|b" texts.
    Function Tree(c As GH_Component, i As Integer) As String()
        Dim d = c.Params.Output(i).VolatileData
        Return Enumerable.Range(0, d.PathCount).Select(Function(k) d.Paths(k).ToString() & String.Join("|", d.get_Branch(k).Cast(Of Object)().Select(Function(g) If(g Is Nothing, "-", g.ToString())))).ToArray()
    End Function

    Function Rect() As Surface
        Return NurbsSurface.CreateFromCorners(New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(10, 4, 0), New Point3d(0, 4, 0))
    End Function

    Function Near(p As Point3d, x As Double, y As Double, Optional z As Double = 0) As Boolean
        Return p.DistanceTo(New Point3d(x, y, z)) < 0.000001
    End Function

    ' The corners of a surface panel at its domain corners: (u0,v0), (u1,v0), (u1,v1), (u0,v1).
    Function Corners(o As Object) As Point3d()
        Dim s As Surface = CType(o, Surface)
        Dim u As Interval = s.Domain(0), v As Interval = s.Domain(1)
        Return {s.PointAt(u.T0, v.T0), s.PointAt(u.T1, v.T0), s.PointAt(u.T1, v.T1), s.PointAt(u.T0, v.T1)}
    End Function
End Module
