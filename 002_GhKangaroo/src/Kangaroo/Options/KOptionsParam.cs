/*
 * Declares a hidden, persistent Grasshopper parameter that stores KOptions values.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Kangaroo.Options
{
  public class KOptionsParam : GH_PersistentParam<KOptions>
  {
    private List<KOptions> OldOptions;
    public KOptionsParam() : base(new GH_InstanceDescription("Kangaroo Settings", "Settings", "Additional Kangaroo settings", "Extra", "Kangaroo")){}

    /// <summary>
    /// Setting one value from the parameter's menu stores a fresh KOptions with default settings,
    /// without asking for any input.
    /// </summary>
    protected override GH_GetterResult Prompt_Singular(ref KOptions value)
    {
      value = new KOptions();
      return GH_GetterResult.success;
    }

    /// <summary>
    /// Setting several values is not supported; returning cancel means no list is produced.
    /// </summary>
    protected override GH_GetterResult Prompt_Plural(ref List<KOptions> values)
    {
      return GH_GetterResult.cancel;
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{17928C82-3227-4e82-9AE9-1D7E01AB759A}"); }
    }

    /// <summary>
    /// Hidden keeps this parameter off the component toolbar.
    /// </summary>
    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.hidden; }
    }
  }
}
