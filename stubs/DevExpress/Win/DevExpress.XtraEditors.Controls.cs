// Stand-in for DevExpress.XtraEditors.Controls (DevExpress WinForms): editor options and lookup columns.
using System.Collections.ObjectModel;

namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles { NoBorder }

    public enum PictureSizeMode { Zoom }

    public class LookUpColumnInfo
    {
        public LookUpColumnInfo(string fieldName) { FieldName = fieldName; }
        public string FieldName { get; }
        public bool Visible { get; set; } = true;
    }

    public class LookUpColumnInfoCollection : Collection<LookUpColumnInfo> { }
}
