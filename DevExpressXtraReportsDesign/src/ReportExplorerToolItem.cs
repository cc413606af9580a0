/*
 * Adds the report explorer tool window, which hosts a ReportExplorerUserControl. When no tool
 * window service exists, it creates its own window type, which forwards OLE command execution and
 * status queries to the base window's core handlers.
 */
using System;
using System.Windows.Forms;
using DevExpress.Design.VSIntegration;
using DevExpress.VisualStudioInterop.Base;

namespace DevExpress.XtraReports.Design {
    public class ReportExplorerToolItem : ReportToolWindowItemBase {
        #region Static members
        /// <summary>
        /// One container for every ReportExplorerToolItem, so all designers share the explorer's
        /// panel, control and window.
        /// </summary>
        static StaticContainer container = new StaticContainer();
        #endregion
        protected override StaticContainer Container { get { return container; } }
        public ReportExplorerToolItem(IServiceProvider serviceProvider, string caption) : 
            base(serviceProvider, caption, "Images.XRDesignReportExplorer", ReportToolItemKindHelper.ReportExplorer, new Guid("D562C6A0-D2FE-4c19-A8B3-E5CBC09BF375")) { }

        protected override Control CreateControl(IServiceProvider serviceProvider) {
            return new ReportExplorerUserControl();
        }

        /// <summary>
        /// If a tool window service is registered, the window comes from that service. Only without
        /// one is ReportExplorerToolWindow created, which brings the command forwarding with it.
        /// </summary>
        protected override IVSToolWindow CreateToolWindow(string caption, Guid toolWindowGuid, string bitmapResourceName) {
            if(toolWindowService != null)
                return toolWindowService.Create(serviceProvider, caption, toolWindowGuid);
            return new ReportExplorerToolWindow(serviceProvider, caption, toolWindowGuid, bitmapResourceName);
        }

        /// <summary>
        /// An XRToolWindow that also implements ICommandTargetOleInterop and passes each call
        /// straight on without changing it.
        /// </summary>
        class ReportExplorerToolWindow : XRToolWindow, ICommandTargetOleInterop {
            public ReportExplorerToolWindow(IServiceProvider servProvider, string caption, Guid toolWindowGuid, string bitmapResourceName) :
                base(servProvider, caption, toolWindowGuid, bitmapResourceName) { }

            #region ICommandTargetOleInterop Members
            [CLSCompliant(false)]
            public int Exec(ref Guid pguidCmdGroup, int nCmdID, int nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut) {
                return ExecCore(ref pguidCmdGroup, nCmdID, nCmdexecopt, pvaIn, pvaOut);
            }
            [CLSCompliant(false)]
            public int QueryStatus(ref Guid pguidCmdGroup, int cCmds, object prgCmds, IntPtr pCmdText) {
                return QueryStatusCore(ref  pguidCmdGroup, cCmds, prgCmds, pCmdText);
            }
            #endregion
        }
    }
}
