using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using GhKangaroo.Properties;
using System.Drawing;
using Rhino.Geometry;
using Kangaroo.Utility;

namespace GhKangaroo.Interconnect
{
    public class InterconnectPoints : GH_Component
    {
        public InterconnectPoints() : base("interconnectPoints", "inter", "Draws one line between every pair of points in a list", "Kangaroo", "Utility") { }
        public override GH_Exposure Exposure { get { return GH_Exposure.tertiary; } }

        /// <summary>

        /// Returns the unique ID for this component. Do not change this ID after release. 

        /// </summary>

        public override Guid ComponentGuid
        {
            get { return new Guid("7a02aec5-143c-4315-736d-a440b6b65d1d"); }
        }

        /// <summary>

        /// Registers all the input parameters for this component.

        /// </summary>

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.Register_PointParam("pts", "P", "list of points to interconnect", GH_ParamAccess.list);
        }

        /// <summary>

        /// Registers all the output parameters for this component.

        /// </summary>

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_CurveParam("interconnections", "I", "interconnection lines");
        }

        /// <summary>

        /// This is the method that actually does the work.

        /// </summary>

        /// <param name="DA">The DA object can be used to retrieve data from input parameters and

        /// to store data in output parameters.</param>

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            // Returns with no output if the points cannot be read.
            List<Point3d> pts = new List<Point3d>();
            if (!DA.GetDataList(0, pts))
                return;

            // The output grows with the square of the input: 100 points give 4950 curves.
            List<Curve> crvs = KUtil.InterConnect(pts);
            if (!DA.SetDataList(0, crvs))
                throw new ApplicationException("something went wrong");
        }

        /// Provides an Icon for every component that will be visible in the User Interface.
        /// Icons need to be 24x24 pixels.

        protected override System.Drawing.Bitmap Icon
        {
            get { return Resources.interconnect; }
        }
    }
}
