/*
 * Defines the callback contract that Reporting Services import helpers use to reach the converter.
 * It covers import settings, unit conversion, naming, expression parsing and data-set lookup, and
 * the file also declares a handler delegate for subreport-generated events.
 */
using System.Xml.Linq;
using DevExpress.Data.Browsing;
using DevExpress.XtraReports.Import.ReportingServices;
using DevExpress.XtraReports.Import.ReportingServices.Expressions;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.Converter;

namespace DevExpress.XtraReports.Import {
	public delegate void CrystalConverterSubreportGeneratedHandler(object sender, CrystalConverterSubreportGeneratedEventArgs e);

	interface IReportingServicesConverter {
		UnitConverter UnitConverter { get; }
		string ReportFolder { get; }
		bool IgnoreQueryValidation { get; }
		bool UseTablixStaticGroups { get; }
		bool SaveTablixGroups { get; }
		void ProcessCommonControlProperties(XElement element, XRControl control, float yBodyOffset, bool throwException = true);
		void SetComponentName<T>(T component, string name = null);
		/// <summary>
		/// yBodyOffset is passed by ref, so the callee can advance the vertical offset that the
		/// caller sees afterward.
		/// </summary>
		void ProcessReportItem(XElement reportItem, XRControl container, ref float yBodyOffset);
		bool TryGetExpression(string value, string componentName, out ExpressionParserResult result);
		bool TryGetDataPair(string dataSetName, out DataPair pair);
		void UpdateControlsReportDataSource(XRControl control, ExpressionParserResult expressionParserResult);
	}
}
