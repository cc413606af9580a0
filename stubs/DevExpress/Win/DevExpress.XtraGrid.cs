// Stand-in for DevExpress.XtraGrid (DevExpress WinForms): the grid holding its data source and view.
using System.Windows.Forms;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    public class GridControl : Control
    {
        GridView mainView;
        public object DataSource { get; set; }
        public GridView MainView { get => mainView; set { mainView = value; if (value != null) value.GridControl = this; } }
    }
}
