// Stand-in for DevExpress.XtraBars.ToolbarForm (DevExpress WinForms): the bar manager of a form's toolbar.
using System.ComponentModel;

namespace DevExpress.XtraBars.ToolbarForm
{
    public class ToolbarFormManager : BarManager
    {
        public ToolbarFormManager(IContainer container) { container.Add(this); }
    }
}
