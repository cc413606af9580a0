using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.DataAccess.UI.EntityFramework;
using DevExpress.DataAccess.UI.ObjectBinding;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.UI.XPObjectSource;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Entity.ProjectModel;
using DevExpress.XtraReports.Design.NetCore.Wizard.Remote;
using DevExpress.XtraReports.Design.VSCore;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Native {
    abstract class CRRemoteEditorsCustomizationBase {
        protected CRRemoteEditorsCustomizationBase(IServiceProvider serviceProvider) {
            ServiceProvider = serviceProvider;
        }
        protected IServiceProvider ServiceProvider { get; }
        protected void RegisterCommon<TModel>(IWizardCustomization<TModel> customization) {
            customization.RegisterInstance(ServiceProvider.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher);
            var solutionTypesProvider = ServiceProvider.GetService(typeof(ISolutionTypesProvider)) as ISolutionTypesProvider;
            if(solutionTypesProvider != null)
                customization.RegisterInstance(solutionTypesProvider);
        }
    }
    class CRRemoteEFEditorsCustomization : CRRemoteEditorsCustomizationBase, IEFEditorsCustomizationService {
        public CRRemoteEFEditorsCustomization(IServiceProvider serviceProvider) : base(serviceProvider) { }
        public void CustomizeEditor<TModel>(IWizardCustomization<TModel> customization) where TModel : IEFDataSourceModel {
            RegisterCommon(customization);
            customization.RegisterType<IEntityFrameworkModelHelper, CRRemoteEntityFrameworkModelHelper>();
            customization.Model.ModelHelper = customization.Resolve<IEntityFrameworkModelHelper>();
            customization.RegisterType<ChooseEFContextPage<TModel>, CRRemoteChooseEFContextPage<TModel>>();
            customization.RegisterType<ChooseEFConnectionStringPage<TModel>, CRRemoteConfigureEFConnectionPage<TModel>>();
            customization.RegisterType<ConfigureEFFiltersPage<TModel>, CRREmoteConfigureEFFiltersPage<TModel>>();
            customization.RegisterType<ConfigureEFStoredProceduresPage<TModel>, CRRemoteConfigureEFStoredProceduresPage<TModel>>();
        }
    }
    class CRRemoteObjectEditorsCustomizationService : CRRemoteEditorsCustomizationBase, IObjectEditorsCustomizationService {
        public CRRemoteObjectEditorsCustomizationService(IServiceProvider serviceProvider) : base(serviceProvider) { }
        public void CustomizeEditor<TModel>(IWizardCustomization<TModel> customization) where TModel : IDataSourceModel {
            RegisterCommon(customization);
            customization.RegisterType<ChooseObjectTypePage<TModel>, CRRemoteChooseObjectTypePage<TModel>>();
            customization.RegisterType<ChooseObjectMemberPage<TModel>, CRRemoteChooseObjectMemberPage<TModel>>();
            customization.RegisterType<ObjectMemberParametersPage<TModel>, CRRemoteObjectMemberParametersPage<TModel>>();
            customization.RegisterType<ChooseObjectBindingModePage<TModel>, CRRemoteChooseObjectBindingModePage<TModel>>();
            customization.RegisterType<ChooseObjectConstructorPage<TModel>, CRRemoteChooseObjectConstructorPage<TModel>>();
            customization.RegisterType<ObjectConstructorParametersPage<TModel>, CRRemoteObjectConstructorParametersPage<TModel>>();
        }
    }
    class CRRemoteXPObjectSourceEditorsCustomizationService : CRRemoteEditorsCustomizationBase, IXPObjectSourceEditorsCustomizationService {
        public CRRemoteXPObjectSourceEditorsCustomizationService(IServiceProvider serviceProvider) : base(serviceProvider) { }
        public void CustomizeEditor<TModel>(IWizardCustomization<TModel> customization) where TModel : IDataSourceModel {
            RegisterCommon(customization);
            customization.RegisterType<CRRemoteChooseXPObjectSourceEntityTypePage<TModel>, CRRemoteChooseXPObjectSourceEntityTypePage<TModel>>();
            customization.RegisterType<ICRRemoteChooseXPObjectSourceEntityTypePageView, CRRemoteChooseXPObjectSourceEntityTypePageView>();
        }
    }
    class CRRemoteObjectTypeInfoProvider : IObjectTypeInfoProvider {
        readonly IServiceProvider serviceProvider;
        public CRRemoteObjectTypeInfoProvider(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
        }
        public IEnumerable<IDXTypeInfo> GetTypes() {
            var provider = serviceProvider.GetService(typeof(ISolutionTypesProvider)) as ISolutionTypesProvider;
            return provider?.ActiveProjectTypes?.GetTypes(x => !((x as IDXTypeInfoEx)?.IsInterface ?? false)) ?? Enumerable.Empty<IDXTypeInfo>();
        }
    }
}
