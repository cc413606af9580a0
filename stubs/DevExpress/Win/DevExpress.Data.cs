// Stand-in for DevExpress.Data (DevExpress WinForms): the sort order of a grid column.
namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }
}
