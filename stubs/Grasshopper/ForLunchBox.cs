// Stand-in for the Grasshopper host SDK: the object's 24x24 icon property of the older SDK and its context menu,
// and a path read from its text form, as part 004 calls them. Menu items are real ToolStrip items that a caller can click.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Grasshopper.Kernel
{
    public abstract partial class GH_DocumentObject
    {
        protected virtual Bitmap Internal_Icon_24x24 { get { return null; } }

        /// <summary>Fills the object's context menu; true when the menu is to be shown.</summary>
        public virtual bool AppendMenuItems(ToolStripDropDown menu) { return true; }

        public static ToolStripMenuItem Menu_AppendItem(ToolStrip menu, string text, EventHandler click)
        {
            ToolStripMenuItem item = new ToolStripMenuItem(text);
            if (click != null) item.Click += click;
            menu.Items.Add(item);
            return item;
        }
    }
}

namespace Grasshopper.Kernel.Data
{
    public partial class GH_Path
    {
        /// <summary>Reads a path written as {0;1;2}; false (path unchanged) when the text is not one.</summary>
        public bool FromString(string path)
        {
            string[] parts = (path ?? "").Trim().TrimStart('{').TrimEnd('}').Split(';');
            int[] idx = new int[parts.Length];
            for (int i = 0; i < parts.Length; i++)
                if (!int.TryParse(parts[i].Trim(), out idx[i])) return false;
            m_idx = idx;
            return true;
        }
    }
}
