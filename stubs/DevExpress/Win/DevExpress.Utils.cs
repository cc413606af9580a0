// Stand-in for DevExpress.Utils (DevExpress WinForms): the appearance of a control, mouse event arguments, shortcuts and options.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public class AppearanceObject
    {
        readonly Control owner;
        Font font;
        Color backColor;
        public AppearanceObject(Control owner = null) { this.owner = owner; }
        public AppearanceOptions Options { get; } = new AppearanceOptions();
        public Font Font { get => owner?.Font ?? font; set { font = value; Options.UseFont = true; if (owner != null) owner.Font = value; } }
        public Color BackColor { get => owner?.BackColor ?? backColor; set { backColor = value; Options.UseBackColor = true; if (owner != null) owner.BackColor = value; } }
    }

    public class AppearanceOptions
    {
        public bool UseFont { get; set; }
        public bool UseBackColor { get; set; }
    }

    public class SerializableAppearanceObject : AppearanceObject { }

    public class DXMouseEventArgs : MouseEventArgs
    {
        public DXMouseEventArgs(MouseButtons buttons, int clicks, int x, int y, int delta) : base(buttons, clicks, x, y, delta) { }
    }

    public class KeyShortcut
    {
        public KeyShortcut(Keys key) { Key = key; }
        public Keys Key { get; }
    }

    public enum DefaultBoolean { True, False, Default }

    public enum ToolTipAnchor { Default, BoundsCenter, Cursor, Object }
}
