/*
 * Supplies the class name and namespace of the root class.
 */
namespace DevExpress.XtraReports.Design.NetCore.Services {
    interface IRootClassNameProvider {
        string ClassName { get; }
        string Namespace { get; }
    }
}
