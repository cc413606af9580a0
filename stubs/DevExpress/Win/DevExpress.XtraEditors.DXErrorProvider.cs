// Stand-in for DevExpress.XtraEditors.DXErrorProvider (DevExpress WinForms): an error provider that knows whether errors are set.
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraEditors.DXErrorProvider
{
    public class DXErrorProvider : ErrorProvider
    {
        readonly HashSet<Control> errors = new HashSet<Control>();
        public DXErrorProvider(IContainer container) : base(container) { }
        public bool HasErrors => errors.Count > 0;

        public new void SetError(Control control, string text)
        {
            base.SetError(control, text);
            if (string.IsNullOrEmpty(text)) errors.Remove(control); else errors.Add(control);
        }

        public void ClearErrors()
        {
            Clear();
            errors.Clear();
        }
    }
}
