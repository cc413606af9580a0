/*
 * Lists report class names for the web report source picker by asking a DTE service for the
 * XtraReport types in the project.
 */
using System.ComponentModel.Design;
using DevExpress.Design.VSIntegration;
using DevExpress.Utils.Design;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design {
    public class WebReportSourcePicker : ReportSourcePicker {
        #region Protected
        /// <summary>
        /// Uses the host's IDTEService, or a new DTEService over the host when there is none, and
        /// passes the root component's class name along with XtraReport. Any exception results in
        /// an empty array.
        /// </summary>
        protected override string[] GetTypeNames() {
            try {
                var hostService = (IDesignerHost)GetService(typeof(IDesignerHost));
                var dte = (IDTEService)hostService.GetService(typeof(IDTEService)) ?? new DTEService(hostService);
                return dte.GetClassesInfo(typeof(XtraReport), new[] { hostService.RootComponentClassName });
            } catch {
            }
            return new string[0];
        }
        #endregion
    }
}
