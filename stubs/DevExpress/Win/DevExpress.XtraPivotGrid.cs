// Stand-in for DevExpress.XtraPivotGrid (DevExpress WinForms): namespaces imported and unused.
namespace DevExpress.XtraPivotGrid { public static class NamespaceMarker { } }
namespace DevExpress.XtraPivotGrid.Data { public static class NamespaceMarker { } }
