// Stand-in for DevExpress.XtraTreeList.Nodes (DevExpress WinForms): a tree-list node holding its cell values by column.
using System.Collections.Generic;

namespace DevExpress.XtraTreeList.Nodes
{
    public class TreeListNode
    {
        readonly Dictionary<object, object> values = new Dictionary<object, object>();
        public object this[object column]
        {
            get => values.TryGetValue(column, out object v) ? v : null;
            set => values[column] = value;
        }
    }
}
