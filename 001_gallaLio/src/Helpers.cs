/*
 * Installs, updates, activates and removes versioned products on disk, driven by XML descriptions
 * fetched through API. Each product has a root per Dir kind and one subfolder per version, and
 * getLatest picks the newest folder name. checkForUpdates and checkInstallerUpdates compare that
 * name with the server's version and call install. install downloads and extracts a zip into
 * installDir\name\version, then passes it to activateUO, activateRHP or activateMELVETIA according
 * to the description's type. clearInstallCaches later merges what remains in installDir and
 * deletes it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml;
using System.IO.Compression;
using Microsoft.Win32;
using Rhino;
using System.Windows.Forms;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Diagnostics;

namespace gallaLio
{
    static class Helpers
    {
        public static string uoDir { get { return Grasshopper.Folders.DefaultUserObjectFolder; } }
        public static string ghaDir { get { return Grasshopper.Folders.DefaultAssemblyFolder; } }
        /// <summary>
        /// Plugins and user objects each get a norvavia subfolder, with one level per product and
        /// one per version below it.
        /// </summary>
        public static string pluginsDir { get { return ghaDir + "norvavia\\"; } }
        public static string objectsDir { get { return uoDir + "norvavia\\"; } }
        public static string RoamingDir { get { return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData); } }
        public static string rhpDir { get { return RoamingDir + "\\melvetia_plugins\\"; } }
        public static string installDir { get { return RoamingDir + "\\melvetia_install\\"; } }

        /// <summary>
        /// Returns how many version folders were deleted; a folder that fails is skipped silently
        /// and not counted.
        /// </summary>
        static internal int deleteAllVersions(Helpers.Dir type, string productName)
        {
            string[] versions = getVersions(type, productName);
            int removed = 0;
            foreach (string v in versions)
                try
                {
                    DeleteDirectory(v);
                    removed++;
                }
                catch { }

            return removed;
        }

        /// <summary>
        /// Returns the full paths of the product's version folders, or an empty array when the
        /// product folder does not exist.
        /// </summary>
        static internal string[] getVersions(Helpers.Dir type, string productName)
        {
            String path = String.Empty;
            switch (type)
            {
                case Helpers.Dir.INSTALL:
                    path = installDir + productName;
                    break;
                case Helpers.Dir.GHUSER:
                    path = objectsDir + productName;
                    break;
                case Helpers.Dir.GHA:
                    path = pluginsDir + productName;
                    break;
                case Helpers.Dir.RHP:
                    path = rhpDir + productName;
                    break;
            }

            if (!Directory.Exists(path)) return new string[0];
            return Directory.GetDirectories(path);
        }

        static internal string getLatest(Helpers.Dir type, string productName)
        {
            string[] versions = getVersions(type, productName);
            if (versions.Length < 1) return string.Empty;

            // Sort Array by version number (1.10 after 1.9); folder names that are no version numbers come first, by name
            versions = versions.OrderBy(v => Version.TryParse(Path.GetFileName(v), out Version number) ? number : new Version()).ThenBy(v => v).ToArray();

            // Only the folder name is returned. Example: folders 1.9, 1.10, beta and 2 sort as 2
            // and beta first, both 0.0 because Version.TryParse needs at least two parts and then
            // ordered by path. Next come 1.9 and then 1.10, so 1.10 is returned.
            string latest = Path.GetFileName(versions[versions.Length - 1]);
            return latest;

        }

        static internal string nl = System.Environment.NewLine;

        /// <summary>
        /// Handles the installer package itself, whose description must have type gallalio. Returns
        /// false only when no description arrives; a wrong type returns true without installing.
        /// Without a local gha version it installs at once. A differing server version deletes all
        /// local versions and installs with load false.
        /// </summary>
        internal static bool checkInstallerUpdates(string productName)
        {
            XmlDocument xDoc = API.getInstaller(productName);
            if (xDoc == null || !xDoc.HasChildNodes)
            {
                Debug.Out("No information about " + productName + " available on updates.example");
                return false;
            }

            string type = XML.xmlGetText(xDoc, "resource.data.type");
            string fileURL = XML.xmlGetText(xDoc, "resource.data.file");

            if (String.IsNullOrEmpty(type) || type != "gallalio")
            {
                Debug.Out("The user objects installer for " + productName + " has a wrong type.");
                return true;
            }

            // Installer versions sit under pluginsDir\productName, where activateMELVETIA puts
            // them after stripping the _gallalio suffix.
            var latest = getLatest(Dir.GHA, productName);

            if (String.IsNullOrEmpty(latest))
            {
                install(xDoc, true);
                return true;
            }

            string msg = updateMessage(xDoc, latest);

            if (!String.IsNullOrEmpty(msg))
            {
                // We can only install the update on next start
                // Also we do not check for dependencies because ALL melvetia installers should have the very same dependencies dependency

                deleteAllVersions(Dir.GHA, productName);

                install(xDoc);
            }

            return true;
        }


        static internal bool checkForUpdates(string productName)
        {
            return checkForUpdates(productName, false);
        }
        /// <summary>
        /// With quiet false, an update is offered in a modal dialog and only Yes proceeds; with
        /// quiet true it installs without asking. Returns false for no description, no type, an
        /// unsupported type or a declined dialog, and true otherwise.
        /// </summary>
        static internal bool checkForUpdates(string productName, bool quiet)
        {


            XmlDocument xDoc = API.getProduct(productName);
            if (xDoc == null || !xDoc.HasChildNodes)
            {
                Debug.Out("No information about " + productName + " available on updates.example");
                return false;
            }

            // Dependency names are installed quietly inside install, or checked one by one below
            // when this product is current, each with its own dialog.
            string[] deps = XML.xmlGetArray(xDoc, "resource.data.dependencies");
            string latest = string.Empty;
            string type = XML.xmlGetText(xDoc, "resource.data.type");

            if (String.IsNullOrEmpty(type))
            {
                Debug.Out(productName + " product information has no type value.");
                return false;
            }


            // ===== THIS IS HACKY WAY OF DOING IT
            // We shoud SYNC the actual type string and the dir constant
            Dir dir;
            // Only these two type strings map to a folder kind; any other type ends the check.
            if (type == "Rhinoceros Plugin") dir = Dir.RHP;
            else if (type == "Grasshopper User Object") dir = Dir.GHUSER;
            else return false; // Update not supported

            latest = getLatest(dir, productName);

            if (String.IsNullOrEmpty(latest))
            {
                // This means the requested dependency is not installed (and update will be forced)
                install(xDoc, true); // The new install will be loaded after startup
                return true;
            }

            string updateMsg = updateMessage(xDoc, latest);

            // On a pending update, all old versions are deleted afterwards. install loads the new
            // version right away only when at least one old folder was actually removed.
            if (!String.IsNullOrEmpty(updateMsg))
            {

                // Ask if we want to update and if we want the new version to be loaded right away
                if (!quiet)
                {
                    // include dependencies in  message
                    if (deps.Length > 0) updateMsg += nl + productName + " will install also: " + string.Join(", ", deps);


                    string license = XML.xmlGetText(xDoc, "resource.data.license");
                    string notes = XML.xmlGetText(xDoc, "resource.data.notes");

                    UpdateWindow wnd = new UpdateWindow(productName, updateMsg, license, notes);

                    DialogResult rst = wnd.ShowDialog(RhinoApp.MainWindow());


                    if (rst != DialogResult.Yes)
                    {
                        return false;
                    }

                }

                // Remove old installations
                // On Rhino we can inject the new rhp right away if the folder is empty
                var removed = deleteAllVersions(dir, productName);

                // Install & load install if no newer version was available. 
                install(xDoc, removed > 0);


                return true;
            }
            else // loop through all the dependencies and update them
            {
                foreach (string dep in deps)
                    checkForUpdates(dep, false);
            }

            return true;
        }

        /// <summary>
        /// Uses plain string inequality, not version order. Local 1.10 with server 1.9 still yields
        /// a message, and so do 1.0 and 1.0.0. Returns empty when the strings are equal or the
        /// document is invalid.
        /// </summary>
        static internal string updateMessage(System.Xml.XmlDocument doc, string version)
        {
            if (doc == null || !doc.HasChildNodes)
            {
                Debug.Out(XML.xmlPrettyPrint(doc));
                Debug.Out("The product information is invalid.");
                return string.Empty;
            }

            // Parse XML for name and description and such
            string productName = XML.xmlGetText(doc, "resource.data.name");
            string latestVersion = XML.xmlGetText(doc, "resource.data.version");

            // Compare Version Numbers
            if (latestVersion != version)
            {
                // Version doesn'T match -> new Version available
                return "An update is available for " + productName + ". Your version is " + version + ". The version " + latestVersion + " is available.";
            }
            else return string.Empty;
        }

        static internal string[] getUO(string dir)
        {
            return getFilesByExtension(dir, "ghuser");
        }

        static internal string[] getRHP(string dir)
        {
            return getFilesByExtension(dir, "rhp");
        }

        static private string[] getFilesByExtension(string dir, string extension)
        {
            return Directory.GetFiles(dir, "*." + extension, SearchOption.AllDirectories);
        }

        /// <summary>
        /// Deletes the listed .ghuser files only from the root of the user object folder, not from
        /// subfolders. Returns true if at least one existed.
        /// </summary>
        static internal bool uninstallOldFabTools()
        {
            bool found = false;
            // Old FabTools user objects lying directly in the user object folder
            string[] otherCustomFabTools = new string[] {
            "Advanced Bake.ghuser",
            "Aligned Dimension.ghuser",
            "Angular Dimension.ghuser",
            "BakeArrows.ghuser",
            "Diameter Dimension.ghuser",
            "Dimensional Chain.ghuser",
            "Edit Dimension.ghuser",
            "Engrave Text.ghuser",
            "Hatch.ghuser",
            "Layer Attributes.ghuser",
            "Object Attributes for Bake.ghuser",
            "Object Attributes for Plot.ghuser",
            "Text 3D Advanced.ghuser",
            "Text Contour.ghuser",
            "Text Dot.ghuser",
            "Unroll.ghuser",
            "View Bake and Plot Attributes.ghuser",
            "View Direction.ghuser"
            };

            foreach (string oldFile in otherCustomFabTools)
            {
                var path = Grasshopper.Folders.DefaultUserObjectFolder + "\\" + oldFile;
                if (File.Exists(path))
                {
                    found = true;
                    File.Delete(path);
                }
            }

            return found;
        }

        static internal bool install(XmlDocument doc)
        {

            return install(doc, false);
        }

        /// <summary>
        /// Returns false only for a missing description or an empty name or version; download,
        /// extract and activation failures are only logged and still give true.
        /// </summary>
        static internal bool install(XmlDocument doc, bool load)
        {
            // load true means the plugins will be loaded into the environment

            if (doc == null || !doc.HasChildNodes)
            {
                Debug.Out("The product information is invalid.");
                return false;
            }

            string[] deps = XML.xmlGetArray(doc, "resource.data.dependencies");
            // Dependencies are installed or updated quietly first, so they are on disk before this
            // product is activated.
            foreach (string dep in deps) checkForUpdates(dep, true);

            string type = XML.xmlGetText(doc, "resource.data.type");
            // Installer packages get a suffix, so name Tools becomes Tools_gallalio and stays
            // apart from the product of the same name.
            string productName = XML.xmlGetText(doc, "resource.data.name") + (type == "gallalio" ? "_gallalio" : "");
            string version = XML.xmlGetText(doc, "resource.data.version");
            string fileURL = XML.xmlGetText(doc, "resource.data.file");

            if (String.IsNullOrEmpty(productName) || String.IsNullOrEmpty(version))
            {
                Debug.Out("Error the product name and or version is empty.");
                return false;
            }

            // The zip path must equal the one API.downloadFile writes to. The blocking download is
            // used, so extract runs only after it returned true.
            if (String.IsNullOrEmpty(fileURL)) Debug.Out("No file found.");
            else
            {
                // Get install path
                String installPath = installDir + productName + "\\" + version + "\\" + Path.GetFileName(fileURL);

                // handle overwrite (probably not necessary):
                // We can't force an update since installing a newer version is only possible after restart.
                if (File.Exists(installPath)) File.Delete(installPath);

                // Download
                if (API.downloadFile(fileURL, productName, version) && extract(installPath))
                {
                    Debug.Out(productName + " downladed & extracted.");

                    // An unknown type leaves the extracted files in installDir and logs an
                    // activation failure.
                    bool done = false;
                    if (type == "Grasshopper User Object") done = Helpers.activateUO(doc, productName, load);
                    else if (type == "Rhinoceros Plugin") done = Helpers.activateRHP(productName);
                    else if (type == "gallalio") done = Helpers.activateMELVETIA(productName);

                    if (done) Debug.Out(productName + " " + version + " has been activated.");
                    else Debug.Out(productName + " " + version + " activation failed.");
                }
            }
            return true;
        }

        /// <summary>
        /// Extracts next to the zip and deletes the zip on success. Returns false and keeps the zip
        /// when the file is missing or extraction throws, for example because a target file already
        /// exists.
        /// </summary>
        static internal bool extract(string filePath)
        {

            if (!File.Exists(filePath)) return false;

            try
            {
                ZipFile.ExtractToDirectory(filePath, Path.GetDirectoryName(filePath));
            }
            catch (System.Exception e)
            {
                string errorMsg = e.ToString();
                Debug.Out("Extracting " + filePath + " failed: " + errorMsg);

                return false;
            }

            // Delete Zip after extraction success
            File.Delete(filePath);

            return true;

        }

        /// <summary>
        /// The newest install folder holds the version just extracted. The data element is saved
        /// there as user.config, which InstallerAssemblyPriority later reads from the objects
        /// folder. Without load the folder is moved to objectsDir\name\version for the next start.
        /// </summary>
        static internal bool activateUO(XmlDocument doc, string productName, bool load)
        {
            // get the latest version via the install folders
            var version = getLatest(Dir.INSTALL, productName);

            if (String.IsNullOrEmpty(version)) return false;

            // Install path
            string installPath = installDir + productName + "\\" + version;

            // GHUSER path
            string activationPath = objectsDir + productName + "\\" + version;

            if (!Directory.Exists(installPath)) return false;


            Registry.setVersion(productName, version);

            XmlDocument dataDoc = XML.xmlGetDoc(doc, "resource.data");
            dataDoc.Save(Path.Combine(installPath, "user.config"));

            if (!load)
            {
                MoveDirectory(installPath, activationPath);
                return true;
            }

            // Activate GH User Object

            if (!Directory.Exists(activationPath)) Directory.CreateDirectory(activationPath);

            // With load, the empty activation folder created above lets clearInstallCaches
            // recognise this product and merge the install folder into it later.
            string[] uos = getUO(installPath);

            if (uos.Length < 1) return false;

            // the editor belongs to the UI thread
            var editor = Grasshopper.Instances.DocumentEditor;
            // SuspendLayout and ResumeLayout must run on the editor's UI thread, so calls from a
            // worker thread go through Invoke.
            if (editor.InvokeRequired) editor.Invoke(new MethodInvoker(editor.SuspendLayout)); else editor.SuspendLayout();

            foreach (string uoo in uos)
            {
                // Copies flat into the user object root so the objects appear now. For example,
                // ...\1.2\Tool.ghuser becomes ...\Tool.ghuser, overwriting an existing file of
                // that name.
                activationPath = uoDir + "\\" + Path.GetFileName(uoo);
                File.Copy(uoo, activationPath, true);
            }
            if (editor.InvokeRequired) editor.Invoke(new Action<bool>(editor.ResumeLayout), true); else editor.ResumeLayout(true);

            return true;
        }

        /// <summary>
        /// Moves the install folder to rhpDir\name\version and registers each .rhp in the per-user
        /// Rhino 5 64-bit plug-in key. Returns false when there is no version, no .rhp or a listed
        /// file has vanished. A plug-in that fails to register opens its folder and shows a
        /// message, and the loop continues.
        /// </summary>
        static internal bool activateRHP(string productName)
        {
            var version = getLatest(Dir.INSTALL, productName);

            if (String.IsNullOrEmpty(version)) return false;

            // Install path
            string installPath = installDir + productName + "\\" + version;

            // RHP path
            string activationPath = rhpDir + productName + "\\" + version;

            // Move Files
            MoveDirectory(installPath, activationPath);

            // Load
            string[] rhps = getRHP(activationPath);
            if (rhps.Length < 1) return false;

            foreach (string rhp in rhps)
            {
                if (!File.Exists(rhp)) return false;

                try
                {
                    // use the path/name here and lose the instance immediately
                    System.Reflection.Assembly currentPlugin = System.Reflection.Assembly.LoadFrom(rhp);

                    // Plugin ID
                    IEnumerable<GuidAttribute> attributes = currentPlugin.GetCustomAttributes(false).OfType<GuidAttribute>();
                    string pluginName = currentPlugin.GetName().Name;
                    Guid pluginGuid = Guid.Empty;
                    // A missing or unparsable GuidAttribute leaves Guid.Empty, which the next line
                    // turns into an exception for the catch below.
                    if (attributes.Any() && attributes.First() != null) Guid.TryParse(attributes.First().Value, out pluginGuid);

                    if (String.IsNullOrEmpty(pluginName) || pluginGuid == Guid.Empty) throw new Exception("The name and / or id of the plugin " + rhp + " couldn't be read from the assembly.");

                    Debug.Out(pluginName + " " + pluginGuid + " has been installed.");

                    // Write new registry information
                    // We could look this up in the registry via productName but packaging rhp file names could also mean they don't contain their actual product name which we would need to look up the registry
                    RegistryKey plugKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\McNeel\\Rhinoceros\\5.0x64\\Plug-ins", true);

                    // Delete if exists
                    using (RegistryKey oldKey = plugKey.OpenSubKey(pluginGuid.ToString())) if (oldKey != null) plugKey.DeleteSubKeyTree(pluginGuid.ToString());

                    // Write new info
                    var subkey = plugKey.CreateSubKey(pluginGuid.ToString());
                    // The subkey, named by the plug-in id, points Rhino at the moved file; any
                    // earlier entry for that id was removed first.
                    subkey.SetValue("Name", pluginName);
                    subkey.SetValue("FileName", rhp);
                    subkey.Close();
                    plugKey.Close();
                }

                catch (System.Exception e)
                {
                    // Finder Window
                    try
                    {
                        Process.Start("explorer.exe", Path.GetDirectoryName(rhp));
                    }
                    catch { }

                    // Error Message
                    string msg = "The automatic installation of the Plug-in \"" + productName + "\" failed." + Helpers.nl + "Please drag and drop the .rhp file to your Rhinoceros Window.";
                    if (Debug.Enabled) msg += Helpers.nl + Helpers.nl + e.ToString();

                    MessageBox.Show(msg, "Installation failed.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }

            }

            // Files are copied to a RHP folder.
            return true;
        }

        /// <summary>
        /// Strips the suffix added by install and moves the package, so Tools_gallalio 1.2 ends in
        /// pluginsDir\Tools\1.2. Then it deletes loose Tools.gha files directly in the assembly
        /// folder, ignoring failures.
        /// </summary>
        static internal bool activateMELVETIA(string productName)
        {
            Debug.Out("ACTIVATE MELVETIA");
            // get the installedt version
            var version = getLatest(Dir.INSTALL, productName);

            if (String.IsNullOrEmpty(version)) return false;

            // Install path
            string installPath = installDir + productName + "\\" + version;

            // $installer$ > $product$
            if (productName.EndsWith("_gallalio")) productName = productName.Replace("_gallalio", "");

            // gha path
            string activationPath = pluginsDir + productName + "\\" + version;
            MoveDirectory(installPath, activationPath);

            // Remove older GHAs from GH dir
            var oldGhas = Directory.GetFiles(ghaDir, productName + ".gha", SearchOption.TopDirectoryOnly);
            Debug.Out("DELETE All " + productName + ".gha in " + ghaDir + " (" + oldGhas.Length + ")");
            foreach (var old in oldGhas)
                try { File.Delete(old); }
                catch { }

            return true;

        }

        /// <summary>
        /// Returns false when installDir is absent, so a second call after a successful one does
        /// nothing.
        /// </summary>
        internal static bool clearInstallCaches()
        {
            // remove the installed folder after having everything moved
            if (!Directory.Exists(installDir)) return false;

            string[] installers = Directory.GetDirectories(installDir);

            foreach (string installerDir in installers)
            {
                string sourceInstaller = installerDir;
                // Only products whose objects folder already exists, such as those activated with
                // load, are merged.
                string targetInstaller = objectsDir + Path.GetFileName(installerDir); // {productDir}\objectsDir\{productName}

                // this installer doesn't exist yet, this is unexpected
                if (!Directory.Exists(targetInstaller)) continue;

                Debug.Out("MoveDirectory " + sourceInstaller + " >>> " + targetInstaller);
                MoveDirectory(sourceInstaller, targetInstaller);

                // After the merge, the flat copies in the user object root are deleted by file
                // name, so Grasshopper does not find each object twice.
                string[] uos = getUO(objectsDir + Path.GetFileName(installerDir));

                // Remove relocated .ghuser files from the user object folder
                foreach (string uoo in uos)
                {
                    string uooRelocated = uoDir + "\\" + Path.GetFileName(uoo);
                    if (File.Exists(uooRelocated)) File.Delete(uooRelocated);
                }
            }

            // Also deletes products skipped above.
            if (Directory.Exists(installDir)) DeleteDirectory(installDir);
            return true;
        }

        /// <summary>
        /// Deletes depth-first. Clearing attributes such as read-only lets File.Delete succeed, and
        /// the emptied folder is then removed non-recursively.
        /// </summary>
        private static void DeleteDirectory(String dir)
        {
            foreach (string file in Directory.GetFiles(dir))
            {
                File.SetAttributes(file, FileAttributes.Normal);
                File.Delete(file);
            }
            foreach (string directory in Directory.GetDirectories(dir))
            {
                DeleteDirectory(directory);
            }

            Directory.Delete(dir, false);
        }

        /// <summary>
        /// Merges SourcePath into DestinationPath, copying each file with overwrite and deleting
        /// the original; the source folders remain, empty. Paths map by string replacement, so
        /// ...\install\A\1.2\sub\x.ghuser becomes ...\objects\A\1.2\sub\x.ghuser.
        /// </summary>
        private static void MoveDirectory(string SourcePath, string DestinationPath)
        {
            // Create all of the directories

            if (!Directory.Exists(DestinationPath)) Directory.CreateDirectory(DestinationPath);


            foreach (string dirPath in Directory.GetDirectories(SourcePath, "*", SearchOption.AllDirectories))
                Directory.CreateDirectory(dirPath.Replace(SourcePath, DestinationPath));


            foreach (string newPath in Directory.GetFiles(SourcePath, "*.*", SearchOption.AllDirectories))
            {
                File.Copy(newPath, newPath.Replace(SourcePath, DestinationPath), true);

                // Delete the file if it exists:
                if (File.Exists(newPath)) File.Delete(newPath);
            }
        }

        /// <summary>
        /// INSTALL is the download staging root; the others are the user object, gha and rhp roots.
        /// </summary>
        public enum Dir { INSTALL, GHUSER, GHA, RHP };
    }

}
