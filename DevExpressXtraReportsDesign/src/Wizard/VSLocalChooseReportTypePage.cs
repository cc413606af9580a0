/*
 * Report type page that adds one route: choosing an inherited report leads to InheritedReportPage,
 * where the base report class is picked. Every other choice uses the base page's next page.
 */
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Entity.ProjectModel;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Presenters;
using DevExpress.XtraReports.Wizards.Views;
namespace DevExpress.XtraReports.Design.Wizard {
	class VSLocalChooseReportTypePage<TModel> : ChooseReportTypePage<TModel> where TModel : VSXtraReportModel {
		/// <summary>
		/// The arguments are reordered to match the base constructor's signature.
		/// </summary>
		public VSLocalChooseReportTypePage(IChooseReportTypePageView view, IConnectionStorageService connectionStorageService, IWizardRunnerContext context,
			ISolutionTypesProvider solutionTypesProvider, DataSourceTypes dataSourceTypes) : base(view, connectionStorageService, dataSourceTypes, context, solutionTypesProvider) {
		}
		public override System.Type GetNextPageType() {
			if(View.ReportType == ReportType.AnotherInheritedReport) {
				return typeof(InheritedReportPage<TModel>);
			}
			return base.GetNextPageType();
		}
	}
}
