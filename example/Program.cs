// The example: a short console program that plays the host. It loads every plug-in assembly in its own
// folder through the component server, lists each library and its components, then builds and solves
// one small definition and prints the outputs.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.Geometry;

namespace Example
{
    static class Program
    {
        static int Main()
        {
            GH_ComponentServer server = Instances.ComponentServer = new GH_ComponentServer();
            server.LoadFolder(AppDomain.CurrentDomain.BaseDirectory);
            foreach (GH_AssemblyInfo lib in server.Libraries)
            {
                Console.WriteLine("{0} {1} by {2} ({3}), {4} licence", lib.Name, lib.Version, lib.AuthorName, lib.AuthorContact, lib.License);
                Console.WriteLine("  " + lib.Description);
                foreach (var group in server.ObjectProxies.Where(p => p.Library == lib)
                    .GroupBy(p => p.Desc.Category + " > " + p.Desc.SubCategory).OrderBy(g => g.Key))
                    Console.WriteLine("  {0}: {1}", group.Key, string.Join(", ",
                        group.Select(p => p.Desc.Name + (p.Exposure == GH_Exposure.hidden ? " (hidden)" : ""))));
            }

            // Points (0,0,0) and (5,0,0); AnchorXYZ fixes the first in X, Y and Z; ClampLength keeps the
            // line between them within 0..2; both goals go into the Solver.
            Point3d a = new Point3d(0, 0, 0), b = new Point3d(5, 0, 0);
            var point = new Param_Point();
            point.SetPersistentData(a);
            GH_Component anchor = Create("AnchorXYZ");
            anchor.Params.Input[0].AddSource(point);
            for (int i = 1; i <= 3; i++) anchor.Params.Input[i].SetPersistentData(true);
            GH_Component clamp = Create("ClampLength");
            clamp.Params.Input[0].SetPersistentData(new LineCurve(a, b));
            clamp.Params.Input[1].SetPersistentData(0.0);
            clamp.Params.Input[2].SetPersistentData(2.0);
            GH_Component solver = Create("Solver");
            solver.Params.Input[0].AddSource(anchor.Params.Output[0]);
            solver.Params.Input[0].AddSource(clamp.Params.Output[0]);

            var doc = new GH_Document();
            foreach (GH_DocumentObject obj in new GH_DocumentObject[] { point, anchor, clamp, solver }) doc.AddObject(obj, false);
            doc.NewSolution(false);
            int runs = doc.RunScheduledSolutions(100000);
            Console.WriteLine();
            Console.WriteLine("{0} solved, then {1} scheduled solutions; message: {2}", solver.Name, runs, solver.Message);
            foreach (IGH_Param p in solver.Params.Output)
                Console.WriteLine("{0}: {1}", p.NickName, string.Join(", ", p.VolatileData.AllData(false)));
            foreach (GH_ActiveObject o in new GH_ActiveObject[] { anchor, clamp, solver })
                foreach (GH_RuntimeMessageLevel level in new[] { GH_RuntimeMessageLevel.Warning, GH_RuntimeMessageLevel.Error })
                    foreach (string m in o.RuntimeMessages(level)) Console.WriteLine("{0} {1}: {2}", o.Name, level, m);
            if (Environment.GetEnvironmentVariable("GALLALIO_SERVER") != null) RunUpdater();
            return solver.RuntimeMessageLevel == GH_RuntimeMessageLevel.Error ? 1 : 0;
        }

        // Part 001: with GALLALIO_SERVER pointing at the update server, opening the editor lets the installer's
        // background check run; the host pumps its window messages until the check has hooked the clean-up on
        // closing, lists the user objects installed, then closes (which clears the install caches once).
        static void RunUpdater()
        {
            Rhino.RhinoApp.Install();
            Instances.DocumentEditor = new Grasshopper.GUI.GH_DocumentEditor();
            var closing = typeof(Rhino.RhinoApp).GetField("Closing", BindingFlags.NonPublic | BindingFlags.Static);
            for (int i = 0; i < 1200 && closing.GetValue(null) == null; i++) { Application.DoEvents(); Thread.Sleep(50); }
            Console.WriteLine();
            Console.WriteLine("User objects: " + string.Join(", ", Directory.GetFiles(Folders.DefaultUserObjectFolder, "*", SearchOption.AllDirectories)
                .Select(f => f.Substring(Folders.DefaultUserObjectFolder.Length))));
            Rhino.RhinoApp.Exit();
        }

        static GH_Component Create(string name)
        {
            return (GH_Component)Instances.ComponentServer.FindObjectByName(name, false, false).CreateInstance();
        }
    }
}
