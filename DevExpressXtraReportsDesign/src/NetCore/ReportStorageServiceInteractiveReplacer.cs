/*
 * Registers the given interactive and non-interactive report storage tools with the static storage
 * services for this object's lifetime. Dispose resets both to null rather than restoring whatever
 * was registered before.
 */
namespace DevExpress.XtraReports.Design.NetCore {
	using System;
	using DevExpress.XtraReports.Native;

	class ReportStorageServiceInteractiveReplacer : IDisposable {
		public ReportStorageServiceInteractiveReplacer(IReportStorageToolInteractive reportStorageToolInteractive, IReportStorageTool reportStorageTool) {
			ReportStorageServiceInteractive.RegisterTool(reportStorageToolInteractive);
			ReportStorageService.RegisterTool(reportStorageTool);
		}
		public void Dispose() {
			ReportStorageServiceInteractive.RegisterTool(null);
			ReportStorageService.RegisterTool(null);
		}
	}
}
