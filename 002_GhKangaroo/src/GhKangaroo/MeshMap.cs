/*
 * Transfers a point from one mesh to another. The point is projected to its closest location on
 * the source mesh, and that location's face and barycentric position are then evaluated on the
 * target mesh. The result matches only when both meshes share the same face list, such as a mesh
 * and a deformed copy of it.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using System.Linq;

using Rhino.Geometry;

using Grasshopper.Kernel;

namespace GhKangaroo
{
    public class MeshMap : GH_Component
    {
        public MeshMap() : base("MeshMap", "MeshMap", "Map points from one mesh to another", "Kangaroo", "Mesh") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("SourceMesh", "M1", "Mesh to map from", GH_ParamAccess.item);
            pManager.AddMeshParameter("TargetMesh", "M2", "Mesh to map to", GH_ParamAccess.item);
            pManager.AddPointParameter("Point", "P", "Point to map", GH_ParamAccess.item);
            pManager.AddNumberParameter("Distance", "D", "maximum search distance", GH_ParamAccess.item, 1.0);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Point", "P", "Mapped point", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M1 = null;
            Mesh M2 = null;
            Point3d P = new Point3d();
            double d = 0;

            if (!DA.GetData(0, ref M1) || !DA.GetData(1, ref M2))
                return;
            DA.GetData(2, ref P);
            DA.GetData(3, ref d);

            // D caps the search distance and defaults to 1.0; a null result means no mesh point
            // was found, and the output is then left empty.
            MeshPoint mp = M1.ClosestMeshPoint(P, d);
            if (mp == null)
                return;
            // PointAt uses the face index and barycentric values stored in mp, not the coordinates
            // on the source mesh.
            Point3d pc = M2.PointAt(mp);

            DA.SetData(0, pc);
        }

        protected override Bitmap Icon
        {
            get { return Properties.Resources.meshmapico; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{16714d32-74ef-48b3-88d9-c0acb7c8c399}"); }
        }
    }
}
