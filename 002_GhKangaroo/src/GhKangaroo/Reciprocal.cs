/*
 * Turns each mesh edge into a line, spun about the local mesh normal at the edge's midpoint and
 * stretched about that midpoint. It then lists, for every face, which pairs of lines sit on
 * consecutive edges, so that a line-line force can pull those pairs into contact. Both passes walk
 * the Plankton half-edge structure, where halfedges 2k and 2k+1 are the two sides of edge k. Line
 * k is built from that pair, so the A and B indices point straight into the Lines output.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino.Geometry;
using Grasshopper.Kernel;

using Plankton;
using PlanktonGh;

namespace GhKangaroo
{
  /// <summary>
  /// Makes and optimizes a reciprocal frame
  /// </summary>
  public class Reciprocal : GH_Component
  {
    /// <summary>
    /// Initializes a new instance of the Reciprocal class.
    /// </summary>
    public Reciprocal()
      : base("Reciprocal", "Reciprocal",
        "Turns a mesh into a reciprocal structure. Use line-line force to optimize",
        "Kangaroo", "Mesh")
    {
    }

    /// <summary>
    /// Registers all the input parameters for this component.
    /// </summary>
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      // Angle defaults to 0.7 radians and Scale to 1.4; these are the values used when those
      // inputs are left empty.
      pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item);
      pManager.AddNumberParameter("Angle", "A", "Rotation angle in radians", GH_ParamAccess.item, 0.7);
      pManager.AddNumberParameter("Scale", "S", "Line scaling factor", GH_ParamAccess.item, 1.4);
    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.Register_LineParam("Lines", "L", "Lines", GH_ParamAccess.list);
      pManager.Register_IntegerParam("A", "A", "Index of line list which crosses corresponding B", GH_ParamAccess.list);
      pManager.Register_IntegerParam("B", "B", "Index of line list which crosses corresponding A", GH_ParamAccess.list);
    }

    /// <summary>
    /// This is the method that actually does the work.
    /// </summary>
    /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Mesh M = null;
      // Without a mesh the method returns before setting any output.
      if (!DA.GetData(0, ref M))
      {
        return;
      }
      double Angle = 0;
      DA.GetData(1, ref Angle);
      double Scale = 0;
      DA.GetData(2, ref Scale);

      PlanktonMesh mesh = RhinoSupport.ToPlanktonMesh(M); //convert to Plankton mesh

      List<Line> lines = new List<Line>();
      List<int> indexA = new List<int>();
      List<int> indexB = new List<int>();

      // Stepping by two visits each edge once through its pair of halfedges, so lines are added in
      // edge order.
      for (int i = 0; i < mesh.Halfedges.Count; i += 2)
      {
        Point3d start = RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[i].StartVertex]);
        Point3d end = RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[i + 1].StartVertex]);
        // The previous halfedge in a face starts at the vertex just before this edge in that face.
        // So left lies in the face of halfedge i and right in the face of its twin; for triangles
        // these are the corners opposite the edge.
        int vertexLeft = mesh.Halfedges[mesh.Halfedges[i].PrevHalfedge].StartVertex;
        int vertexRight = mesh.Halfedges[mesh.Halfedges[i + 1].PrevHalfedge].StartVertex;
        Point3d left = RhinoSupport.ToPoint3d(mesh.Vertices[vertexLeft]);
        Point3d right = RhinoSupport.ToPoint3d(mesh.Vertices[vertexRight]);

        Vector3d StartLeft = new Vector3d(left - start);
        Vector3d EndRight = new Vector3d(right - end);
        Vector3d StartEnd = new Vector3d(end - start);
        // Each cross product is ordered to follow the winding of its own face, so both normals
        // point to the same side. Their lengths grow with the corner vectors, so the side with
        // longer, wider corners weights the summed axis more.
        Vector3d FaceNormal1 = new Vector3d(Vector3d.CrossProduct(StartEnd, StartLeft));
        Vector3d FaceNormal2 = new Vector3d(Vector3d.CrossProduct(EndRight, StartEnd));

        // A side with no face gets the normal of the other side, so a boundary edge turns about
        // its single face's normal.
        if (mesh.Halfedges[i].AdjacentFace == -1)
        {
          FaceNormal1 = FaceNormal2;
        }
        if (mesh.Halfedges[i + 1].AdjacentFace == -1)
        {
          FaceNormal2 = FaceNormal1;
        }

        // Summing before unitizing gives a direction between the two face normals, roughly the
        // mesh normal along the edge.
        Vector3d AxisVector = new Vector3d(FaceNormal1 + FaceNormal2);
        AxisVector.Unitize();

        Point3d midpt = 0.5 * (start + end);

        Line PQ = new Line(start, end);
        Transform Rot = Transform.Rotation(Angle, AxisVector, midpt);
        PQ.Transform(Rot);
        Transform Scaling = Transform.Scale(midpt, Scale);
        PQ.Transform(Scaling);
        lines.Add(PQ);
      }
      DA.SetDataList(0, lines);


      // A face with n sides adds n pairs: each of its halfedges is paired with the next one around
      // the face, and the last wraps back to the first. An interior edge therefore appears in
      // pairs from both of its faces.
      for (int i = 0; i < mesh.Faces.Count; i++)
      {
        int[] faceHalfedges = mesh.Faces.GetHalfedges(i);
        for (int j = 0; j < faceHalfedges.Length; j++)
        {
          int id = faceHalfedges[j];
          // Subtracting the remainder and halving maps both halfedges of an edge to its line
          // index; for example, halfedges 6 and 7 both give 3.
          indexA.Add((id - id % 2) / 2);
          int idd = faceHalfedges[(j + 1) % faceHalfedges.Length];
          indexB.Add((idd - idd % 2) / 2);
        }

      }
      DA.SetDataList(1, indexA);
      DA.SetDataList(2, indexB);
    }

    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        return GhKangaroo.Properties.Resources.reciprocal;
      }
    }

    /// <summary>
    /// Gets the unique ID for this component. Do not change this ID after release.
    /// </summary>
    public override Guid ComponentGuid
    {
      get { return new Guid("2970b378-17d1-4948-8fb7-fd897868420a"); }
    }
  }
}
