// Stand-in for DevExpress.XtraGrid.Views.Grid.ViewInfo (DevExpress WinForms): what lies under a point of a grid view.
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        public int RowHandle { get; internal set; }
        public GridColumn Column { get; internal set; }
        public bool InRow { get; internal set; }
        public bool InRowCell => InRow && Column != null;
    }
}
