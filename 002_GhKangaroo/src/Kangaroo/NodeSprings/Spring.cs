/*
 * Turns a curve into a KSpring between the curve's start and end points. Stiffness, damping, rest
 * length, cutoff, both fail limits and plasticity are passed through unchanged. The component is
 * hidden and labelled legacy. A spring is output only after all eight inputs are read and the
 * curve passes a length and validity check.
 */
using System;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Kangaroo.NodeClass;

namespace Kangaroo.NodeSprings
{
    public class Spring : GH_Component
    {
        public Spring() : base("SpringsFromLine(legacy)", "Springs(legacy)", "Create Hooke's law springs", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.hidden; }
        }

        public override Guid ComponentGuid => new Guid("3BA652E9-F566-441d-8D04-02151EDF69B4");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.Register_CurveParam("Connection", "Connection", "line connecting 2 points for the spring to act between", GH_ParamAccess.item);
            pManager.Register_DoubleParam("Stiffness", "Stiffness", "Spring Stiffness", 1000, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Damping", "Damping", "Damping constant", 10, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Rest Length", "Rest length", "The length the spring will try to reach", 0, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Cutoff", "Cutoff", "If positive, springs only work below this distance; if negative only above this distance; and if 0 then they work at all distances", 0, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Compression Fail", "CompFail", "Feature not yet operational", 0, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Tensile Fail", "TensFail", "Feature not yet operational", 0, GH_ParamAccess.item);
            pManager.Register_DoubleParam("Plasticity", "Plasticity", "Maximum elastic deformation (as a factor of rest length). Deformations beyond this amount will alter the rest length of the spring. Set to zero for infinite (fully elastic, with no plasticity)",0, GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Springs", "S", "Springs Out");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Curve Connection = null;
            double Stiffness = 0;
            double Damping = 0;
            double Restlength = 0;
            double Cutoff = 0;
            double CompressionFail = 0;
            double TensionFail = 0;
            double Plasticity = 0;

            // The reads run in input order and stop at the first failure, which leaves the output
            // empty.
            if (DA.GetData(0, ref Connection) && DA.GetData(1, ref Stiffness) && DA.GetData(2, ref Damping) && DA.GetData(3, ref Restlength) && DA.GetData(4, ref Cutoff) && DA.GetData(5, ref CompressionFail) && DA.GetData(6, ref TensionFail) && DA.GetData(7, ref Plasticity))
            {
                // IsShort measures against the active Rhino document's absolute tolerance, so the
                // same curve can pass in one document and fail in another. A short curve and an
                // invalid curve both produce this error and leave the output empty.
                if (Connection.IsShort(RhinoDoc.ActiveDoc.ModelAbsoluteTolerance) || !Connection.IsValid)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Springs cannot have zero start length");
                    return;
                }
                // Only the endpoints are used, so a curved connection gives the same spring as the
                // straight line between its ends. The two fail values reach KSpring even though
                // their input descriptions say the feature is not operational.
                KSpring Spring = new KSpring(Connection.PointAtStart, Connection.PointAtEnd, Stiffness, Damping, Restlength, Cutoff, CompressionFail, TensionFail, Plasticity);
                DA.SetData(0, Spring);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.spring;
            }
        }
    }
}
