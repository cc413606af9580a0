/*
 * Reads each subreport's ReportSource type name from parsed design-file declarations and pairs it
 * with the subreport in a SubreportInfo.
 */
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UI.Native;
using System.Collections.Generic;

namespace DevExpress.XtraReports.Design.NetCore.Helpers {
	class CRSubreportHelper {
		static string ReportSourceProperyName = "ReportSource";
		internal static string GetReportSourceTypeName(string subreportName, IDictionary<string, string> declarations) {
			var reportSource = CRDesignFileHelper.GetRootPropertyExpressionValue(declarations, subreportName, ReportSourceProperyName);
			if(string.IsNullOrWhiteSpace(reportSource) || reportSource.Length < 7)
				return null;
			// Drops four leading and two trailing characters: a value such as "new Foo()" (length
			// 9) gives Substring(4, 3) = "Foo". The length-7 minimum keeps at least one character.
			var typeName = reportSource.Substring(4, reportSource.Length - 6);
			return typeName;
		}
		internal static IEnumerable<SubreportInfo> SubreportWithReportSourceType(IDictionary<string, string> declarations, XRSubreport[] subreports) {
			// Yields nothing for null declarations or an empty array. Otherwise it yields one
			// entry per subreport, with a null type name when none resolves.
			if (declarations == null || subreports.Length == 0)
				yield break;
			foreach (var subreport in subreports) {
				string reportSourceTypeName = GetReportSourceTypeName(subreport.Name, declarations);
				yield return new SubreportInfo { Subreport = subreport, ReportSourceTypeName = reportSourceTypeName };
			}
		}
	}
	class SubreportInfo {
		public XRSubreport Subreport { get; set; }
		public string ReportSourceTypeName { get; set; }
	}
}
