// Stand-in for the host's palettes (Autodesk.AutoCAD.Windows): a palette set shows its palette
// in a window of its own. The host stand-in runs no message loop between commands, so the
// window is shown modally: the command that shows it goes on once the window is closed.
using System.Windows.Forms;

namespace Autodesk.AutoCAD.Windows
{
    public partial class PaletteSet
    {
        private readonly Form window = new Form { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink };

        public PaletteSet(string name) { window.Text = name; }

        public void Add(string name, Control control) { window.Controls.Add(control); }

        public bool Visible
        {
            get => window.Visible;
            set { if (value && !window.Visible) window.ShowDialog(); else if (!value) window.Hide(); }
        }
    }
}
