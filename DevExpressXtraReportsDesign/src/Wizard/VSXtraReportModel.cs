/*
 * Wizard model that adds a chosen base report type and a JSON install-dependency flag, which is
 * stored in a nested VSJsonDataSourceModel.
 */
using System.Reflection;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Design.Json;
using DevExpress.XtraReports.Wizards;

namespace DevExpress.XtraReports.Design.Wizard {
	public class VSXtraReportModel : XtraReportModel, IVSDataSourceModel, IVSJsonDataSourceModel {
		VSJsonDataSourceModel vsJsonDataSourceModel = new VSJsonDataSourceModel();
		public TypeInfo BaseReportType { get; set; }
		public bool? ShouldInstallDependency {
			get { return vsJsonDataSourceModel.ShouldInstallDependency; }
			set { vsJsonDataSourceModel.ShouldInstallDependency = value; }
		}
		public VSXtraReportModel() {
		}
		/// <summary>
		/// Copy constructor used by Clone. It calls Clone on the base type info, when present, and
		/// on the nested JSON model rather than sharing those references.
		/// </summary>
		public VSXtraReportModel(VSXtraReportModel model) : base(model) {
			BaseReportType = model.BaseReportType?.Clone();
			this.vsJsonDataSourceModel = (VSJsonDataSourceModel)model.vsJsonDataSourceModel.Clone();
		}
		public override object Clone() {
			return new VSXtraReportModel(this);
		}
	}
}
