using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Data.Entity;
using DevExpress.Data.WizardFramework;
using DevExpress.DataAccess.UI.Wizard.Views;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Entity.ProjectModel;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote {
    class CRRemoteChooseXPObjectSourceEntityTypePage<TModel> : WizardPageBase<ICRRemoteChooseXPObjectSourceEntityTypePageView, TModel> where TModel : IDataSourceModel {
        readonly ISolutionTypesProvider solutionTypesProvider;
        public CRRemoteChooseXPObjectSourceEntityTypePage(ICRRemoteChooseXPObjectSourceEntityTypePageView view, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider, IConnectionStringsProvider connectionStringsProvider)
            : base(view) {
            this.solutionTypesProvider = solutionTypesProvider;
        }
        public override bool FinishEnabled { get { return View.EntityInfo != null; } }
        public override void Begin() {
            var types = solutionTypesProvider?.ActiveProjectTypes?.GetTypes(x => (x as IDXTypeInfoEx)?.IsXPObject ?? false) ?? Enumerable.Empty<IDXTypeInfo>();
            View.Initialize(types);
        }
        public override void Commit() {
            var model = Model as XPObjectSourceModel;
            if(model != null && View.EntityInfo != null)
                model.EntityType = View.EntityInfo.ResolveType();
        }
    }
    class CRRemoteChooseXPObjectSourceEntityTypePageView : WizardViewBase, ICRRemoteChooseXPObjectSourceEntityTypePageView {
        public IList<IDXTypeInfo> EntityTypes { get; } = new List<IDXTypeInfo>();
        public IDXTypeInfo EntityInfo { get; set; }
        public void Initialize(IEnumerable<IDXTypeInfo> entityTypes) {
            EntityTypes.Clear();
            foreach(var type in entityTypes)
                EntityTypes.Add(type);
            if(EntityInfo != null && !EntityTypes.Contains(EntityInfo))
                EntityInfo = null;
        }
    }
}
