/*
 * Supplies the fixed library metadata that Grasshopper reads for this assembly: an icon from the
 * embedded resources, a description, an open-source licence, a display name, a version string and
 * author details. Each property override returns a constant, so changing any of them means editing
 * this class and rebuilding.
 */
using System.Resources;
using System.Drawing;
using Grasshopper.Kernel;
using System;
using Rhino.Geometry;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Data;
using KangarooSolver;


namespace Kangaroo2Component
{
    /// <summary>
    /// Grasshopper finds this GH_AssemblyInfo subclass in the assembly and uses its values to
    /// describe the plug-in library as a whole, separately from the per-component icons and names.
    /// </summary>
    public class KangarooComponentInfo : GH_AssemblyInfo
    {
        public override Bitmap Icon
        {
            get { return Properties.Resources.kangicon2; }
        }
        public override string Description
        {
            get { return "Components for form-finding, physics simulation, geometric constraint solving and optimization"; }
        }
        public override GH_LibraryLicense License
        {
            get { return GH_LibraryLicense.opensource; }
        }
        public override string Name
        {
            get { return "Kangaroo2 Components"; }
        }
        public override string Version
        {
            get { return "2.4.2"; }
        }
        public override string AuthorContact
        {
            get { return "http://plugin-group.example/"; }
        }
        public override string AuthorName
        {
            get { return "Example Author"; }
        }
    }
}
