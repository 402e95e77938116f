/*
 * Sets up a Grasshopper library at load time. PriorityLoad checks zip support and subscribes to
 * the first GHA-loaded event. That handler fills the shared Session state from the loaded file and
 * its newest user object version folder, registers the tab icon and names, and starts a background
 * worker. The worker waits for the document editor, then runs the installer update, the legacy
 * cleanup and the product update in that order. It also arranges for the install cache to be
 * cleared on close.
 */
using System;
using System.Diagnostics;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Ribbon;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI.HTML;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using System.Xml;
using Rhino;

namespace gallaLio
{
    public class InstallerAssemblyPriority : GH_AssemblyPriority
    {

        /// <summary>
        /// Runs before components load. When zip support is missing it only warns and opens a
        /// download page, and loading proceeds regardless.
        /// </summary>
        public override GH_LoadingInstruction PriorityLoad()
        {

            // Platform Check
            if (!RequirementsCheck.ZipAvailable)
            {
                MessageBox.Show("A higher version of the .Net Framework is required. Please install .Net Framework 4.5 or higher from microsoft.com and restart Rhinoceros.", "Install .Net Framework", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

                string target = "https://www.microsoft.com/en-US/download/details.aspx?id=42643";
                try
                {
                    Process.Start(target);
                }
                catch
                { }
            }

            // Without a component server nothing is hooked, so no session or update check is set
            // up.
            if (Instances.ComponentServer != null)
                Instances.ComponentServer.GHAFileLoaded += new GH_ComponentServer.GHAFileLoadedEventHandler(ComponentServer_GHAFileLoaded);

            return GH_LoadingInstruction.Proceed;
        }

        void ComponentServer_GHAFileLoaded(object sender, GH_GHALoadingEventArgs e)
        {
            // Unsubscribes on the first event, so only the first GHA loaded afterwards sets the
            // session; a new delegate for the same method and target removes the existing one.
            Instances.ComponentServer.GHAFileLoaded -= new GH_ComponentServer.GHAFileLoadedEventHandler(ComponentServer_GHAFileLoaded);

            Session.Name = Path.GetFileNameWithoutExtension(e.FileName);

            // fabtools
            if (Session.Name == "FabTools") fabToolsTab();

            Debug.Out("Session >> " + Session.Name);

            // Empty when no user object version is installed.
            Session.Latest = Helpers.getLatest(Helpers.Dir.GHUSER, Session.Name);

            // Icons and user.config come from objectsDir\name\latest. Category settings apply only
            // when the config loads and the name is not blank, and a symbol char of 0 means none
            // was read.
            Session.TabIcon = getIconFile("tabicon.png");

            // Load obj settings from config file
            if (loadConfigFile() && isok(Session.Name))
            {

                // tab icon
                if (Session.TabIcon != null) Instances.ComponentServer.AddCategoryIcon(Session.Name, Session.TabIcon);

                // short name
                if (isok(Session.ShortName)) Instances.ComponentServer.AddCategoryShortName(Session.Name, Session.ShortName);

                // symbol name
                if (Session.SymbolName != Convert.ToChar(0)) Instances.ComponentServer.AddCategorySymbolName(Session.Name, Session.SymbolName);
            }

            Session.Icon = getIconFile("icon.png");
            Session.Path = Path.GetDirectoryName(e.FileName);


            // Init Update Check in the background
            System.ComponentModel.BackgroundWorker bgWorker = new System.ComponentModel.BackgroundWorker();
            // The worker keeps the network calls and the wait for the editor off the loading
            // thread.
            bgWorker.DoWork += new DoWorkEventHandler(initUpdateChecker);
            bgWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Reads the data element that activateUO saved, so paths start at data. licensetype must
        /// name a GH_LibraryLicense member or Enum.Parse throws. The symbol name is the first
        /// character, so Fab gives F.
        /// </summary>
        private bool loadConfigFile()
        {

            string path = Path.Combine(Helpers.objectsDir, Session.Name, Session.Latest, "user.config");
            if (!File.Exists(path)) return false;

            XmlDocument xDoc = new XmlDocument();
            xDoc.XmlResolver = null;
            xDoc.Load(path);

            if (xDoc == null || !xDoc.HasChildNodes) return false;

            // author
            Session.Author = XML.xmlGetText(xDoc, "data.author");
            // contact
            Session.Contact = XML.xmlGetText(xDoc, "data.contact");
            // description
            Session.Description = XML.xmlGetText(xDoc, "data.description");
            // version
            Session.Version = XML.xmlGetText(xDoc, "data.version");
            // License
            Session.License = (GH_LibraryLicense)Enum.Parse(typeof(GH_LibraryLicense), XML.xmlGetText(xDoc, "data.licensetype"));
            // short name
            Session.ShortName = XML.xmlGetText(xDoc, "data.shortname");
            // symbol name
            var symbolString = XML.xmlGetText(xDoc, "data.symbolname");
            if (isok(symbolString) && symbolString.ToCharArray().Length > 0) Session.SymbolName = symbolString.ToCharArray()[0];

            return true;
        }

        /// <summary>
        /// Reads the file into memory so it is not locked, then copies the image into a Bitmap that
        /// outlives the stream. Returns null for a missing, undecodable or zero-size image.
        /// </summary>
        private System.Drawing.Bitmap getIconFile(string name)
        {

            System.Drawing.Bitmap icon = null;

            string path = Path.Combine(Helpers.objectsDir, Session.Name, Session.Latest, name);
            if (!File.Exists(path)) return icon;

            try
            {
                using (Image img = Image.FromStream(new MemoryStream(File.ReadAllBytes(path))))
                {
                    if (img.Width > 0 && img.Height > 0)
                    {
                        return new System.Drawing.Bitmap(img);
                    }
                }
            }
            catch
            { }

            return icon;

        }

        /// <summary>
        /// True for any value with a non-whitespace character.
        /// </summary>
        private bool isok(string value)
        {
            return (!String.IsNullOrEmpty(value) && !String.IsNullOrWhiteSpace(value));
        }

        /// <summary>
        /// Busy-waits without sleeping for the editor, giving up after three minutes. Both close
        /// events call clearCaches; the second call finds installDir gone and does nothing.
        /// </summary>
        private void initUpdateChecker(object sender, DoWorkEventArgs e)
        {
            var dtStart = System.DateTime.Now;

            // wait until the Instances.DocumentEditor actually exists
            while (Instances.DocumentEditor == null)
            {


                // Cancel if 3 minutes have passed
                if (System.DateTime.Now.Subtract(dtStart).TotalMinutes > 3)
                {
                    Debug.Out(Session.Name + " Installer canceled after 3 minutes.");
                    return;
                }

            }

            if (Instances.DocumentEditor == null) return;

            // This method checks for common updates and can't be run async because it can ask the user to re-start the grasshopper.
            Helpers.checkInstallerUpdates(Session.Name);

            // Uninstall the old FabTools to prevent double user objects
            if (Helpers.uninstallOldFabTools()) Debug.Out("Old FabTools uninstalled.");

            // Check for new updates
            Helpers.checkForUpdates(Session.Name);

            // Clean up the Install folder after old installers are updated and in the exit event
            Instances.DocumentEditor.Disposed += clearCaches;
            RhinoApp.Closing += clearCaches;
        }

        private void clearCaches(object s, EventArgs e)
        {
            if (Helpers.clearInstallCaches()) Debug.Out("Install Temp Folder wiped.");
        }

        /// <summary>
        /// Repositioning runs on a worker so waiting for the tab does not block loading.
        /// </summary>
        private void fabToolsTab()
        {
            System.ComponentModel.BackgroundWorker bgWorker = new System.ComponentModel.BackgroundWorker();
            bgWorker.DoWork += new DoWorkEventHandler(positionTab);
            bgWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Matches full tab names; false when no ribbon is found.
        /// </summary>
        private bool tabExists(String Name)
        {
            var ribbon = getRib();
            if (ribbon == null) return false;

            foreach (GH_RibbonTab t in ribbon.Tabs)
                if (t.NameFull == Name) return true;

            return false;
        }

        /// <summary>
        /// Waits up to ten seconds for the editor and the tab, then re-invokes itself on the UI
        /// thread, where the wait ends at once. The tab is reinserted at index 9; if fewer than
        /// nine tabs remain, Insert throws and the error is only logged. Widening the editor by one
        /// pixel and back forces a redraw.
        /// </summary>
        private void positionTab(object sender, DoWorkEventArgs e)
        {
            // default position
            int newIndex = 9;
            string name = "FabTools";

            // wait until the Instances.DocumentEditor actually exists
            var dtStart = System.DateTime.Now;
            while (true)
            {
                // wait until the Tab was actually added by the plugin
                if (Instances.DocumentEditor != null && tabExists(name)) break;

                // Cancel if 10 seconds have passed
                if (System.DateTime.Now.Subtract(dtStart).TotalMilliseconds > 10000)
                {
                    Debug.Out("positionTab Timer canceled after 1 minutes.");
                    return;
                }
            }

            // the ribbon and the editor belong to the UI thread: move the tab there
            if (Instances.DocumentEditor.InvokeRequired) { Instances.DocumentEditor.Invoke(new DoWorkEventHandler(positionTab), sender, e); return; }

            GH_Ribbon ribbon = getRib();
            GH_DocumentEditor editor = Grasshopper.Instances.DocumentEditor;

            try
            {
                int idx = -1;
                for (int i = 0; i < ribbon.Tabs.Count; i++)
                    if (ribbon.Tabs[i].NameFull == name)
                    {
                        idx = i;
                        break;
                    }

                if (idx < 0 || idx > ribbon.Tabs.Count) return;

                var fabToolsTab = ribbon.Tabs[idx];
                editor.SuspendLayout();
                ribbon.Tabs.RemoveAt(idx);
                ribbon.Tabs.Insert(newIndex, fabToolsTab);
                Debug.Out("FabTools TAB moved from " + idx + " to " + newIndex);
                editor.Size = new Size(editor.Size.Width + 1, editor.Size.Height);
                editor.ResumeLayout(true);

                // Update Tabs hack
                editor.Size = new Size(editor.Size.Width - 1, editor.Size.Height);
            }
            catch (Exception ex)
            {
                Debug.Out(ex.ToString());
                return;
            }
        }

        private void refreshTabs()
        {
            GH_DocumentEditor editor = Grasshopper.Instances.DocumentEditor;

            // Update Tabs hack
            editor.Size = new Size(editor.Size.Width + 1, editor.Size.Height);
            editor.Size = new Size(editor.Size.Width - 1, editor.Size.Height);

            editor.Update();

            return;
        }

        /// <summary>
        /// Takes the first GH_Ribbon among the editor form's direct controls; any failure,
        /// including no ribbon, yields null.
        /// </summary>
        private GH_Ribbon getRib()
        {
            GH_Ribbon ribbon;
            try
            {
                ribbon = Grasshopper.Instances.DocumentEditor.FindForm().Controls.Cast<Control>().Where(x => x.GetType() == typeof(GH_Ribbon)).Cast<GH_Ribbon>().First();
            }
            catch
            {
                ribbon = null;
                return null;
            }

            return ribbon;
        }


    }
}
