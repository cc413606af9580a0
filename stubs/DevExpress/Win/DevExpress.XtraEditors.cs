// Stand-in for DevExpress.XtraEditors (DevExpress WinForms): the editors and panels as their nearest WinForms controls.
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form { }

    public static class XtraMessageBox
    {
        public static DialogResult Show(string text) => MessageBox.Show(text);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => MessageBox.Show(text, caption, buttons, icon);
    }

    public class LabelControl : Label
    {
        public LabelControl() { AutoSize = true; Appearance = new AppearanceObject(this); }
        public AppearanceObject Appearance { get; }
        public new BorderStyles BorderStyle { get; set; }
    }

    public class SimpleButton : Button
    {
        public SimpleButton() { Appearance = new AppearanceObject(this); }
        public AppearanceObject Appearance { get; }
        public object StyleController { get; set; }
    }

    public class PanelControl : Panel, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class CheckEdit : CheckBox { }

    public class RadioGroup : GroupBox
    {
        public int SelectedIndex { get; set; } = -1;
    }

    public class TextEdit : TextBox
    {
        public TextEdit() { Properties = new RepositoryItemTextEdit { Owner = this }; }
        public RepositoryItemTextEdit Properties { get; }
        public object StyleController { get; set; }
        public object EditValue { get => Text; set => Text = value?.ToString(); }
    }

    public class MemoEdit : TextEdit
    {
        public MemoEdit() { Multiline = true; Properties = new RepositoryItemMemoEdit { Owner = this }; }
        public new RepositoryItemMemoEdit Properties { get; }
    }

    public class ComboBoxEdit : ComboBox
    {
        public ComboBoxEdit() { Properties = new RepositoryItemComboBox { Owner = this }; }
        public RepositoryItemComboBox Properties { get; }
    }

    public class LookUpEdit : ComboBox
    {
        object editValue;
        public LookUpEdit() { DropDownStyle = ComboBoxStyle.DropDownList; Properties = new RepositoryItemLookUpEdit { Owner = this }; }
        public RepositoryItemLookUpEdit Properties { get; }
        public object EditValue
        {
            get => editValue;
            set { editValue = value; SelectedIndex = Properties.IndexOfValue(value); }
        }
        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            if (SelectedIndex >= 0) editValue = Properties.ValueAt(SelectedIndex);
            base.OnSelectedIndexChanged(e);
        }
    }

    public class PictureEdit : PictureBox
    {
        object editValue;
        public PictureEdit() { Properties = new RepositoryItemPictureEdit { Owner = this }; }
        public RepositoryItemPictureEdit Properties { get; }
        public object EditValue
        {
            get => editValue;
            set { editValue = value; Image = value as Image ?? (value is byte[] b ? Image.FromStream(new MemoryStream(b)) : null); }
        }
    }

    public class ProgressBarControl : ProgressBar
    {
        public RepositoryItemProgressBar Properties { get; } = new RepositoryItemProgressBar();
        public int Position { get => Value; set => Value = Math.Max(Minimum, Math.Min(Maximum, value)); }
    }
}
