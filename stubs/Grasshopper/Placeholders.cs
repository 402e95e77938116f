// Stand-in for the Grasshopper host SDK: enums and the types of namespaces the project's files import.
using System;

namespace Grasshopper.Kernel
{
    public enum GH_ParamAccess { item, list, tree }
    [Flags]
    public enum GH_Exposure { hidden = -1, primary = 2, secondary = 4, tertiary = 8, quarternary = 16, quinary = 32, senary = 64, septenary = 128, obscure = 65536 }
    public enum GH_LibraryLicense { unset, opensource, free, limited, commercial, developer }
    public enum GH_LoadingInstruction { Proceed, Abort }
    public enum GH_RuntimeMessageLevel { Blank, Remark, Warning, Error }
    public enum GH_ObjectResponse { Ignore, Handled, Capture, Release }
    public enum GH_GetterResult { success, cancel }
    public enum GH_Conversion { Primary, Secondary, Both }
}

namespace Grasshopper.GUI { public class GH_CanvasMouseEvent { } }
namespace Grasshopper.GUI.Canvas { public partial class GH_Canvas { } }
namespace Grasshopper.GUI.Gradient { public partial class GH_Gradient { } }
namespace Grasshopper.GUI.Base { public partial class GH_DigitScroller { } }
namespace Grasshopper.Kernel.Special { public partial class GH_Group { } }
namespace Grasshopper.Kernel.Parameters.Hints { public partial class GH_NullHint { } }
namespace Grasshopper.Kernel.Expressions { public partial class GH_ExpressionParser { } }
namespace GH_IO.Serialization
{
    public partial interface GH_IReader { }
    public partial interface GH_IWriter { }
}
namespace GH_IO
{
    public partial interface GH_ISerializable
    {
        bool Read(Serialization.GH_IReader reader);
        bool Write(Serialization.GH_IWriter writer);
    }
}
