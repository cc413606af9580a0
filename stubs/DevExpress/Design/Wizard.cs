// Stand-in for the DevExpress data source and report wizard framework (Data.WizardFramework, DataAccess.Wizard/UI/Design, XtraReports.Wizards): plain models, pages and clients that keep state.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data.Entity;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Entity.ProjectModel;
using DevExpress.Utils.IoC;

namespace DevExpress.Data.WizardFramework {
    public interface IWizardPage<TModel> {
        TModel Model { get; set; }
        bool MoveNextEnabled { get; }
        bool FinishEnabled { get; }
        void Begin();
        void Commit();
        Type GetNextPageType();
        event EventHandler Changed;
    }
    public abstract class WizardPageBase<TView, TModel> : IWizardPage<TModel> {
        protected WizardPageBase(TView view) { View = view; }
        public TView View { get; }
        public TModel Model { get; set; }
        public virtual bool MoveNextEnabled => true;
        public virtual bool FinishEnabled => false;
        public virtual void Begin() { }
        public virtual void Commit() { }
        public virtual Type GetNextPageType() => null;
        public event EventHandler Changed;
        protected void RaiseChanged() => Changed?.Invoke(this, EventArgs.Empty);
    }
}
namespace DevExpress.DataAccess.Wizard {
    public enum OperationMode { Both, DataOnly, SchemaOnly }
    [Flags] public enum SqlWizardOptions { None = 0, AllowSetCustomSql = 1, AllowSetParameters = 2, AllowTablesRelations = 4 }
    [Flags] public enum EFWizardOptions { None = 0, AllowSelectStoredProcedures = 1 }
    public enum SensitiveInfoSavingBehavior { Prompt, Always, Never, XmlAndConfigFile }
    public enum MongoDBSensitiveInfoSavingBehavior { Prompt, Always, Never, XmlAndConfigFile, MongoDBSensitiveInfoRemoving }
    public class SqlWizardSettings {
        public bool MultiQueryWizard { get; set; }
        public bool EnableCustomSql { get; set; }
        public SensitiveInfoSavingBehavior DatabaseCredentialsSavingBehavior { get; set; }
    }
    public class MongoDBWizardSettings { public MongoDBSensitiveInfoSavingBehavior MongoDBCredentialsSavingBehavior { get; set; } }
    public class DataSourceWizardSettings {
        public SqlWizardSettings SqlWizardSettings { get; set; } = new SqlWizardSettings();
        public MongoDBWizardSettings MongoDBWizardSettings { get; set; } = new MongoDBWizardSettings();
    }
}
namespace DevExpress.DataAccess.Wizard.Model {
    public enum DataSourceType { NoData = 0, Xpo, Entity, Object, Excel, Federation, Json, XPObject, MongoDB }
    public interface IDataSourceModel : ICloneable {
        DataSourceType DataSourceType { get; set; }
        string DataMember { get; set; }
    }
    public interface IEFDataSourceModel : IDataSourceModel { IEntityFrameworkModelHelper ModelHelper { get; set; } }
    public class DataSourceModel : IEFDataSourceModel {
        public DataSourceModel() { }
        public DataSourceModel(DataSourceModel other) { DataSourceType = other.DataSourceType; DataMember = other.DataMember; ModelHelper = other.ModelHelper; }
        public DataSourceType DataSourceType { get; set; }
        public string DataMember { get; set; }
        public IEntityFrameworkModelHelper ModelHelper { get; set; }
        public virtual object Clone() => new DataSourceModel(this);
    }
    public class XPObjectSourceModel : DataSourceModel {
        public XPObjectSourceModel() { }
        public XPObjectSourceModel(XPObjectSourceModel other) : base(other) { EntityType = other.EntityType; }
        public Type EntityType { get; set; }
        public override object Clone() => new XPObjectSourceModel(this);
    }
}
namespace DevExpress.DataAccess.Wizard.Services {
    using DevExpress.DataAccess.MongoDB;
    using DevExpress.DataAccess.Native;
    using DevExpress.DataAccess.Sql;
    public interface IConnectionStorageService {
        bool CanSaveConnection { get; }
        bool Contains(string connectionName);
        IEnumerable<SqlDataConnection> GetConnections();
        void SaveConnection(string connectionName, IDataConnection connection, bool saveCredentials);
    }
    public interface IMongoDBConnectionStorageService {
        bool CanSaveConnection { get; }
        bool ContainsConnection(string connectionName);
        IEnumerable<MongoDBDataConnection> GetConnections();
        void SaveConnection(string connectionName, MongoDBDataConnection dataConnection, bool saveCredentials);
    }
    public interface IJsonConnectionStorageService {
        bool CanSaveConnection { get; }
        bool Contains(string connectionName);
        IEnumerable<DataAccess.Json.JsonDataConnection> GetConnections();
        void SaveConnection(string connectionName, DataAccess.Json.JsonDataConnection connection, bool saveCredentials);
    }
    public interface IParameterService { bool CanCreateParameters { get; } }
    public interface IDataSourceNameCreationService { string CreateName(); }
    public interface IDataDirectoryPatchingService { string PatchConnectionString(string connectionString); }
    public interface ICustomQueryValidator { }
    public interface IConnectionProviderService { }
    public interface IExceptionHandler { void HandleException(Exception exception); }
    public interface IWizardRunnerContext { LookAndFeel.UserLookAndFeel LookAndFeel { get; } IWin32Window Owner { get; } void ShowMessage(string message); }
    public interface IEntityFrameworkModelHelper { bool CanOpenConnection(DataAccess.EntityFramework.EFConnectionParameters parameters); string[] GetStoredProcedureNames(string contextTypeName); }
    public interface ISqlWizardSettingsProvider { SqlWizardSettings SqlWizardSettings { get; } }
    public interface IMongoDBWizardSettingsProvider { MongoDBWizardSettings MongoDBWizardSettings { get; } }
    public class SqlWizardSettingsProvider : ISqlWizardSettingsProvider { readonly Func<SqlWizardSettings> get; public SqlWizardSettingsProvider(Func<SqlWizardSettings> get) { this.get = get; } public SqlWizardSettings SqlWizardSettings => get(); }
    public class MongoDBWizardSettingsProvider : IMongoDBWizardSettingsProvider { readonly Func<MongoDBWizardSettings> get; public MongoDBWizardSettingsProvider(Func<MongoDBWizardSettings> get) { this.get = get; } public MongoDBWizardSettings MongoDBWizardSettings => get(); }
    public class DataSourceTypes : List<DataSourceType> {
        public DataSourceTypes() { }
        public DataSourceTypes(IEnumerable<DataSourceType> types) : base(types) { }
    }
    public class ContextExceptionHandler : IExceptionHandler {
        readonly IWizardRunnerContext context;
        public ContextExceptionHandler(IWizardRunnerContext context) { this.context = context; }
        public Exception LastException { get; private set; }
        public void HandleException(Exception exception) { LastException = exception; context?.ShowMessage(exception.Message); }
    }
}
namespace DevExpress.DataAccess.Wizard.Native {
    using DevExpress.DataAccess.Native;
    using DevExpress.DataAccess.Sql;
    public class ConnectionStorageService : IConnectionStorageService {
        readonly Dictionary<string, SqlDataConnection> connections = new Dictionary<string, SqlDataConnection>(StringComparer.OrdinalIgnoreCase);
        public bool CanSaveConnection => true;
        public bool Contains(string connectionName) => connections.ContainsKey(connectionName);
        public IEnumerable<SqlDataConnection> GetConnections() => connections.Values;
        public void SaveConnection(string connectionName, IDataConnection connection, bool saveCredentials) {
            connections[connectionName] = connection as SqlDataConnection ?? new SqlDataConnection(null, connectionName, new ConnectionParameters.CustomStringConnectionParameters(connection.CreateConnectionString(!saveCredentials)));
            connection.Name = connectionName;
        }
    }
}
namespace DevExpress.DataAccess.Wizard.Utility { class __Ns { } }
namespace DevExpress.DataAccess.Wizard.Views {
    public interface IWizardPageView { }
    public interface IChooseDataSourceTypePageView : IWizardPageView { DataSourceType DataSourceType { get; } }
    public interface IChooseDataProviderPageView : IWizardPageView { DataSourceType DataSourceType { get; } }
    public interface IConnectionPropertiesPageView : IWizardPageView { string ConnectionString { get; set; } }
    public interface IChooseConnectionPageView : IWizardPageView { string ConnectionName { get; } }
    public interface IChooseObjectTypePageView : IWizardPageView { void Initialize(IEnumerable<IDXTypeInfo> types); }
    public interface IChooseObjectMemberPageView : IWizardPageView { }
    public interface IChooseObjectConstructorPageView : IWizardPageView { }
    public interface IChooseObjectBindingModePageView : IWizardPageView { }
    public interface IObjectParametersPageView : IWizardPageView { }
    public interface IChooseEFContextPageView : IWizardPageView { void Initialize(IEnumerable<IDXTypeInfo> contexts); }
    public interface IChooseEFConnectionStringPageView : IWizardPageView { string ConnectionString { get; } }
    public interface IConfigureEFPageView : IWizardPageView { void Initialize(IEnumerable<string> items); }
    public interface IChooseObjectAssemblyPageView : IWizardPageView { }
    public interface IConfigureMongoDBPageView : IWizardPageView { }
    public interface IChooseJsonSchemaPageView : IWizardPageView { }
    public interface IChooseMongoDBSchemaPageView : IWizardPageView { }
}
namespace DevExpress.DataAccess.Wizard.Presenters {
    using DevExpress.Data.WizardFramework;
    public abstract class DataSourceWizardPageBase<TView, TModel> : WizardPageBase<TView, TModel> where TModel : IDataSourceModel {
        protected DataSourceWizardPageBase(TView view, IWizardRunnerContext context) : base(view) { Context = context; ExceptionHandler = new ContextExceptionHandler(context); }
        protected IWizardRunnerContext Context { get; }
        protected IExceptionHandler ExceptionHandler { get; }
    }
    public class ChooseDataSourceTypePage<TModel> : DataSourceWizardPageBase<IChooseDataSourceTypePageView, TModel> where TModel : IDataSourceModel {
        public ChooseDataSourceTypePage(IChooseDataSourceTypePageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, IJsonConnectionStorageService jsonConnectionStorageService) : base(view, context) {
            ConnectionStorageService = connectionStorageService; SolutionTypesProvider = solutionTypesProvider; Options = options; JsonConnectionStorageService = jsonConnectionStorageService;
        }
        protected IConnectionStorageService ConnectionStorageService { get; }
        protected ISolutionTypesProvider SolutionTypesProvider { get; }
        protected SqlWizardOptions Options { get; }
        protected IJsonConnectionStorageService JsonConnectionStorageService { get; }
        protected virtual bool ValidateDataSourceType(DataSourceType dataSourceType) => dataSourceType != DataSourceType.MongoDB;
        public override bool MoveNextEnabled => ValidateDataSourceType(View.DataSourceType);
        public override void Commit() => Model.DataSourceType = View.DataSourceType;
    }
    public class ChooseDataProviderPage<TModel> : DataSourceWizardPageBase<IChooseDataProviderPageView, TModel> where TModel : IDataSourceModel {
        public ChooseDataProviderPage(IChooseDataProviderPageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, IJsonConnectionStorageService jsonConnectionStorageService) : base(view, context) {
            ConnectionStorageService = connectionStorageService; SolutionTypesProvider = solutionTypesProvider; Options = options; JsonConnectionStorageService = jsonConnectionStorageService;
        }
        protected IConnectionStorageService ConnectionStorageService { get; }
        protected ISolutionTypesProvider SolutionTypesProvider { get; }
        protected SqlWizardOptions Options { get; }
        protected IJsonConnectionStorageService JsonConnectionStorageService { get; }
        protected virtual bool ValidateDataSourceType(DataSourceType dataSourceType) => dataSourceType != DataSourceType.MongoDB;
        public override bool MoveNextEnabled => ValidateDataSourceType(View.DataSourceType);
        public override void Commit() => Model.DataSourceType = View.DataSourceType;
    }
    public class SimpleDataSourcePage<TView, TModel> : DataSourceWizardPageBase<TView, TModel> where TModel : IDataSourceModel {
        public SimpleDataSourcePage(TView view, IWizardRunnerContext context) : base(view, context) { }
    }
    public class ChooseConnectionPage<TModel> : SimpleDataSourcePage<IChooseConnectionPageView, TModel> where TModel : IDataSourceModel { public ChooseConnectionPage(IChooseConnectionPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ConnectionPropertiesPage<TModel> : SimpleDataSourcePage<IConnectionPropertiesPageView, TModel> where TModel : IDataSourceModel { public ConnectionPropertiesPage(IConnectionPropertiesPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseObjectTypePage<TModel> : SimpleDataSourcePage<IChooseObjectTypePageView, TModel> where TModel : IDataSourceModel { public ChooseObjectTypePage(IChooseObjectTypePageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseObjectMemberPage<TModel> : SimpleDataSourcePage<IChooseObjectMemberPageView, TModel> where TModel : IDataSourceModel { public ChooseObjectMemberPage(IChooseObjectMemberPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ObjectMemberParametersPage<TModel> : SimpleDataSourcePage<IObjectParametersPageView, TModel> where TModel : IDataSourceModel { public ObjectMemberParametersPage(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseObjectBindingModePage<TModel> : SimpleDataSourcePage<IChooseObjectBindingModePageView, TModel> where TModel : IDataSourceModel { public ChooseObjectBindingModePage(IChooseObjectBindingModePageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseObjectConstructorPage<TModel> : SimpleDataSourcePage<IChooseObjectConstructorPageView, TModel> where TModel : IDataSourceModel { public ChooseObjectConstructorPage(IChooseObjectConstructorPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ObjectConstructorParametersPage<TModel> : SimpleDataSourcePage<IObjectParametersPageView, TModel> where TModel : IDataSourceModel { public ObjectConstructorParametersPage(IObjectParametersPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseObjectAssemblyPage<TModel> : SimpleDataSourcePage<IChooseObjectAssemblyPageView, TModel> where TModel : IDataSourceModel { public ChooseObjectAssemblyPage(IChooseObjectAssemblyPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseEFContextPage<TModel> : SimpleDataSourcePage<IChooseEFContextPageView, TModel> where TModel : IEFDataSourceModel { public ChooseEFContextPage(IChooseEFContextPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseEFConnectionStringPage<TModel> : SimpleDataSourcePage<IChooseEFConnectionStringPageView, TModel> where TModel : IEFDataSourceModel { public ChooseEFConnectionStringPage(IChooseEFConnectionStringPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ConfigureEFFiltersPage<TModel> : SimpleDataSourcePage<IConfigureEFPageView, TModel> where TModel : IEFDataSourceModel { public ConfigureEFFiltersPage(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ConfigureEFStoredProceduresPage<TModel> : SimpleDataSourcePage<IConfigureEFPageView, TModel> where TModel : IEFDataSourceModel { public ConfigureEFStoredProceduresPage(IConfigureEFPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ConfigureMongoDBConnectionPage<TModel> : SimpleDataSourcePage<IConfigureMongoDBPageView, TModel> where TModel : IDataSourceModel { public ConfigureMongoDBConnectionPage(IConfigureMongoDBPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ConfigureMongoDBQueriesPage<TModel> : SimpleDataSourcePage<IConfigureMongoDBPageView, TModel> where TModel : IDataSourceModel { public ConfigureMongoDBQueriesPage(IConfigureMongoDBPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseJsonSchemaPage<TModel> : SimpleDataSourcePage<IChooseJsonSchemaPageView, TModel> where TModel : IDataSourceModel { public ChooseJsonSchemaPage(IChooseJsonSchemaPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class ChooseMongoDBSchemaPage<TModel> : SimpleDataSourcePage<IChooseMongoDBSchemaPageView, TModel> where TModel : IDataSourceModel { public ChooseMongoDBSchemaPage(IChooseMongoDBSchemaPageView view, IWizardRunnerContext context) : base(view, context) { } }
}
namespace DevExpress.DataAccess.UI { class __Ns { } }
namespace DevExpress.DataAccess.UI.Wizard {
    using DevExpress.DataAccess.UI.Wizard.Views;
    public interface IWizardCustomization<TModel> {
        TModel Model { get; }
        void RegisterType<TService, TImplementation>() where TImplementation : TService;
        void RegisterInstance<TService>(TService instance);
        void RegisterPageView<TViewType, TViewInstance>() where TViewInstance : WizardViewBase, TViewType;
        TService Resolve<TService>();
        object Resolve(Type type);
    }
    public class WizardCustomization<TModel> : IWizardCustomization<TModel> {
        public WizardCustomization(TModel model, IntegrityContainer container) { Model = model; Container = container; }
        public TModel Model { get; }
        public IntegrityContainer Container { get; }
        public void RegisterType<TService, TImplementation>() where TImplementation : TService => Container.RegisterType<TService, TImplementation>();
        public void RegisterInstance<TService>(TService instance) => Container.RegisterInstance(instance);
        public void RegisterPageView<TViewType, TViewInstance>() where TViewInstance : WizardViewBase, TViewType => Container.RegisterType<TViewType, TViewInstance>();
        public TService Resolve<TService>() => (TService)Container.Resolve(typeof(TService));
        public object Resolve(Type type) => Container.Resolve(type);
    }
    public class WizardRunnerContext : IWizardRunnerContext {
        public WizardRunnerContext(LookAndFeel.UserLookAndFeel lookAndFeel, IWin32Window owner) { LookAndFeel = lookAndFeel; Owner = owner; }
        public LookAndFeel.UserLookAndFeel LookAndFeel { get; }
        public IWin32Window Owner { get; }
        public void ShowMessage(string message) => MessageBox.Show(Owner, message);
    }
    public interface IDataSourceWizardClient<TModel> { void RegisterDependencies(IntegrityContainer container); }
    public class DataSourceWizardRunnerBase<TModel> : IDisposable where TModel : IDataSourceModel {
        public DataSourceWizardRunnerBase(Type startPageType, IWizardRunnerContext context) { StartPageType = startPageType; Context = context; }
        public Type StartPageType { get; }
        public IWizardRunnerContext Context { get; }
        public string WizardTitle { get; set; }
        public TModel WizardModel { get; private set; }
        public IntegrityContainer Container { get; private set; }
        public bool Run(IDataSourceWizardClient<TModel> client, TModel model, Action<IWizardCustomization<TModel>> customize) {
            Container = new IntegrityContainer();
            Container.RegisterInstance(Context);
            client?.RegisterDependencies(Container);
            customize?.Invoke(new WizardCustomization<TModel>(model, Container));
            WizardModel = model;
            return Container.GetRegisteredType(StartPageType) != null;
        }
        public void Dispose() { }
    }
}
namespace DevExpress.DataAccess.UI.Wizard.Views {
    public class WizardViewBase : XtraEditors.XtraUserControl, IWizardPageView { }
    public class ChooseObjectTypePageView : WizardViewBase, IChooseObjectTypePageView {
        protected XtraLayout.LayoutControlItem layoutItemTreeList = new XtraLayout.LayoutControlItem();
        public IList<IDXTypeInfo> Types { get; } = new List<IDXTypeInfo>();
        public void Initialize(IEnumerable<IDXTypeInfo> types) { Types.Clear(); foreach(var t in types) Types.Add(t); }
    }
    public class ChooseEFContextPageView : WizardViewBase, IChooseEFContextPageView {
        protected XtraLayout.LayoutControlItem layoutItemContextsList = new XtraLayout.LayoutControlItem();
        public IList<IDXTypeInfo> Contexts { get; } = new List<IDXTypeInfo>();
        public void Initialize(IEnumerable<IDXTypeInfo> contexts) { Contexts.Clear(); foreach(var t in contexts) Contexts.Add(t); }
    }
    public class ChooseObjectAssemblyPageView : WizardViewBase, IChooseObjectAssemblyPageView {
        protected XtraLayout.LayoutControlItem layoutItemGridControl = new XtraLayout.LayoutControlItem();
    }
    public class ConnectionPropertiesPageView : WizardViewBase, IConnectionPropertiesPageView { public string ConnectionString { get; set; } }
}
namespace DevExpress.DataAccess.UI.Wizard.Services {
    public interface IRepositoryItemsProvider { }
    public class DefaultRepositoryItemsProvider : IRepositoryItemsProvider { public static readonly DefaultRepositoryItemsProvider Instance = new DefaultRepositoryItemsProvider(); }
}
namespace DevExpress.DataAccess.UI.Wizard.Clients {
    using DevExpress.DataAccess.UI.Wizard;
    public class XPObjectSourceWizardClientUI<TModel> : IDataSourceWizardClient<TModel> {
        public XPObjectSourceWizardClientUI(IConnectionStorageService connectionStorageService, IConnectionStringsProvider connectionStringsProvider, ISolutionTypesProvider solutionTypesProvider, IParameterService parameterService) {
            ConnectionStorageService = connectionStorageService; ConnectionStringsProvider = connectionStringsProvider; SolutionTypesProvider = solutionTypesProvider; ParameterService = parameterService;
        }
        public IConnectionStorageService ConnectionStorageService { get; }
        public IConnectionStringsProvider ConnectionStringsProvider { get; }
        public ISolutionTypesProvider SolutionTypesProvider { get; }
        public IParameterService ParameterService { get; }
        public void RegisterDependencies(IntegrityContainer container) {
            if(ConnectionStringsProvider != null) container.RegisterInstance(ConnectionStringsProvider);
            if(SolutionTypesProvider != null) container.RegisterInstance(SolutionTypesProvider);
        }
    }
}
namespace DevExpress.DataAccess.UI.Localization {
    public enum DataAccessUIStringId { XPObjectSourceDesignerTitle, XPObjectSourceDesignerPopulateProperties_MessageNoEntity, XPObjectSourceDesignerPopulateProperties_MessageWarning }
    public static class DataAccessUILocalizer {
        static readonly Dictionary<DataAccessUIStringId, string> strings = new Dictionary<DataAccessUIStringId, string> {
            { DataAccessUIStringId.XPObjectSourceDesignerTitle, "Data Source Wizard" },
            { DataAccessUIStringId.XPObjectSourceDesignerPopulateProperties_MessageNoEntity, "Specify the entity type first." },
            { DataAccessUIStringId.XPObjectSourceDesignerPopulateProperties_MessageWarning, "The existing properties will be replaced. Continue?" },
        };
        public static string GetString(DataAccessUIStringId id) => strings.TryGetValue(id, out var s) ? s : id.ToString();
        public static string GetString(this DataAccessUIStringId id, bool unused = false) => GetString(id);
    }
}
namespace DevExpress.DataAccess.UI.Native { class __Ns { } }
namespace DevExpress.DataAccess.UI.Native.DataFederation {
    public class DesignFederatedDataSourceProvider { public DesignFederatedDataSourceProvider(IDesignerHost host) { Host = host; } public IDesignerHost Host { get; } }
}
namespace DevExpress.DataAccess.UI.Native.EntityFramework { public interface IEFWizardOptionsProvider { EFWizardOptions EFWizardOptions { get; } } }
namespace DevExpress.DataAccess.UI.Native.Wizard.Configuration { class __Ns { } }
namespace DevExpress.DataAccess.UI.Design {
    public class XRObjectDataSourceDesigner : ComponentDesigner {
        protected virtual ISolutionTypesProvider CreateSolutionTypesProvider() => GetService(typeof(ISolutionTypesProvider)) as ISolutionTypesProvider;
        public ISolutionTypesProvider SolutionTypesProvider => CreateSolutionTypesProvider();
    }
}
namespace DevExpress.DataAccess.UI.Sql { public interface ISqlEditorsCustomizationService { void CustomizeEditor<TModel>(UI.Wizard.IWizardCustomization<TModel> customization) where TModel : IDataSourceModel; } }
namespace DevExpress.DataAccess.UI.EntityFramework { public interface IEFEditorsCustomizationService { void CustomizeEditor<TModel>(UI.Wizard.IWizardCustomization<TModel> customization) where TModel : IEFDataSourceModel; } }
namespace DevExpress.DataAccess.UI.ObjectBinding {
    public interface IObjectEditorsCustomizationService { void CustomizeEditor<TModel>(UI.Wizard.IWizardCustomization<TModel> customization) where TModel : IDataSourceModel; }
    public interface IObjectTypeInfoProvider { IEnumerable<IDXTypeInfo> GetTypes(); }
}
namespace DevExpress.DataAccess.UI.XPObjectSource { public interface IXPObjectSourceEditorsCustomizationService { void CustomizeEditor<TModel>(UI.Wizard.IWizardCustomization<TModel> customization) where TModel : IDataSourceModel; } }
namespace DevExpress.DataAccess.UI.MongoDB { public interface IMongoDBEditorsCustomizationService { void CustomizeEditor<TModel>(UI.Wizard.IWizardCustomization<TModel> customization) where TModel : IDataSourceModel; } }
namespace DevExpress.DataAccess.Json {
    public class JsonDataConnection { public JsonDataConnection(string name) { Name = name; } public string Name { get; set; } public bool StoreConnectionNameOnly { get; set; } public Uri Uri { get; set; } }
}
namespace DevExpress.DataAccess.Design {
    using DevExpress.Data.WizardFramework;
    using DevExpress.DataAccess.Native;
    using DevExpress.DataAccess.Sql;
    using DevExpress.DataAccess.Wizard.Presenters;
    public interface IVSDataSourceModel { }
    public static class VSDataSourceHelper {
        static bool HasReference(ISolutionTypesProvider provider, string name) => provider?.ActiveProjectTypes?.Assemblies.Any(a => string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase)) == true;
        public static bool HasJsonReference(ISolutionTypesProvider provider) => HasReference(provider, "Newtonsoft.Json") || HasReference(provider, "System.Text.Json");
        public static bool HasMongoDBReference(ISolutionTypesProvider provider) => HasReference(provider, "MongoDB.Driver");
        public static bool IsNetFrameworkVersion472OrAbove(IServiceProvider serviceProvider) {
            var project = VisualStudioInterop.Base.Helpers.ProjectHelper.GetActiveProject(serviceProvider);
            var moniker = VisualStudioInterop.Base.Helpers.ProjectHelper.GetPropertyValue(project, "TargetFrameworkMoniker") as string;
            if(string.IsNullOrEmpty(moniker)) return false;
            var name = new System.Runtime.Versioning.FrameworkName(moniker);
            return name.Identifier != ".NETFramework" || name.Version >= new Version(4, 7, 2);
        }
    }
    public class VSConnectionStorageService : Wizard.Native.ConnectionStorageService { public VSConnectionStorageService(IServiceProvider serviceProvider) { } }
    public class VSConnectionProviderService : IConnectionProviderService {
        public VSConnectionProviderService(object owner, IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; }
        public IServiceProvider ServiceProvider { get; }
    }
    public class VSCustomQueryValidator : ICustomQueryValidator { }
    public class VSSqliteConnectionProvider { public static void Register(IServiceProvider serviceProvider) { } }
    public class VSChooseDataProviderPageEx<TModel> : ChooseDataProviderPage<TModel> where TModel : IDataSourceModel {
        public VSChooseDataProviderPageEx(IChooseDataProviderPageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, IJsonConnectionStorageService jsonConnectionStorageService) : base(view, context, connectionStorageService, solutionTypesProvider, options, jsonConnectionStorageService) { }
    }
    public class VSChooseObjectAssemblyPage<TModel> : ChooseObjectAssemblyPage<TModel> where TModel : IDataSourceModel { public VSChooseObjectAssemblyPage(IChooseObjectAssemblyPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class VSChooseObjectTypePage<TModel> : ChooseObjectTypePage<TModel> where TModel : IDataSourceModel { public VSChooseObjectTypePage(IChooseObjectTypePageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class VSXPObjectSourceDesigner : ComponentDesigner {
        protected IDesignerHost designerHost;
        protected IComponentChangeService componentChangeService;
        public Xpo.XPObjectSource DataSource => Component as Xpo.XPObjectSource;
        public override void Initialize(IComponent component) {
            base.Initialize(component);
            designerHost = GetService(typeof(IDesignerHost)) as IDesignerHost;
            componentChangeService = GetService(typeof(IComponentChangeService)) as IComponentChangeService;
        }
        protected virtual void PopulatePropertiesVerb(object sender, EventArgs e) { }
        public override DesignerVerbCollection Verbs => new DesignerVerbCollection(new[] { new DesignerVerb("Populate Properties", PopulatePropertiesVerb) });
    }
    public class VSJsonDataSourceDesigner : ComponentDesigner {
        public DataAccess.Json.JsonDataSource DataSource => Component as DataAccess.Json.JsonDataSource;
        protected virtual IJsonConnectionStorageService GetJsonConnectionStorageService() => GetService(typeof(IJsonConnectionStorageService)) as IJsonConnectionStorageService;
        public IJsonConnectionStorageService JsonConnectionStorageService => GetJsonConnectionStorageService();
    }
}
namespace DevExpress.DataAccess.Design.Json {
    using DevExpress.DataAccess.UI.Wizard;
    using DevExpress.DataAccess.UI.Wizard.Services;
    using DevExpress.DataAccess.Wizard.Presenters;
    public interface IVSJsonDataSourceModel { bool? ShouldInstallDependency { get; set; } }
    public class VSJsonDataSourceModel : IVSJsonDataSourceModel, ICloneable {
        public bool? ShouldInstallDependency { get; set; }
        public object Clone() => new VSJsonDataSourceModel { ShouldInstallDependency = ShouldInstallDependency };
    }
    public class VSJsonDataSourceWizardClientUI<TModel> : IDataSourceWizardClient<TModel> {
        public VSJsonDataSourceWizardClientUI(IRepositoryItemsProvider repositoryItemsProvider, IJsonConnectionStorageService jsonConnectionStorageService, IParameterService parameterService, IServiceProvider propertyGridServices) {
            RepositoryItemsProvider = repositoryItemsProvider; JsonConnectionStorageService = jsonConnectionStorageService; ParameterService = parameterService; PropertyGridServices = propertyGridServices;
        }
        public IRepositoryItemsProvider RepositoryItemsProvider { get; }
        public IJsonConnectionStorageService JsonConnectionStorageService { get; }
        public IParameterService ParameterService { get; }
        public IServiceProvider PropertyGridServices { get; }
        public void RegisterDependencies(IntegrityContainer container) { if(JsonConnectionStorageService != null) container.RegisterInstance(JsonConnectionStorageService); }
    }
    public class ChooseJsonSchemaPageEx<TModel> : ChooseJsonSchemaPage<TModel> where TModel : IDataSourceModel { public ChooseJsonSchemaPageEx(IChooseJsonSchemaPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class VSJsonSourceInstallDependencyPage<TModel> : SimpleDataSourcePage<IWizardPageView, TModel> where TModel : IDataSourceModel { public VSJsonSourceInstallDependencyPage(IWizardPageView view, IWizardRunnerContext context) : base(view, context) { } }
}
namespace DevExpress.DataAccess.Design.MongoDB {
    using DevExpress.DataAccess.UI.Wizard;
    using DevExpress.DataAccess.UI.Wizard.Services;
    using DevExpress.DataAccess.Wizard.Presenters;
    public class VSMongoDBDataSourceWizardClientUI<TModel> : IDataSourceWizardClient<TModel> {
        public IConnectionStorageService ConnectionStorageService { get; set; }
        public IRepositoryItemsProvider RepositoryItemsProvider { get; set; }
        public IParameterService ParameterService { get; set; }
        public IMongoDBConnectionStorageService MongoDBConnectionStorageService { get; set; }
        public IServiceProvider PropertyGridServices { get; set; }
        public ISolutionTypesProvider SolutionTypesProvider { get; set; }
        public void RegisterDependencies(IntegrityContainer container) { if(MongoDBConnectionStorageService != null) container.RegisterInstance(MongoDBConnectionStorageService); }
    }
    public class ChooseMongoDBSchemaPageEx<TModel> : ChooseMongoDBSchemaPage<TModel> where TModel : IDataSourceModel { public ChooseMongoDBSchemaPageEx(IChooseMongoDBSchemaPageView view, IWizardRunnerContext context) : base(view, context) { } }
    public class VSMongoDBDataSourceInstallDependencyPage<TModel> : SimpleDataSourcePage<IWizardPageView, TModel> where TModel : IDataSourceModel { public VSMongoDBDataSourceInstallDependencyPage(IWizardPageView view, IWizardRunnerContext context) : base(view, context) { } }
}
namespace DevExpress.DataAccess.Design.NuGet {
    using global::NuGet.VisualStudio;
    public class VsPackageInstallerServicesAccessor : Utils.Design.InterfaceAccessor {
        public VsPackageInstallerServicesAccessor(object exportProvider) : base(GetExport(exportProvider, "NuGet.VisualStudio.IVsPackageInstallerServices"), "NuGet.VisualStudio.IVsPackageInstallerServices") { }
        internal static object GetExport(object exportProvider, string contract) {
            var method = exportProvider?.GetType().GetMethods().FirstOrDefault(m => m.Name == "GetExportedValueOrDefault" && m.IsGenericMethodDefinition && m.GetParameters().Length == 0);
            var type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(contract, false)).FirstOrDefault(t => t != null);
            return method == null || type == null ? null : method.MakeGenericMethod(type).Invoke(exportProvider, null);
        }
        public IEnumerable<IVsPackageMetadata> GetInstalledPackages() => ((IEnumerable)InvokeMethod("GetInstalledPackages"))?.OfType<IVsPackageMetadata>() ?? Enumerable.Empty<IVsPackageMetadata>();
        public bool IsPackageInstalled(EnvDTE.Project project, string packageId) => (bool)InvokeMethod("IsPackageInstalled", project, packageId);
    }
    public class VsPackageInstallerInterfaceAccessor : Utils.Design.InterfaceAccessor {
        public VsPackageInstallerInterfaceAccessor(object exportProvider) : base(VsPackageInstallerServicesAccessor.GetExport(exportProvider, "NuGet.VisualStudio.IVsPackageInstaller"), "NuGet.VisualStudio.IVsPackageInstaller") { }
        public void InstallPackage(string source, EnvDTE.Project project, string packageId, string version, bool ignoreDependencies) => InvokeMethod("InstallPackage", source, project, packageId, version, ignoreDependencies);
    }
    public class VsPackageUninstallerInterfaceAccessor : Utils.Design.InterfaceAccessor {
        public VsPackageUninstallerInterfaceAccessor(object exportProvider) : base(VsPackageInstallerServicesAccessor.GetExport(exportProvider, "NuGet.VisualStudio.IVsPackageUninstaller"), "NuGet.VisualStudio.IVsPackageUninstaller") { }
        public void UninstallPackage(EnvDTE.Project project, string packageId, bool removeDependencies) => InvokeMethod("UninstallPackage", project, packageId, removeDependencies);
    }
}
namespace DevExpress.DataAccess.Design.NetCore { class __Ns { } }
