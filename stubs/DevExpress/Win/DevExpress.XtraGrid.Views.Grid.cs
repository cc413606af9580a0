// Stand-in for DevExpress.XtraGrid.Views.Grid (DevExpress WinForms): the grid view over its grid's rows (a DataTable in sort order): focus, new row, cells, deletes, in-place editor, hit tests on and drawing of fixed-height rows under a header.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid.Views.Grid
{
    public delegate void InitNewRowEventHandler(object sender, InitNewRowEventArgs e);

    public class InitNewRowEventArgs : EventArgs
    {
        public InitNewRowEventArgs(int rowHandle) { RowHandle = rowHandle; }
        public int RowHandle { get; }
    }

    public class GridOptionsBehavior { public bool AutoExpandAllGroups { get; set; } }

    public class GridOptionsFind { public bool AlwaysVisible { get; set; } }

    public class GridOptionsView
    {
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowGroupedColumns { get; set; }
    }

    public class GridView : BaseView
    {
        const int RowHeight = 20;
        readonly GridColumnCollection columns = new GridColumnCollection();
        IList rows;
        object bound, focused, newRow;
        TextBox editor;
        GridColumn editorColumn;

        public event EventHandler DoubleClick;
        public event InitNewRowEventHandler InitNewRow;
        public GridControl GridControl { get; set; }
        public int GroupCount { get; set; }
        public GridOptionsBehavior OptionsBehavior { get; } = new GridOptionsBehavior();
        public GridOptionsFind OptionsFind { get; } = new GridOptionsFind();
        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        public List<GridColumnSortInfo> SortInfo { get; } = new List<GridColumnSortInfo>();
        object Source => GridControl?.DataSource;

        public GridColumnCollection Columns
        {
            get
            {
                if (columns.Count == 0 && Source != null)
                    foreach (PropertyDescriptor p in ListBindingHelper.GetListItemProperties(Source)) columns.Add(new GridColumn { FieldName = p.Name });
                return columns;
            }
        }

        IList Rows { get { if (rows == null || Source != bound) Bind(); return rows; } }

        void Bind()
        {
            bound = Source;
            if (Source is DataTable t && SortInfo.Count > 0)
                rows = new DataView(t, null, string.Join(",", SortInfo.Where(s => t.Columns.Contains(s.Column.FieldName))
                    .Select(s => "[" + s.Column.FieldName + "]" + (s.SortOrder == ColumnSortOrder.Descending ? " DESC" : ""))), DataViewRowState.CurrentRows);
            else
                rows = Source == null ? new object[0] : ListBindingHelper.GetList(Source) as IList ?? new object[0];
            focused = rows.Count > 0 ? rows[0] : null;
            newRow = null;
        }

        public int DataRowCount => Rows.Count;

        object Row(int rowHandle) => rowHandle == GridControl.NewItemRowHandle ? newRow : rowHandle >= 0 && rowHandle < Rows.Count ? rows[rowHandle] : null;

        public int FocusedRowHandle
        {
            get
            {
                int i = Rows.IndexOf(focused);
                return focused == null ? GridControl.InvalidRowHandle : focused == newRow ? GridControl.NewItemRowHandle : i < 0 ? GridControl.InvalidRowHandle : i;
            }
            set { CloseEditor(); focused = Row(value); GridControl?.Invalidate(); }
        }

        public int SelectedRowsCount => FocusedRowHandle == GridControl.InvalidRowHandle ? 0 : 1;

        public object GetRowCellValue(int rowHandle, string fieldName)
        {
            object row = Row(rowHandle);
            return row == null ? null : TypeDescriptor.GetProperties(row)[fieldName]?.GetValue(row);
        }

        public object GetRowCellValue(int rowHandle, GridColumn column) => GetRowCellValue(rowHandle, column.FieldName);

        public void SetRowCellValue(int rowHandle, GridColumn column, object value)
        {
            object row = Row(rowHandle);
            if (row != null) TypeDescriptor.GetProperties(row)[column.FieldName].SetValue(row, value);
            GridControl?.Invalidate();
        }

        public int LocateByValue(string fieldName, object value)
        {
            for (int i = 0; i < Rows.Count; i++) if (Equals(GetRowCellValue(i, fieldName), value)) return i;
            return GridControl.InvalidRowHandle;
        }

        public void AddNewRow()
        {
            CloseEditor();
            focused = newRow = ((IBindingList)Rows).AddNew();
            InitNewRow?.Invoke(this, new InitNewRowEventArgs(GridControl.NewItemRowHandle));
            GridControl.Invalidate();
        }

        public void UpdateCurrentRow()
        {
            CloseEditor();
            (focused as IEditableObject)?.EndEdit();
            newRow = null;
        }

        public void DeleteRow(int rowHandle)
        {
            object row = Row(rowHandle);
            if (row == null) return;
            int i = rows.IndexOf(row);
            rows.RemoveAt(i);
            if (row == newRow) newRow = null;
            if (row == focused) focused = rows.Count == 0 ? null : rows[Math.Min(i, rows.Count - 1)];
            GridControl.Invalidate();
        }

        public void CloseEditor()
        {
            if (editor == null) return;
            if (editor.Text != Convert.ToString(GetRowCellValue(FocusedRowHandle, editorColumn))) SetRowCellValue(FocusedRowHandle, editorColumn, editor.Text);
            editor.Dispose();
            editor = null;
        }

        IEnumerable<GridColumn> VisibleColumns => columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex);

        int Left(GridColumn column) => VisibleColumns.TakeWhile(c => c != column).Sum(c => c.Width);

        public GridHitInfo CalcHitInfo(Point pt)
        {
            int row = pt.Y / RowHeight - 1;
            bool inRow = pt.Y >= RowHeight && row < Rows.Count;
            return new GridHitInfo
            {
                InRow = inRow,
                RowHandle = inRow ? row : GridControl.InvalidRowHandle,
                Column = inRow ? VisibleColumns.FirstOrDefault(c => pt.X >= Left(c) && pt.X < Left(c) + c.Width) : null
            };
        }

        internal void MouseDown(Point pt)
        {
            CloseEditor();
            GridHitInfo hit = CalcHitInfo(pt);
            if (!hit.InRow) return;
            focused = Row(hit.RowHandle);
            GridColumn c = hit.Column;
            if (c == null || !c.OptionsColumn.AllowEdit || c.OptionsColumn.ReadOnly) return;
            if (c.ColumnEdit is RepositoryItemButtonEdit b)
            {
                if (b.Buttons.Count > 0 && b.Buttons[0].Enabled) b.RaiseButtonClick(GridControl, b.Buttons[0]);
                return;
            }
            editorColumn = c;
            editor = new TextBox { Bounds = new Rectangle(Left(c), (hit.RowHandle + 1) * RowHeight, c.Width, RowHeight), Text = Convert.ToString(GetRowCellValue(hit.RowHandle, c)),
                CharacterCasing = (c.ColumnEdit as RepositoryItemTextEdit)?.CharacterCasing ?? CharacterCasing.Normal };
            GridControl.Controls.Add(editor);
        }

        internal void Draw(Graphics g)
        {
            TextFormatFlags flags = TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis;
            g.FillRectangle(SystemBrushes.Control, 0, 0, GridControl.Width, RowHeight);
            foreach (GridColumn c in VisibleColumns)
            {
                TextRenderer.DrawText(g, c.Caption ?? c.FieldName, GridControl.Font, new Rectangle(Left(c), 0, c.Width, RowHeight), SystemColors.ControlText, flags);
                g.DrawLine(SystemPens.ControlDark, Left(c) + c.Width - 1, 0, Left(c) + c.Width - 1, RowHeight - 1);
            }
            g.DrawLine(SystemPens.ControlDark, 0, RowHeight - 1, GridControl.Width, RowHeight - 1);
            for (int i = 0; i < Rows.Count && (i + 1) * RowHeight < GridControl.Height; i++)
            {
                bool isFocused = rows[i] == focused;
                if (isFocused) g.FillRectangle(SystemBrushes.Highlight, 0, (i + 1) * RowHeight, GridControl.Width, RowHeight);
                foreach (GridColumn c in VisibleColumns)
                    TextRenderer.DrawText(g, c.FieldName == null ? "" : Convert.ToString(GetRowCellValue(i, c)), GridControl.Font, new Rectangle(Left(c), (i + 1) * RowHeight, c.Width, RowHeight),
                        isFocused ? SystemColors.HighlightText : SystemColors.WindowText, flags);
            }
        }

        internal void MouseDoubleClick(MouseEventArgs e) => DoubleClick?.Invoke(this, new DXMouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta));
    }
}
