using System;
using DevExpress.DataAccess.UI.Sql;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.XtraReports.Design.VSCore;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote.SQL {
    class CRRemoteSqlEditorsCustomizationService : ISqlEditorsCustomizationService {
        readonly IServiceProvider serviceProvider;
        public CRRemoteSqlEditorsCustomizationService(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
        }
        public void CustomizeEditor<TModel>(IWizardCustomization<TModel> customization) where TModel : IDataSourceModel {
            customization.RegisterInstance(serviceProvider.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher);
            customization.RegisterType<ChooseConnectionPage<TModel>, CRRemoteChooseConnectionPage<TModel>>();
            customization.RegisterType<ConnectionPropertiesPage<TModel>, CRRemoteConnectionPropertiesPage<TModel>>();
            customization.RegisterPageView<IConnectionPropertiesPageView, CRConnectionPropertiesPageView>();
        }
    }
}
