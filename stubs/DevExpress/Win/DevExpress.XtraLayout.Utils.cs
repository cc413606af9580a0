// Stand-in for DevExpress.XtraLayout.Utils (DevExpress WinForms): layout item visibility.
namespace DevExpress.XtraLayout.Utils
{
    public enum LayoutVisibility { Always, Never, OnlyInCustomization, OnlyInRuntime }
}
