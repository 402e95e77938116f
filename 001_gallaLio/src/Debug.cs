/*
 * Writes debug messages to the Rhino command line only while Registry.getDebugEnabled is on,
 * reading the flag again on each call.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;
using Rhino;
using Grasshopper.Kernel;

namespace gallaLio
{
    public static class Debug
    {

        public static bool Enabled => Registry.getDebugEnabled();

        // Debug Output
        public static void Out(String message)
        {
            if (Enabled) Rhino.RhinoApp.WriteLine(message);
        }

    }
}
