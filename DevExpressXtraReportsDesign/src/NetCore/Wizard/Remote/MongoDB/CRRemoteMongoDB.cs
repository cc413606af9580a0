using System;
using DevExpress.DataAccess.UI.MongoDB;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.XtraReports.Design.VSCore;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote.MongoDB {
    class CRRemoteConfigureMongoDBConnectionPage<TModel> : ConfigureMongoDBConnectionPage<TModel> where TModel : IDataSourceModel {
        readonly ExternalDesignerToolLauncher externalToolLauncher;
        public CRRemoteConfigureMongoDBConnectionPage(IConfigureMongoDBPageView view, IWizardRunnerContext context, ExternalDesignerToolLauncher externalToolLauncher) : base(view, context) {
            this.externalToolLauncher = externalToolLauncher;
        }
        public override bool MoveNextEnabled { get { return CRRemoteDataSourceHelper.ValidateMongoDBDataSourceType(externalToolLauncher, ExceptionHandler); } }
    }
    class CRRemoteConfigureMongoDBQueriesPage<TModel> : ConfigureMongoDBQueriesPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteConfigureMongoDBQueriesPage(IConfigureMongoDBPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteMongoDBEditorsCustomizationService : IMongoDBEditorsCustomizationService {
        readonly IServiceProvider serviceProvider;
        public CRRemoteMongoDBEditorsCustomizationService(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
        }
        public void CustomizeEditor<TModel>(IWizardCustomization<TModel> customization) where TModel : IDataSourceModel {
            customization.RegisterInstance(serviceProvider.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher);
            customization.RegisterType<ConfigureMongoDBConnectionPage<TModel>, CRRemoteConfigureMongoDBConnectionPage<TModel>>();
            customization.RegisterType<ConfigureMongoDBQueriesPage<TModel>, CRRemoteConfigureMongoDBQueriesPage<TModel>>();
        }
    }
}
