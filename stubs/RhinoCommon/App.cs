// Stand-in for the Rhino host SDK (RhinoCommon): the application's window, its closing and the registry its installation leaves.
using System;
using System.Windows.Forms;

namespace Rhino
{
    public static partial class RhinoApp
    {
        /// <summary>The key of the current user's registry where Rhino 5 (x64) lists its plug-ins.</summary>
        public const string PlugInsKey = "Software\\McNeel\\Rhinoceros\\5.0x64\\Plug-ins";

        /// <summary>The stand-in has no main window: dialogs get no owner.</summary>
        public static IWin32Window MainWindow() { return null; }

        /// <summary>Raised when the host stops (see Exit).</summary>
        public static event EventHandler Closing;

        /// <summary>Leaves what the host's installation leaves: the plug-ins key of the current user's registry.</summary>
        public static void Install() { Microsoft.Win32.Registry.CurrentUser.CreateSubKey(PlugInsKey).Close(); }

        /// <summary>Stops the host: raises Closing.</summary>
        public static void Exit() { Closing?.Invoke(null, EventArgs.Empty); }
    }
}
