// Stand-in for DevExpress.Utils.Behaviors (DevExpress WinForms): the behavior manager a form holds.
using System.ComponentModel;

namespace DevExpress.Utils.Behaviors
{
    public class BehaviorManager : Component, ISupportInitialize
    {
        public BehaviorManager(IContainer container) { container.Add(this); }
        public void BeginInit() { }
        public void EndInit() { }
    }
}
