/*
 * Extends the data source type page so that JSON and MongoDB choices check the solution for the
 * needed library reference before moving on. If the reference is missing, the wizard goes to an
 * install-dependency page instead. For MongoDB, when the .NET Framework 4.7.2 check fails, an
 * error is reported and no next page is returned. All other choices, and those whose reference is
 * present, follow the base page's routing.
 */
using System;
using DevExpress.Data.Utils;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Design.Json;
using DevExpress.DataAccess.Design.MongoDB;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Entity.ProjectModel;
using DevExpress.Utils.IoC;
using DevExpress.Xpo;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Presenters;

namespace DevExpress.XtraReports.Design.Wizard {
	class VSChooseDataSourceTypePageEx<TModel> : ChooseDataSourceTypePageEx<TModel> where TModel : XtraReportModel, IVSJsonDataSourceModel {
		[Dependency]
		public IServiceProvider ServiceProvider { get; set; }
		public VSChooseDataSourceTypePageEx(IChooseDataSourceTypePageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService
			, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, DataSourceTypes dataSourceTypes, IJsonConnectionStorageService jsonConnectionStorageService)
			: base(view, context, connectionStorageService, solutionTypesProvider, options, dataSourceTypes, jsonConnectionStorageService) {
		}
		protected override bool ValidateDataSourceType(DataSourceType dataSourceType) {
			// MongoDB is accepted without the base validation; every other type still goes through
			// it.
			return dataSourceType == DataSourceType.MongoDB ? true : base.ValidateDataSourceType(dataSourceType);
		}
		public override Type GetNextPageType() {
			if(View.DataSourceType == DataSourceType.Json) {
				var hasReference = VSDataSourceHelper.HasJsonReference(SolutionTypesProvider);
				if(!hasReference) {
					return typeof(VSJsonSourceInstallDependencyPage<TModel>);
				}
			}
			if(View.DataSourceType == DataSourceType.MongoDB) {
				var hasReference = VSDataSourceHelper.HasMongoDBReference(SolutionTypesProvider);
				if(!hasReference) {
					// The install page is offered only when this check passes; otherwise the user
					// is told to install the package and rebuild by hand.
					if(!VSDataSourceHelper.IsNetFrameworkVersion472OrAbove(ServiceProvider)) {
						ExceptionHandler.HandleException(new Exception("Install the MongoDB.Driver NuGet package to work with MongoDB data in your project. Note that you should rebuild the project after you install the package, and only then add the MongoDB Data Source to your report."));
						// Returning null gives the wizard no next page after the exception has
						// been handled.
						return null;
					}
					return typeof(VSMongoDBDataSourceInstallDependencyPage<TModel>);
				}
			}
			return base.GetNextPageType();
		}
	}
}
