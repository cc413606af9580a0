// Stand-in for DevExpress.XtraEditors.Repository (DevExpress WinForms): editor settings, applied to the editor that owns them.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItem : Component, ISupportInitialize
    {
        Control owner;
        internal Control Owner { get => owner; set { owner = value; Appearance = new AppearanceObject(value); } }
        public AppearanceObject Appearance { get; private set; } = new AppearanceObject();
        public string Name { get; set; }
        public bool AutoHeight { get; set; } = true;
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class RepositoryItemTextEdit : RepositoryItem
    {
        bool readOnly;
        CharacterCasing characterCasing;
        public bool ReadOnly { get => readOnly; set { readOnly = value; if (Owner is TextBox t) t.ReadOnly = value; } }
        public CharacterCasing CharacterCasing { get => characterCasing; set { characterCasing = value; if (Owner is TextBox t) t.CharacterCasing = value; } }
    }

    public class RepositoryItemMemoEdit : RepositoryItemTextEdit { }

    public class RepositoryItemButtonEdit : RepositoryItemTextEdit
    {
        public List<EditorButton> Buttons { get; } = new List<EditorButton>();
        public event ButtonPressedEventHandler ButtonClick;
        internal void RaiseButtonClick(object sender, EditorButton button) => ButtonClick?.Invoke(sender, new ButtonPressedEventArgs(button));
    }

    public class RepositoryItemComboBox : RepositoryItem
    {
        public ComboBox.ObjectCollection Items => ((ComboBox)Owner).Items;
    }

    public class RepositoryItemPictureEdit : RepositoryItem
    {
        PictureSizeMode sizeMode;
        public BorderStyles BorderStyle { get; set; }
        public PictureSizeMode SizeMode { get => sizeMode; set { sizeMode = value; if (Owner is PictureBox p) p.SizeMode = PictureBoxSizeMode.Zoom; } }
    }

    public class RepositoryItemProgressBar : RepositoryItem { }

    public class RepositoryItemLookUpEdit : RepositoryItem
    {
        object dataSource;
        string displayMember;
        public object DataSource { get => dataSource; set { dataSource = value; Fill(); } }
        public string DisplayMember { get => displayMember; set { displayMember = value; Fill(); } }
        public string ValueMember { get; set; }
        public bool ShowHeader { get; set; } = true;
        public LookUpColumnInfoCollection Columns { get; } = new LookUpColumnInfoCollection();

        IList List => dataSource == null ? new object[0] : ListBindingHelper.GetList(dataSource) as IList ?? new object[0];
        object Field(object row, string name) => string.IsNullOrEmpty(name) ? row : TypeDescriptor.GetProperties(row)[name]?.GetValue(row);

        public void ForceInitialize() => Fill();

        public void PopulateColumns()
        {
            Columns.Clear();
            foreach (PropertyDescriptor p in ListBindingHelper.GetListItemProperties(dataSource)) Columns.Add(new LookUpColumnInfo(p.Name));
        }

        internal object ValueAt(int index) => Field(List[index], ValueMember);

        internal int IndexOfValue(object value)
        {
            IList list = List;
            for (int i = 0; i < list.Count; i++) if (Equals(Field(list[i], ValueMember), value)) return i;
            return -1;
        }

        void Fill()
        {
            if (!(Owner is ComboBox c)) return;
            c.Items.Clear();
            foreach (object row in List) c.Items.Add(Field(row, displayMember)?.ToString() ?? "");
        }
    }
}
