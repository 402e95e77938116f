/*
 * Builds the whole dialog in code inside the constructor. The caller shows it and reads
 * DialogResult, which each button sets when clicked.
 */
using System.Drawing;
using System.Windows.Forms;

namespace gallaLio
{
    /// <summary>Asks whether to install an update: shows the message, the licence and the release notes; answers Yes or No.</summary>
    public class UpdateWindow : Form
    {
        public UpdateWindow(string productName, string message, string license, string notes)
        {
            Text = "Update " + productName;
            ClientSize = new Size(480, 420);
            StartPosition = FormStartPosition.CenterScreen;
            MinimizeBox = MaximizeBox = false;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 40, FlowDirection = FlowDirection.RightToLeft };
            var no = new Button { Name = "no", Text = "No", DialogResult = DialogResult.No };
            var yes = new Button { Name = "yes", Text = "Yes", DialogResult = DialogResult.Yes };
            // With right-to-left flow the first control added sits rightmost, so No is at the
            // right edge and Yes is to its left.
            buttons.Controls.Add(no);
            buttons.Controls.Add(yes);
            AcceptButton = yes;
            CancelButton = no;

            // Top-docked controls are added bottom-first because WinForms docks the last-added
            // control first. The message ends up topmost, then the licence label and box, then the
            // notes label and box.
            Controls.Add(Box("notes", notes));
            Controls.Add(new Label { Text = "Release notes", Dock = DockStyle.Top, Height = 20 });
            Controls.Add(Box("license", license));
            Controls.Add(new Label { Text = "License", Dock = DockStyle.Top, Height = 20 });
            Controls.Add(new Label { Name = "message", Text = message, Dock = DockStyle.Top, Height = 80 });
            Controls.Add(buttons);
        }

        static TextBox Box(string name, string text)
        {
            // A null licence or null notes shows as an empty box.
            return new TextBox { Name = name, Text = text ?? "", Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Top, Height = 120 };
        }
    }
}
