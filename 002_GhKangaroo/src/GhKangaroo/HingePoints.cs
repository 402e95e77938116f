using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

using Plankton;
using PlanktonGh;

namespace GhKangaroo
{
  /// <summary>
  /// Gets hinge force points from a mesh
  /// </summary>
  public class HingePoints : GH_Component
  {
    /// <summary>
    /// Initializes a new instance of the HingePoints class.
    /// </summary>
    public HingePoints()
      : base("HingePoints", "HingePoints",
        "Get the 4 points for each internal edge to use in a Hinge Force",
        "Kangaroo", "Mesh")
    {
    }

    /// <summary>
    /// Registers all the input parameters for this component.
    /// </summary>
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddMeshParameter("Mesh", "M", "Mesh to get points for", GH_ParamAccess.item);
    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.Register_PointParam("1", "1", "Point 1", GH_ParamAccess.list);
      pManager.Register_PointParam("2", "2", "Point 2", GH_ParamAccess.list);
      pManager.Register_PointParam("3", "3", "Point 3", GH_ParamAccess.list);
      pManager.Register_PointParam("4", "4", "Point 4", GH_ParamAccess.list);
    }

    /// <summary>
    /// This is the method that actually does the work.
    /// </summary>
    /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Mesh M = null;
      DA.GetData(0, ref M);
      if (M == null) return;
      // Consistent normals make the previous half-edge fall on the same side for every edge, so
      // points 3 and 4 are ordered the same way everywhere.
      M.UnifyNormals();
      // Merging coincident vertices joins separate faces along shared edges, so those edges count
      // as interior.
      M.Vertices.CombineIdentical(true, true);
      // A weld angle of PI merges normals at every vertex whatever the crease angle.
      M.Weld(Math.PI);

      List<Point3d> P1 = new List<Point3d>();
      List<Point3d> P2 = new List<Point3d>();
      List<Point3d> P3 = new List<Point3d>();
      List<Point3d> P4 = new List<Point3d>();

      if (M != null)
      {
        PlanktonMesh mesh = RhinoSupport.ToPlanktonMesh(M); //convert to Plankton mesh

         // One pass per edge; twin half-edges are i and i+1.
         for (int i = 0; i < mesh.Halfedges.Count; i += 2)
         {
           // Boundary edges have only one face and no fourth point, so they are skipped; the four
           // lists stay the same length and index-aligned.
           if (!mesh.Halfedges.IsBoundary(i))
           {
             // Points 1 and 2 are the edge ends; points 3 and 4 are the opposite corners of the
             // two faces, taken as triangles.
             P1.Add(RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[i].StartVertex]));
             P2.Add(RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[i + 1].StartVertex]));
             P3.Add(RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[mesh.Halfedges[i].PrevHalfedge].StartVertex]));
             P4.Add(RhinoSupport.ToPoint3d(mesh.Vertices[mesh.Halfedges[mesh.Halfedges[i + 1].PrevHalfedge].StartVertex]));
           }
         }

         DA.SetDataList(0, P1);
         DA.SetDataList(1, P2);
         DA.SetDataList(2, P3);
         DA.SetDataList(3, P4);
      }
    }


    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        return GhKangaroo.Properties.Resources.hingepoints;
      }
    }

    /// <summary>
    /// Gets the unique ID for this component. Do not change this ID after release.
    /// </summary>
    public override Guid ComponentGuid
    {
      get { return new Guid("{7d7418df-2bd6-40bf-9edb-8f4d626b18ee}"); }
    }
  }
}
