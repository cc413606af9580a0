// Stand-in for DevExpress.XtraSplashScreen (DevExpress WinForms): a splash screen is a form taking commands.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraSplashScreen
{
    public class SplashScreen : Form
    {
        public virtual void ProcessCommand(Enum cmd, object arg) { }
    }
}
