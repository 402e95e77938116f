using System;
using System.Windows.Forms;

namespace GhKangaroo
{
    /// <summary>
    /// Simulation window of a KangarooA, opened by double-clicking it: Reset holds the component in
    /// reset, Play runs its self-scheduling simulation, Pause stops it. Closing stops the simulation
    /// and detaches the window so that a new one can open.
    /// </summary>
    public class GH_ActiveSimulationForm : Form
    {
        public KangarooA KangarooObject;

        public GH_ActiveSimulationForm()
        {
            Text = "Kangaroo";
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ShowInTaskbar = false;
            FlowLayoutPanel panel = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true };
            panel.Controls.Add(MakeButton("Reset", true, false));
            panel.Controls.Add(MakeButton("Play", false, true));
            panel.Controls.Add(MakeButton("Pause", false, false));
            Controls.Add(panel);
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
        }

        Button MakeButton(string text, bool reset, bool run)
        {
            Button b = new Button { Text = text, AutoSize = true };
            b.Click += (s, e) =>
            {
                KangarooA k = KangarooObject;
                if (k == null) return;
                k.ActiveSimulation = run;
                if (text == "Pause") return;
                k.reset = reset;
                k.ExpireSolution(true);
            };
            return b;
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (KangarooObject != null)
            {
                KangarooObject.ActiveSimulation = false;
                KangarooObject.m_form = null;
                KangarooObject = null;
            }
            base.OnFormClosed(e);
        }
    }
}
