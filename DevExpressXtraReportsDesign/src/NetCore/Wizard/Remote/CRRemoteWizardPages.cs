using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.DataAccess.UI.Wizard.Views;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Entity.ProjectModel;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.Wizard;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Presenters;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote {
    static class CRRemoteTypesFilter {
        internal static IEnumerable<IDXTypeInfo> GetTypes(ISolutionTypesProvider provider, Func<IDXTypeInfoEx, bool> filter) {
            return provider?.ActiveProjectTypes?.GetTypes(x => x is IDXTypeInfoEx ex && filter(ex)) ?? Enumerable.Empty<IDXTypeInfo>();
        }
    }
    class CRRemoteEntityFrameworkModelHelper : IEntityFrameworkModelHelper {
        readonly ExternalDesignerToolLauncher launcher;
        public CRRemoteEntityFrameworkModelHelper(ExternalDesignerToolLauncher launcher) {
            this.launcher = launcher;
        }
        public bool CanOpenConnection(DevExpress.DataAccess.EntityFramework.EFConnectionParameters parameters) {
            var service = launcher?.ExternalDesignerToolWrapper?.GetDataSourceWizardService();
            return service != null && parameters != null && service.OpenEFConnection(new EFConnectionParametersInfo {
                ConnectionString = parameters.ConnectionString, ConnectionStringName = parameters.ConnectionStringName, SourceTypeName = parameters.Source?.AssemblyQualifiedName
            });
        }
        public string[] GetStoredProcedureNames(string contextTypeName) {
            var service = launcher?.ExternalDesignerToolWrapper?.GetDataSourceWizardService();
            if(service == null || string.IsNullOrEmpty(contextTypeName))
                return new string[0];
            return (service.GetEFStoredProcedures(contextTypeName) ?? new RemoteMethodInfo[0]).Select(x => x.Name).ToArray();
        }
    }
    class CRRemoteChooseDataSourceTypePage<TModel> : ChooseDataSourceTypePage<TModel> where TModel : IDataSourceModel {
        readonly ExternalDesignerToolLauncher externalToolLauncher;
        public CRRemoteChooseDataSourceTypePage(IChooseDataSourceTypePageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, IJsonConnectionStorageService jsonConnectionStorageService, ExternalDesignerToolLauncher externalToolLauncher)
            : base(view, context, connectionStorageService, solutionTypesProvider, options, jsonConnectionStorageService) {
            this.externalToolLauncher = externalToolLauncher;
        }
        protected override bool ValidateDataSourceType(DataSourceType dataSourceType) {
            return dataSourceType == DataSourceType.MongoDB ? CRRemoteDataSourceHelper.ValidateMongoDBDataSourceType(externalToolLauncher, ExceptionHandler) : base.ValidateDataSourceType(dataSourceType);
        }
        public override Type GetNextPageType() {
            return View.DataSourceType == DataSourceType.XPObject ? typeof(CRRemoteChooseXPObjectSourceEntityTypePage<TModel>) : base.GetNextPageType();
        }
    }
    class CRRemoteChooseDataSourceTypePageEx<TModel> : ChooseDataSourceTypePageEx<TModel> where TModel : XtraReportModel {
        readonly ExternalDesignerToolLauncher externalToolLauncher;
        public CRRemoteChooseDataSourceTypePageEx(IChooseDataSourceTypePageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, DataSourceTypes dataSourceTypes, IJsonConnectionStorageService jsonConnectionStorageService, ExternalDesignerToolLauncher externalToolLauncher)
            : base(view, context, connectionStorageService, solutionTypesProvider, options, dataSourceTypes, jsonConnectionStorageService) {
            this.externalToolLauncher = externalToolLauncher;
        }
        protected override bool ValidateDataSourceType(DataSourceType dataSourceType) {
            return dataSourceType == DataSourceType.MongoDB ? CRRemoteDataSourceHelper.ValidateMongoDBDataSourceType(externalToolLauncher, ExceptionHandler) : base.ValidateDataSourceType(dataSourceType);
        }
        public override Type GetNextPageType() {
            return View.DataSourceType == DataSourceType.XPObject ? typeof(CRRemoteChooseXPObjectSourceEntityTypePage<TModel>) : base.GetNextPageType();
        }
    }
    class CRRemoteChooseEFContextPage<TModel> : ChooseEFContextPage<TModel> where TModel : IEFDataSourceModel {
        readonly ISolutionTypesProvider solutionTypesProvider;
        public CRRemoteChooseEFContextPage(IChooseEFContextPageView view, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider) : base(view, context) {
            this.solutionTypesProvider = solutionTypesProvider;
        }
        public override void Begin() {
            View.Initialize(CRRemoteTypesFilter.GetTypes(solutionTypesProvider, x => x.IsEFContext));
        }
    }
    class CRRemoteConfigureEFConnectionPage<TModel> : ChooseEFConnectionStringPage<TModel> where TModel : IEFDataSourceModel {
        public CRRemoteConfigureEFConnectionPage(IChooseEFConnectionStringPageView view, IWizardRunnerContext context) : base(view, context) { }
        public override bool MoveNextEnabled { get { return !string.IsNullOrEmpty(View.ConnectionString); } }
    }
    class CRRemoteConfigureEFConnectionPageEx<TModel> : CRRemoteConfigureEFConnectionPage<TModel> where TModel : IEFDataSourceModel {
        public CRRemoteConfigureEFConnectionPageEx(IChooseEFConnectionStringPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRREmoteConfigureEFFiltersPage<TModel> : ConfigureEFFiltersPage<TModel> where TModel : IEFDataSourceModel {
        public CRREmoteConfigureEFFiltersPage(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRREmoteConfigureEFFiltersPageEx<TModel> : CRREmoteConfigureEFFiltersPage<TModel> where TModel : IEFDataSourceModel {
        public CRREmoteConfigureEFFiltersPageEx(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteConfigureEFStoredProceduresPage<TModel> : ConfigureEFStoredProceduresPage<TModel> where TModel : IEFDataSourceModel {
        public CRRemoteConfigureEFStoredProceduresPage(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { }
        public override void Begin() {
            View.Initialize(Model.ModelHelper?.GetStoredProcedureNames(Model.DataMember) ?? new string[0]);
        }
    }
    class CRRemoteConfigureEFStoredProceduresPageEx<TModel> : CRRemoteConfigureEFStoredProceduresPage<TModel> where TModel : IEFDataSourceModel {
        public CRRemoteConfigureEFStoredProceduresPageEx(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectTypePage<TModel> : ChooseObjectTypePage<TModel> where TModel : IDataSourceModel {
        readonly ISolutionTypesProvider solutionTypesProvider;
        public CRRemoteChooseObjectTypePage(IChooseObjectTypePageView view, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider) : base(view, context) {
            this.solutionTypesProvider = solutionTypesProvider;
        }
        public override void Begin() {
            View.Initialize(CRRemoteTypesFilter.GetTypes(solutionTypesProvider, x => x.IsVisible && !x.IsInterface && !x.IsEnum && !x.IsGenericTypeDefinition));
        }
    }
    class CRRemoteChooseObjectTypePageEx<TModel> : CRRemoteChooseObjectTypePage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectTypePageEx(IChooseObjectTypePageView view, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider) : base(view, context, solutionTypesProvider) { }
    }
    class CRRemoteChooseObjectMemberPage<TModel> : ChooseObjectMemberPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectMemberPage(IChooseObjectMemberPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectMemberPageEx<TModel> : CRRemoteChooseObjectMemberPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectMemberPageEx(IChooseObjectMemberPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteObjectMemberParametersPage<TModel> : ObjectMemberParametersPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteObjectMemberParametersPage(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteObjectMemberParametersPageEx<TModel> : CRRemoteObjectMemberParametersPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteObjectMemberParametersPageEx(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectBindingModePage<TModel> : ChooseObjectBindingModePage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectBindingModePage(IChooseObjectBindingModePageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectBindingModePageEx<TModel> : CRRemoteChooseObjectBindingModePage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectBindingModePageEx(IChooseObjectBindingModePageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectConstructorPage<TModel> : ChooseObjectConstructorPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectConstructorPage(IChooseObjectConstructorPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteChooseObjectConstructorPageEx<TModel> : CRRemoteChooseObjectConstructorPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteChooseObjectConstructorPageEx(IChooseObjectConstructorPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteObjectConstructorParametersPage<TModel> : ObjectConstructorParametersPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteObjectConstructorParametersPage(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteObjectConstructorParametersPageEx<TModel> : CRRemoteObjectConstructorParametersPage<TModel> where TModel : IDataSourceModel {
        public CRRemoteObjectConstructorParametersPageEx(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { }
    }
    class CRRemoteInheritedReportPage<TModel> : InheritedReportPage<TModel> where TModel : VSXtraReportModel {
        readonly Project project;
        public CRRemoteInheritedReportPage(IInheritedReportPageView view, Project project, IServiceProvider serviceProvider) : base(view, project, serviceProvider) {
            this.project = project;
        }
        protected override IList<TypeInfo> CreateTypeInfos() {
            var service = (ServiceProvider?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher)?.ExternalDesignerToolWrapper;
            if(service == null || project == null)
                return base.CreateTypeInfos();
            var typeNames = Helpers.TypeHelper.CollectTypeNamesWithAssemblyName(project).ToArray();
            return (service.GetReportTypeInfos(typeNames) ?? new DesignerTypeInfo[0])
                .Select(x => new TypeInfo(x.FullName) { AssemblyName = x.AssemblyInfo?.AssemblyFullName })
                .ToList();
        }
    }
    class CRRemoteInheritedReportPageView : WizardViewBase, IInheritedReportPageView {
        TypeInfo selectedItem;
        public event EventHandler SelectedItemChanged;
        public IList<TypeInfo> Items { get; } = new List<TypeInfo>();
        public TypeInfo SelectedItem {
            get { return selectedItem; }
            set {
                selectedItem = value;
                SelectedItemChanged?.Invoke(this, EventArgs.Empty);
            }
        }
        public IServiceProvider ServiceProvider { get; set; }
        public bool CanSelectAssembly { get; set; }
        public void AddItems(IList<TypeInfo> typeInfos) {
            foreach(var item in typeInfos)
                Items.Add(item);
        }
    }
}
