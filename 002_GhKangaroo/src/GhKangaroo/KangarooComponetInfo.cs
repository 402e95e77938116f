/*
 * Describes the assembly to Grasshopper as a plug-in library: its icon, a one-line description, an
 * open-source license, a display name, a version string and author details. Each is a read-only
 * override that returns a constant, so none of them depend on any state.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace GhKangaroo
{
  public class KangarooComponetInfo : GH_AssemblyInfo
  {
    public override Bitmap Icon
    {
      get {
        return GhKangaroo.Properties.Resources.kangicon;
      }
    }

    public override string Description
    {
      get
      {
        return "Components for physical simulation and optimization";
      }
    }

    public override GH_LibraryLicense License
    {
      get
      {
        return GH_LibraryLicense.opensource;
      }
    }

    public override string Name
    {
      get
      {
        return "Kangaroo Components";
      }
    }

    public override string Version
    {
      get
      {
        return "0.099";
      }
    }

    public override string AuthorContact
    {
      get { return "http://contact.example/group/kangaroo"; }
    }

    public override string AuthorName
    {
      get { return "Alex Morgan"; }
    }
  }
}
