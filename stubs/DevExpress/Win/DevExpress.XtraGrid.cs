// Stand-in for DevExpress.XtraGrid (DevExpress WinForms): the grid holding its data source and view; painting, mouse presses and double-clicks go to the view.
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    public class GridControl : Control, ISupportInitialize
    {
        public const int InvalidRowHandle = int.MinValue, NewItemRowHandle = int.MinValue + 1;
        GridView mainView;
        object dataSource;
        public GridControl() { BackColor = SystemColors.Window; ResizeRedraw = true; }
        public object DataSource { get => dataSource; set { dataSource = value; Invalidate(); } }
        public GridView MainView { get => mainView; set { mainView = value; if (value != null) value.GridControl = this; } }
        public List<RepositoryItem> RepositoryItems { get; } = new List<RepositoryItem>();
        public List<BaseView> ViewCollection { get; } = new List<BaseView>();
        public void BeginInit() { }
        public void EndInit() { }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            mainView?.MouseDown(e.Location);
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            mainView?.Draw(e.Graphics);
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            mainView?.MouseDoubleClick(e);
        }
    }
}
