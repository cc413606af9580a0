/*
 * Data provider page registered for the remote wizards. It sends XPObject selections to the remote
 * XPObject entity type page instead of the base next page. It validates a MongoDB choice by asking
 * the external designer tool whether the driver dependency is present, and leaves other data
 * source types to the base behavior.
 */
using System;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Entity.ProjectModel;
using DevExpress.XtraReports.Design.VSCore;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote {
    class CRRemoteChooseDataProviderPage<TModel> : DevExpress.DataAccess.Wizard.Presenters.ChooseDataProviderPage<TModel> where TModel : class, IDataSourceModel {
        /// <summary>
        /// Supplied by the container and may be null, in which case MongoDB validation returns
        /// false.
        /// </summary>
        protected ExternalDesignerToolLauncher externalToolLauncher;
        public CRRemoteChooseDataProviderPage(IChooseDataProviderPageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService,
            ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, IJsonConnectionStorageService jsonConnectionStorageService, ExternalDesignerToolLauncher externalToolLauncher)
            : base(view, context, connectionStorageService, solutionTypesProvider, options, jsonConnectionStorageService) {
            this.externalToolLauncher = externalToolLauncher;
        }

        public override Type GetNextPageType() {
            if(this.View.DataSourceType == DataSourceType.XPObject)
                return typeof(CRRemoteChooseXPObjectSourceEntityTypePage<TModel>);
            return base.GetNextPageType();
        }

        protected override bool ValidateDataSourceType(DataSourceType dataSourceType) {
            // Failures in the dependency check are reported through the base page's
            // ExceptionHandler.
            if(dataSourceType == DataSourceType.MongoDB) 
                return CRRemoteDataSourceHelper.ValidateMongoDBDataSourceType(externalToolLauncher, ExceptionHandler);
            return base.ValidateDataSourceType(dataSourceType);
        }
    }
}
