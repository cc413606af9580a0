// Stand-in for DevExpress.XtraTreeList.Nodes.Operations (DevExpress WinForms): an operation run on each node.
namespace DevExpress.XtraTreeList.Nodes.Operations
{
    public abstract class TreeListOperation
    {
        public abstract void Execute(TreeListNode node);
    }
}
