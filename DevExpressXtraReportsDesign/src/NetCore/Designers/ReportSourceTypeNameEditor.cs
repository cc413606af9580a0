/*
 * Edits a report source stored as a plain type name string, turning the grid's none text into
 * null.
 */
using System;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraReports.Design.Commands;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
	public class ReportSourceTypeNameEditor : ReportSourceEditor {
		protected override object CreateValue(IServiceProvider provider, string typeName) {
			// The comparison ignores case, so any casing of the none text clears the value.
			return (string.Compare(typeName, DesignSR.DataGridNoneString, true) == 0) ? null : typeName;
		}
		protected override string GetTypeName(object value) {
			return value as string ?? string.Empty;
		}
	}
}
