/*
 * Defines the reports menu as a VSMenu created under a fixed menu name and identified by the Menu
 * tool kind.
 */
using System;
using DevExpress.Design.VSIntegration;

namespace DevExpress.XtraReports.Design {
    public  class ReportMenu : VSMenu {
        const string reportsMenuName = "XtraReports";
        public override Guid Kind { get { return ReportToolItemKindHelper.Menu; } }
        public ReportMenu(IServiceProvider serviceProvider) : base(reportsMenuName, serviceProvider) { }
    }
}
