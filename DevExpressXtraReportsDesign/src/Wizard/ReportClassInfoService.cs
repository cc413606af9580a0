/*
 * Holds a fixed class name, given at construction, behind IReportClassInfoService.
 */
namespace DevExpress.XtraReports.Design.Wizard {
	class ReportClassInfoService : IReportClassInfoService {
		public ReportClassInfoService(string className) {
			ClassName = className;
		}
		public string ClassName { get; }
	}
}
