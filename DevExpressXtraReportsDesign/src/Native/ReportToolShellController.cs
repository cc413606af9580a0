/*
 * Disables an outgoing report tool shell when no new shell replaces it; every other visibility
 * change goes to the base controller.
 */
using System;
using DevExpress.Data.Utils;
using DevExpress.Design.VSIntegration;

namespace DevExpress.XtraReports.Design.Native {
    public class ReportToolShellController : ToolShellController {
        public ReportToolShellController(IServiceProvider serviceProvider) : base(serviceProvider) { }
        protected override void ChangeToolVisibility(IToolShell toolShell, IToolShell oldToolShell) {
            // When the new shell is null and the old one is not a report shell, nothing happens
            // and the base method is not called.
            if(toolShell == null && oldToolShell != null) {
                if(oldToolShell is IReportToolShell) {
                    (oldToolShell as IReportToolShell).Disable();
                }
            } else
                base.ChangeToolVisibility(toolShell, oldToolShell);
        }
    }
}
