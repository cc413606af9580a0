using System;
using DevExpress.DataAccess.UI.Wizard.Views;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Xpo.DB;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote.SQL {
    class CRConnectionPropertiesPageView : ConnectionPropertiesPageView {
    }
    class CRRemoteChooseConnectionPage<TModel> : ChooseConnectionPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseConnectionPage(IChooseConnectionPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseConnectionPageEx<TModel> : CRRemoteChooseConnectionPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseConnectionPageEx(IChooseConnectionPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteConnectionPropertiesPage<TModel> : ConnectionPropertiesPage<TModel> where TModel : IDataSourceModel {
        readonly ExternalDesignerToolLauncher externalToolLauncher;
        public CRRemoteConnectionPropertiesPage(IConnectionPropertiesPageView view, IWizardRunnerContext context, ExternalDesignerToolLauncher externalToolLauncher) : base(view, context) {
            this.externalToolLauncher = externalToolLauncher;
        }
        public override bool MoveNextEnabled { get { return !string.IsNullOrEmpty(View.ConnectionString); } }
        public override void Commit() {
            IRemoteDbConnectionsService service = externalToolLauncher?.ExternalDesignerToolWrapper;
            if(service == null)
                return;
            try {
                int id = service.CreateConnection(null, View.ConnectionString, AutoCreateOption.SchemaAlreadyExists);
                service.OpenConnection(id);
                service.CloseConnection(id);
            } catch(Exception e) {
                ExceptionHandler.HandleException(e);
            }
        }
    }
    class CRRemoteConnectionPropertiesPageEx<TModel> : CRRemoteConnectionPropertiesPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteConnectionPropertiesPageEx(IConnectionPropertiesPageView view, IWizardRunnerContext context, ExternalDesignerToolLauncher externalToolLauncher) : base(view, context, externalToolLauncher) { }
    }
}
