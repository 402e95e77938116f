/*
 * Collects a principal frame, mass, diagonal inertia, attachment points and attachment strength
 * into a KRigidBody for Kangaroo's force objects input. The component is hidden from the toolbar.
 * No body is output unless every input, including the attachment list, is read.
 */
using Grasshopper.Kernel;
using Kangaroo.NodeClass;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Kangaroo.NodeSprings
{
    public class RigidBody : GH_Component
    {
        public RigidBody() : base("RigidBody", "RB", "An object with orientation and angular momentum", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.hidden; }
        }

        public override Guid ComponentGuid => new Guid("d41c10da-96cf-43b8-a185-65997c4f0ebb");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "The principal frame of the body", GH_ParamAccess.item);
            pManager.AddNumberParameter("Mass", "M", "The total mass of the body", GH_ParamAccess.item, 1);
            // Three numbers describe the inertia tensor only because the axes are taken as those
            // of the Plane input; the default (1,1,1) has equal moments about all three axes.
            pManager.AddVectorParameter("Inertia", "I", "Vector whose 3 components are the diagonal entries of the moment of inertia tensor in the principal axes", GH_ParamAccess.item, new Vector3d(1,1,1));
            // Read as a list in one call, so all attachment points of one solve go to a single
            // body.
            pManager.AddPointParameter("Attachments", "A", "A list of points on the rigid body, allowing to connect it with particles", GH_ParamAccess.list);
            pManager.AddNumberParameter("AttachStrength", "S", "How strongly attached points will be pulled to their original position", GH_ParamAccess.item, 10000);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("RigidBody", "RB", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Plane Plane = new Plane();
            Vector3d Inertia = new Vector3d();
            List<Point3d> Attachments = new List<Point3d>();
            double AttStrength = 0;
            double Mass = 0;

            // One failed read skips the remaining reads and the output for this solve.
            if (DA.GetData(0, ref Plane) && DA.GetData(1, ref Mass) && DA.GetData(2, ref Inertia) && DA.GetDataList(3, Attachments) && DA.GetData(4, ref AttStrength))
            {
                // The constructor order is Plane, Inertia, Attachments, AttStrength, Mass, so Mass
                // moves from second input to last argument.
                KRigidBody rigidBody = new KRigidBody(Plane, Inertia, Attachments, AttStrength, Mass);
                DA.SetData(0, rigidBody);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.spinningtop;
            }
        }
    }
}
