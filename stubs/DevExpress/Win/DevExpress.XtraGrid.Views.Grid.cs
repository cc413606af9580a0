// Stand-in for DevExpress.XtraGrid.Views.Grid (DevExpress WinForms): the grid view reading and writing the rows of its grid's data source.
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Grid
{
    public class GridView : Component
    {
        readonly GridColumnCollection columns = new GridColumnCollection();
        public GridControl GridControl { get; set; }
        object Source => GridControl?.DataSource;
        IList Rows => Source == null ? new object[0] : ListBindingHelper.GetList(Source) as IList ?? new object[0];

        public GridColumnCollection Columns
        {
            get
            {
                if (columns.Count == 0 && Source != null)
                    foreach (PropertyDescriptor p in ListBindingHelper.GetListItemProperties(Source)) columns.Add(new GridColumn { FieldName = p.Name });
                return columns;
            }
        }

        public int DataRowCount => Rows.Count;

        PropertyDescriptor Field(GridColumn column) => ListBindingHelper.GetListItemProperties(Source)[column.FieldName];

        public object GetRowCellValue(int rowHandle, GridColumn column) => Field(column).GetValue(Rows[rowHandle]);

        public void SetRowCellValue(int rowHandle, GridColumn column, object value) => Field(column).SetValue(Rows[rowHandle], value);
    }
}
