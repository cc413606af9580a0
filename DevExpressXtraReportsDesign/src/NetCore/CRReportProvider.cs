/*
 * Loads a report layout from a byte array: if the context supplies a report instance, the layout
 * is loaded into that instance; otherwise a new report is created from the stream.
 */
using System.IO;
using DevExpress.Utils;
using DevExpress.XtraReports.Native.Services;
using DevExpress.XtraReports.Services;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore {
	class CRReportProvider : DefaultReportProvider {
		protected override XtraReport LoadLayout(ReportProviderContext context, byte[] layout) {
			var report = context?.ReportSource;
			using(Stream stream = new MemoryStream(layout)) {
				if(report == null)
					report = XtraReport.FromStreamInternal(stream, true, true);
				else
					report.LoadLayoutInternal(stream, true);
			}
			return report;
		}
	}
}
