namespace DevExpress.XtraReports.Design.NetCore.Localization {
    static class NamespaceDoc { }
}
namespace DevExpress.XtraReports.Design.NetCore.Services.RemoteBuildService {
    static class NamespaceDoc { }
}
namespace DevExpress.XtraReports.Design.Wizard.ControlsHelpers {
    static class NamespaceDoc { }
}
