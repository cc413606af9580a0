// Stand-in for DevExpress' out-of-process report designer link (XtraReports.Design.VSCore, Tool.Services): the remote service contracts as the part calls them, data contracts, and a launcher that keeps state (no external process is started here).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using DevExpress.Data.Filtering;
using DevExpress.DataAccess.Native.Data;
using DevExpress.DataAccess.Sql;
using DevExpress.DocumentServices.ServiceModel.DataContracts;
using DevExpress.Xpo.DB;
using DevExpress.XtraPrinting.Preview;
using DevExpress.XtraReports.Design.VSCore.DataAccess;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.SchemaProviders;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Design.VSCore.WizardServices;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;

namespace DevExpress.XtraReports.Design.Tool.Services {
    public interface ILog : IDisposable { void Info(string message); void Warn(string message); void Error(string message); }
    public class FileLogProvider {
        string path;
        public void InitializeLogger(string path) { this.path = path; }
        public ILog GetLogger(string name) => new FileLog(path);
        class FileLog : ILog {
            readonly string path;
            public FileLog(string path) { this.path = path; }
            void Write(string level, string message) {
                if(string.IsNullOrEmpty(path)) return;
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.AppendAllText(path, string.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss,fff} {1}: {2}{3}", DateTime.Now, level, message, Environment.NewLine));
            }
            public void Info(string message) => Write("INFO", message);
            public void Warn(string message) => Write("WARN", message);
            public void Error(string message) => Write("ERROR", message);
            public void Dispose() { }
        }
    }
}
namespace DevExpress.XtraReports.Design.VSCore.DataContracts {
    public enum CoreType { NonCoreType, General, Primitive, Collection, Enum }
    public class TypeId { public int Value { get; set; } public override bool Equals(object obj) => obj is TypeId t && t.Value == Value; public override int GetHashCode() => Value; }
    public class AttributeInfo { }
    public class ObjectOptions { }
    public class EFOptions { }
    public class XPObjectOptions { public string EntityTypeName { get; set; } }
    public class RemotePropertyData { public string Name { get; set; } public string DisplayName { get; set; } public string TypeName { get; set; } public bool IsList { get; set; } }
    public class RemotePropertyInfo { }
    public class RemoteMethodInfo { public string Name { get; set; } }
    public class RemoteCtorInfo { }
    public class EFConnectionParametersInfo { public string ConnectionString { get; set; } public string ConnectionStringName { get; set; } public string SourceTypeName { get; set; } }
    public class CustomControlToolboxInfo { }
    public class ControlStateInfo {
        public ControlStateInfo(byte[] controlState, byte[] printOptionsState, UI.ReportUnit reportUnit, UI.BandKind? bandKind) { ControlState = controlState; PrintOptionsState = printOptionsState; ReportUnit = reportUnit; BandKind = bandKind; }
        public byte[] ControlState { get; }
        public byte[] PrintOptionsState { get; }
        public UI.ReportUnit ReportUnit { get; }
        public UI.BandKind? BandKind { get; }
    }
    public class CustomFunctionInfo {
        public string Name { get; set; }
        public int Hash { get; set; }
        public bool IsAggregate { get; set; }
        public bool IsBrowsable { get; set; }
        public bool IsFormattable { get; set; }
        public string Scope { get; set; }
        public int MinOperandCount { get; set; }
        public int MaxOperandCount { get; set; }
        public string Description { get; set; }
        public string FunctionCategory { get; set; }
        public FunctionCategory Category { get; set; }
        public string DisplayName { get; set; }
        public object Image { get; set; }
    }
    public class ConnectionStringInformation { public string Name { get; set; } public string ProviderName { get; set; } public string ConnectionString { get; set; } }
    public class ErrorDataInfo { public string Code { get; set; } public string Description { get; set; } public string ErrorSource { get; set; } public string ErrorType { get; set; } public string Message { get; set; } }
    public class ControlErrorDataInfo : ErrorDataInfo { public string ControlName { get; set; } }
    public class ScriptErrorDataInfo : ErrorDataInfo { public int Line { get; set; } public int Column { get; set; } public string Error { get; set; } }
    public class XtraSerializableInfo {
        public Utils.Serializing.XtraSerializationVisibility Visibility { get; set; }
        public bool UseCreateItem { get; set; }
        public bool UseFindItem { get; set; }
        public bool ClearCollection { get; set; }
        public bool MergeCollection { get; set; }
        public int Order { get; set; }
        public Utils.Serializing.XtraSerializationFlags Flags { get; set; }
    }
    public class PropertyDescriptorInfo {
        public string Name { get; set; }
        public string Path { get; set; }
        public string TypeName { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Category { get; set; }
        public bool Browsable { get; set; } = true;
        public bool Readonly { get; set; }
        public bool IsNullable { get; set; }
        public bool Expandable { get; set; }
        public object DefaultValue { get; set; }
        public DesignerSerializationVisibility SerializationVisibility { get; set; } = DesignerSerializationVisibility.Visible;
        public XtraSerializableInfo XtraSerializableInfo { get; set; }
        public PropertyDescriptorInfo[] InnerProperties { get; set; } = new PropertyDescriptorInfo[0];
    }
    public class ExpressionBindingDescriptionInfo {
        public string PropertyName { get; set; }
        public string SurrogateTypeName { get; set; }
        public bool Bindable { get; set; } = true;
        public string[] EventNames { get; set; }
        public int Position { get; set; }
        public string[] BindableProperties { get; set; }
        public string ScopeName { get; set; }
    }
    public class XRControlInfo {
        public string BaseTypeName { get; set; }
        public byte[] Icon { get; set; }
        public byte[] InitialState { get; set; }
        public PropertyDescriptorInfo[] PropertiesInfo { get; set; } = new PropertyDescriptorInfo[0];
        public ExpressionBindingDescriptionInfo[] ExpressionsDescriptions { get; set; } = new ExpressionBindingDescriptionInfo[0];
    }
    public class DesignerAssemblyInfo {
        public string Name { get; set; }
        public string AssemblyFullName { get; set; }
        public string Version { get; set; }
        public bool IsProjectAssembly { get; set; }
        public bool IsSolutionAssembly { get; set; }
        public class Comparer : IEqualityComparer<DesignerAssemblyInfo> {
            public static readonly Comparer Instance = new Comparer();
            public bool Equals(DesignerAssemblyInfo x, DesignerAssemblyInfo y) => string.Equals(x?.AssemblyFullName, y?.AssemblyFullName, StringComparison.Ordinal);
            public int GetHashCode(DesignerAssemblyInfo obj) => obj?.AssemblyFullName?.GetHashCode() ?? 0;
        }
    }
    public class DesignerTypeInfo {
        public string FullName { get; set; }
        public string Namespace { get; set; }
        public DesignerAssemblyInfo AssemblyInfo { get; set; }
        public CoreType CoreTypeInfo { get; set; }
        public XRControlInfo XRControlInfo { get; set; }
        public string DeclaringTypeFullName { get; set; }
        public bool IsSolutionType { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool IsHighlighted { get; set; }
        public bool IsGenericTypeDefinition { get; set; }
        public bool IsEnum { get; set; }
        public bool IsNested { get; set; }
        public bool IsInterface { get; set; }
        public bool IsAbstract { get; set; }
        public bool IsSealed { get; set; }
        public bool IsEFContext { get; set; }
        public bool IsXPObject { get; set; }
    }
}
namespace DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery {
    public interface ITypeProvider : ITypeInfoProvider { }
    public interface IObjectStub { StubTypeProxy TypeProxy { get; set; } }
    public class StubTypeProxy : TypeDelegator {
        public StubTypeProxy(Type stubType, DesignerTypeInfo typeInfo) : base(stubType) { TypeInfo = typeInfo; }
        public DesignerTypeInfo TypeInfo { get; }
        public override string FullName => TypeInfo?.FullName ?? base.FullName;
        public override string Name => FullName.Substring(FullName.LastIndexOf('.') + 1);
        public override string Namespace => TypeInfo?.Namespace ?? base.Namespace;
        public override string AssemblyQualifiedName => TypeInfo?.AssemblyInfo == null ? FullName : FullName + ", " + TypeInfo.AssemblyInfo.AssemblyFullName;
    }
    public class StubConstructorInfo : ConstructorInfo {
        readonly Type declaringType;
        public StubConstructorInfo(Type declaringType) { this.declaringType = declaringType; }
        public override object Invoke(BindingFlags invokeAttr, Binder binder, object[] parameters, CultureInfo culture) => Activator.CreateInstance(declaringType);
        public override object Invoke(object obj, BindingFlags invokeAttr, Binder binder, object[] parameters, CultureInfo culture) => Invoke(invokeAttr, binder, parameters, culture);
        public override ParameterInfo[] GetParameters() => new ParameterInfo[0];
        public override MethodImplAttributes GetMethodImplementationFlags() => MethodImplAttributes.Managed;
        public override RuntimeMethodHandle MethodHandle => throw new NotSupportedException();
        public override MethodAttributes Attributes => MethodAttributes.Public | MethodAttributes.SpecialName | MethodAttributes.RTSpecialName;
        public override Type DeclaringType => declaringType;
        public override string Name => ConstructorName;
        public override Type ReflectedType => declaringType;
        public override object[] GetCustomAttributes(bool inherit) => new object[0];
        public override object[] GetCustomAttributes(Type attributeType, bool inherit) => new object[0];
        public override bool IsDefined(Type attributeType, bool inherit) => false;
    }
    public class XtraReportStub : UI.XtraReport, IObjectStub { public StubTypeProxy TypeProxy { get; set; } }
    public static class ObjectStubHelper {
        class StubDescriptionProvider : TypeDescriptionProvider {
            readonly StubTypeProxy proxy;
            public StubDescriptionProvider(StubTypeProxy proxy) : base(TypeDescriptor.GetProvider(proxy.UnderlyingSystemType)) { this.proxy = proxy; }
            public override Type GetReflectionType(Type objectType, object instance) => proxy;
        }
        public static TypeDescriptionProvider GetProvider(object instance) => (instance as IObjectStub)?.TypeProxy is StubTypeProxy p ? new StubDescriptionProvider(p) : null;
        public static TypeDescriptionProvider GetProvider(Type type) => type is StubTypeProxy p ? new StubDescriptionProvider(p) : null;
    }
    public class RemoteTypeBuilder {
        readonly ITypeProvider typeProvider;
        readonly Func<IServiceProvider> getProvider;
        readonly Dictionary<string, Type> types = new Dictionary<string, Type>();
        public RemoteTypeBuilder(ITypeProvider typeProvider, Func<IServiceProvider> getProvider) { this.typeProvider = typeProvider; this.getProvider = getProvider; }
        public Action<LogMessageType, string> LogMessage { get; set; } = (t, m) => { };
        public Type CreateType(string typeName) {
            if(types.TryGetValue(typeName, out var type)) return type;
            var info = typeProvider.GetTypeInfo(typeName);
            if(info == null) { LogMessage(LogMessageType.Warning, "RemoteTypeBuilder: no type info for " + typeName); return null; }
            return types[typeName] = new StubTypeProxy(info.IsEnum ? typeof(int) : typeof(object), info);
        }
    }
    public interface IResultTypedListProvider { object GetResult(int typedListId); }
    public interface IEFTypedListProvider { object GetResult(EFOptions options); }
    public interface IXPObjectTypedListProvider { object GetResult(Type entityType, object options); }
    public interface IRemoteTypedListProvider { DesignerTypeInfo GetTypedListTypeInfo(string typeName); }
    public class RemoteTypedList : ITypedList {
        readonly ITypedListProvider provider;
        readonly int id;
        public RemoteTypedList(ITypedListProvider provider, int id) { this.provider = provider; this.id = id; }
        public string GetListName(PropertyDescriptor[] listAccessors) => provider.GetListName(id, new int[0]);
        public PropertyDescriptorCollection GetItemProperties(PropertyDescriptor[] listAccessors) =>
            new PropertyDescriptorCollection((provider.GetItemProperties(id, new int[0]) ?? new RemotePropertyData[0]).Select(p => (PropertyDescriptor)new RemotePropertyDescriptor(p)).ToArray());
        class RemotePropertyDescriptor : PropertyDescriptor {
            readonly RemotePropertyData data;
            public RemotePropertyDescriptor(RemotePropertyData data) : base(data.Name, new Attribute[0]) { this.data = data; }
            public override string DisplayName => data.DisplayName ?? data.Name;
            public override Type ComponentType => typeof(object);
            public override bool IsReadOnly => true;
            public override Type PropertyType => data.IsList ? typeof(System.Collections.IList) : Type.GetType(data.TypeName ?? "System.Object", false) ?? typeof(object);
            public override bool CanResetValue(object component) => false;
            public override object GetValue(object component) => null;
            public override void ResetValue(object component) { }
            public override void SetValue(object component, object value) { }
            public override bool ShouldSerializeValue(object component) => false;
        }
    }
    public class RemoteTypedListBuilder : IResultTypedListProvider, IEFTypedListProvider, IXPObjectTypedListProvider, IRemoteTypedListProvider {
        readonly ITypedListProvider provider;
        public RemoteTypedListBuilder(ITypedListProvider provider) { this.provider = provider; }
        public object GetResult(int typedListId) => new RemoteTypedList(provider, typedListId);
        public object GetResult(EFOptions options) => new RemoteTypedList(provider, provider.CreateEFTypedList(options));
        public object GetResult(Type entityType, object options) => new RemoteTypedList(provider, provider.CreateXPObjectTypedList(new XPObjectOptions { EntityTypeName = entityType?.AssemblyQualifiedName }));
        public DesignerTypeInfo GetTypedListTypeInfo(string typeName) => provider.GetTypedListTypeInfo(typeName);
        public Type GetProxyType(DesignerTypeInfo typeInfo, IServiceProvider serviceProvider) => typeInfo == null ? null : new StubTypeProxy(typeof(object), typeInfo);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.Doc { class __Ns { } }
namespace DevExpress.XtraReports.Design.VSCore.Services { public interface IAssemblyCacheService { System.Reflection.Assembly GetAssembly(string assemblyName); void AddAssembly(System.Reflection.Assembly assembly); } }
namespace DevExpress.XtraReports.Design.VSCore.Providers { class __Ns { } }
namespace DevExpress.XtraReports.Design.VSCore.Proxies { class __Ns { } }
namespace DevExpress.XtraReports.Design.VSCore.Debugging { class __Ns { } }
namespace DevExpress.XtraReports.Design.VSCore.CustomControl {
    using DevExpress.XtraReports.Serialization;
    public class XRControlStubSerializationContext : XtraReportsSerializationContext { }
    public class XRControlStubSerializer : XRControlXmlSerializer { public XRControlStubSerializer(XtraReportsSerializationContext context, bool serializeState) : base(context) { SerializeState = serializeState; } public bool SerializeState { get; } }
    [AttributeUsage(AttributeTargets.Property)]
    public class OriginalPropertyAttribute : Attribute { public OriginalPropertyAttribute(string name) { Name = name; } public string Name { get; } }
    public static class CustomControlHelper { public static bool IsPrimitiveType(Type type) { var t = Nullable.GetUnderlyingType(type) ?? type; return t != null && (t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime) || t == typeof(System.Drawing.Color)); } }
}
namespace DevExpress.XtraReports.Design.VSCore {
    using DevExpress.XtraReports.Design.Tool.Services;
    [Flags] public enum LogMessageType { DoNothing = 0, Trace = 1, Debug = 2, Info = 4, Information = Info, Warning = 8, Error = 16 }
    public enum PlatformTarget { X64, X86, Arm64 }
    public static class InteropEventHelper {
        public static void SubscribeOnBuildBegin(EnvDTE.BuildEvents events, EnvDTE._dispBuildEvents_OnBuildBeginEventHandler handler) { if(events != null) events.OnBuildBegin += handler; }
        public static void UnsubscribeOnBuildBegin(EnvDTE.BuildEvents events, EnvDTE._dispBuildEvents_OnBuildBeginEventHandler handler) { if(events != null) events.OnBuildBegin -= handler; }
        public static void SubscribeOnBuildDone(EnvDTE.BuildEvents events, EnvDTE._dispBuildEvents_OnBuildDoneEventHandler handler) { if(events != null) events.OnBuildDone += handler; }
        public static void UnsubscribeOnBuildDone(EnvDTE.BuildEvents events, EnvDTE._dispBuildEvents_OnBuildDoneEventHandler handler) { if(events != null) events.OnBuildDone -= handler; }
    }
    public static class RemoteExceptionHelper {
        public static Exception UnwrapRemoteException(Exception e) {
            while((e is AggregateException || e is TargetInvocationException) && e.InnerException != null) e = e.InnerException;
            return e;
        }
    }
    public class BaseDesignerService {
        readonly Action<LogMessageType, string> logMessage;
        public BaseDesignerService(IBackgroundService backgroundService, Action<LogMessageType, string> logMessage) { BackgroundService = backgroundService; this.logMessage = logMessage ?? ((t, m) => { }); }
        protected IBackgroundService BackgroundService { get; }
        protected void LogMessage(LogMessageType type, string message) => logMessage(type, message);
        protected void WaitTask(Task task, int timeout, CancellationToken cancellationToken) {
            if(!task.Wait(timeout, cancellationToken)) throw new TimeoutException();
        }
    }
    public class VSOutputService {
        readonly EnvDTE80.DTE2 dte;
        public VSOutputService(EnvDTE80.DTE2 dte) { this.dte = dte; }
        public void OutputString(string text) {
            var panes = dte?.ToolWindows.OutputWindow.OutputWindowPanes;
            if(panes == null) return;
            EnvDTE.OutputWindowPane pane = null;
            foreach(EnvDTE.OutputWindowPane p in panes) if(p.Name == "DevExpress Reporting") pane = p;
            (pane ?? panes.Add("DevExpress Reporting")).OutputString(text);
        }
    }
    public static class ExternalDesignerToolHelper { public static string GetLogRootDirectory() => Path.Combine(Path.GetTempPath(), "DevExpress", "ReportDesigner", "Logs"); }
    public interface IVSCustomFunctionsRegistrator { }
    public abstract class VSCustomFunctionsRegistratorBase : IVSCustomFunctionsRegistrator {
        readonly List<Tuple<ICustomFunctionOperator, string>> functions = new List<Tuple<ICustomFunctionOperator, string>>();
        readonly List<Tuple<ICustomAggregate, string>> aggregates = new List<Tuple<ICustomAggregate, string>>();
        protected VSCustomFunctionsRegistratorBase(IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; }
        protected IServiceProvider ServiceProvider { get; }
        protected abstract void LoadFunctionsCore();
        protected void StoreFunctions(IEnumerable<Tuple<ICustomFunctionOperator, string>> items) => functions.AddRange(items);
        protected void StoreAggregates(IEnumerable<Tuple<ICustomAggregate, string>> items) => aggregates.AddRange(items);
    }
    public class RemoteDataComponentCreator {
        readonly IServiceProvider serviceProvider;
        public RemoteDataComponentCreator(IServiceProvider serviceProvider) { this.serviceProvider = serviceProvider; }
        public DevExpress.DataAccess.IDataComponent CreateDataComponent(DevExpress.DataAccess.Wizard.Model.IDataSourceModel model) {
            if(model == null) return null;
            switch(model.DataSourceType) {
                case DevExpress.DataAccess.Wizard.Model.DataSourceType.Object: return new DevExpress.DataAccess.ObjectBinding.ObjectDataSource { DataMember = model.DataMember };
                case DevExpress.DataAccess.Wizard.Model.DataSourceType.XPObject: return new DevExpress.Xpo.XPObjectSource { DataMember = model.DataMember };
                case DevExpress.DataAccess.Wizard.Model.DataSourceType.Json: return new DevExpress.DataAccess.Json.JsonDataSource { DataMember = model.DataMember };
                default: return null;
            }
        }
    }
    public interface IDesignerServerBase : ITypedListProviderAsync, ITypeInfoProviderAsync {
        Task<bool> PingAsync();
        Task SetProjectDepsJsonFilesAsync(List<string> projectDepsFilePaths);
        Task SetDataDirectoryAsync(string dataDirectory);
        Task SetBaseDirectoryAsync(string baseDirectory);
    }
    public interface IDesignerServer : IDesignerServerBase, IRemoteCustomFunctionServiceAsync, ICustomControlServiceAsync, IRemoteReportWizardServiceAsync, IRemoteMongoDBServiceAsync, IRemoteDbConnectionsServiceAsync,
        IRemoteDBSchemaProviderAsync, IRemoteColumnarDataLoaderAsync, IDataSourceWizardServiceAsync, ICollectionDataSourceTypeNamesProviderAsync {
        Task<DocumentId> StartBuildByReportLayout(ReportLayoutIdentity identity, ReportBuildArgs buildArgs);
        Task<BuildStatus> GetBuildStatus(DocumentId documentId);
        Task StopBuild(DocumentId documentId);
        Task<DocumentData> GetDocumentData(DocumentId documentId);
        Task<ReportParameterContainer> GetReportParametersByReportLayout(ReportLayoutIdentity identity);
        Task<ParameterLookUpValues[]> GetLookUpValuesByReportLayout(ReportLayoutIdentity identity, ReportParameter[] parameterValues, string[] requiredParameterPaths);
        Task<byte[]> GetPages(DocumentId documentId, int[] pageIndexes, PageCompatibility compatibility);
        Task ClearDocument(DocumentId documentId);
        Task<ExportId> StartExport(DocumentId documentId, DocumentExportArgs exportArgs);
        Task<ExportStatus> GetExportStatus(ExportId exportId);
        Task<byte[]> GetExportedDocumentAsBytes(ExportId exportId);
        Task<DrillThroughDetailReportIdentityData> GetDrillThroughDetailReport(InstanceIdentity identity, string data);
    }
    public interface IDesignerServerWrapperBase : ITypeProvider, ITypedListProvider {
        bool PingAsync();
        void SetProjectDepsJsonFilesAsync(List<string> projectDepsFilePaths);
        void SetDataDirectoryAsync(string dataDirectory);
        void SetBaseDirectoryAsync(string baseDirectory);
        RemoteTypeBuilder GetRemoteTypeBuilder();
    }
    public interface IDesignerServerWrapper : IDesignerServerWrapperBase, IRemoteCustomFunctionService, ICustomControlService, IRemoteReportWizardService, IRemoteMongoDBService, IRemoteDbConnectionsService,
        IRemoteDBSchemaProvider, IRemoteColumnarDataLoader, IDataSourceWizardService, ICollectionDataSourceTypeNamesProvider {
        IDataSourceWizardService GetDataSourceWizardService();
    }
    public interface IDesignerClient {
        Task<bool> PingAsync();
        Task<string> GetProjectOutputDirectoryAsync();
        Task<ConnectionStringInformation> GetConnectionStringInfoAsync(string connectionName);
        Task<ConnectionStringInformation[]> GetConfigFileConnectionsAsync();
        Task AddPreviewErrorAsync(ControlErrorDataInfo errorDataInfo);
        Task AddPreviewErrorAsync(ScriptErrorDataInfo errorDataInfo);
        Task ClearPreviewErrorsAsync();
        Task AddExportErrorAsync(ErrorDataInfo errorDataInfo);
        Task ClearExportErrorsAsync();
    }
    public interface IDesignerClientWrapper : IDesignerClient { }
    public class ExternalToolLauncherContext {
        Func<bool> isWasmProject = () => false;
        public void SetIsWasmProjectFunc(Func<bool> func) => isWasmProject = func;
        public Version ProjectVersion { get; set; }
        public string ProjectOutputPath { get; set; }
        public List<string> ProjectDepsJsonPaths { get; set; } = new List<string>();
        public List<string> AdditionalProbingPaths { get; set; } = new List<string>();
        public Func<PlatformTarget> GetPlatform { get; set; }
        public Func<System.Runtime.Versioning.FrameworkName> GetTargetFramework { get; set; }
        public IBackgroundService BackgroundService { get; set; }
    }
    public class ExternalDesignerToolLauncherBase<TClient, TServer, TWrapper> : IDisposable where TWrapper : class {
        public static string VSDesignerLogFile(string designerId) => Path.Combine(ExternalDesignerToolHelper.GetLogRootDirectory(), designerId, "designer_trace.log");
        public static void CleanupLogFolder() {
            var root = ExternalDesignerToolHelper.GetLogRootDirectory();
            if(!Directory.Exists(root)) return;
            foreach(var dir in new DirectoryInfo(root).GetDirectories().Where(d => d.LastWriteTime < DateTime.Now.AddDays(-7))) try { dir.Delete(true); } catch { }
        }
        readonly Action<LogMessageType, string> logMessage;
        TWrapper wrapper;
        protected ExternalDesignerToolLauncherBase(string designerId, TClient client, ExternalToolLauncherContext context, Action<LogMessageType, string> logMessage) {
            DesignerId = designerId; Client = client; Context = context; this.logMessage = logMessage ?? ((t, m) => { });
            CopyProjectOutput = context?.ProjectOutputPath;
        }
        public string DesignerId { get; }
        public TClient Client { get; }
        public ExternalToolLauncherContext Context { get; }
        public string CopyProjectOutput { get; }
        public TServer ExternalDesignerTool { get; protected set; }
        public bool ExternalProcessReady { get; protected set; }
        public bool ProjectBuildRequired => string.IsNullOrEmpty(Context?.ProjectOutputPath) || !Directory.Exists(Context.ProjectOutputPath);
        public List<string> ProjectDepsJsonPaths => Context?.ProjectDepsJsonPaths ?? new List<string>();
        public Func<TWrapper> GetExternalDesignerToolWrapperFunc { get; set; }
        public TWrapper ExternalDesignerToolWrapper => ExternalProcessReady ? wrapper ?? (wrapper = GetExternalDesignerToolWrapperFunc?.Invoke()) : null;
        public Task<bool> RunAsync(bool forWizard) {
            ExternalProcessReady = ExternalDesignerTool != null;
            logMessage(ExternalProcessReady ? LogMessageType.Info : LogMessageType.Warning, "ExternalDesignerTool(" + DesignerId + ") ready: " + ExternalProcessReady);
            return Task.FromResult(ExternalProcessReady);
        }
        public void WaitTask(Task task, int timeout) => task.Wait(timeout);
        public void CollectDiagnosticInfo() => logMessage(LogMessageType.Info, "Diagnostic info: output=" + Context?.ProjectOutputPath + ", ready=" + ExternalProcessReady);
        public void OnBuildBegin() => ExternalProcessReady = false;
        public void OnBuildDone() => ExternalProcessReady = ExternalDesignerTool != null;
        public virtual void Dispose() { ExternalProcessReady = false; wrapper = null; }
    }
    public class ExternalDesignerToolLauncher : ExternalDesignerToolLauncherBase<IDesignerClientWrapper, IDesignerServer, IDesignerServerWrapper> {
        public ExternalDesignerToolLauncher(string designerId, IDesignerClientWrapper client, ExternalToolLauncherContext context, Action<LogMessageType, string> logMessage) : base(designerId, client, context, logMessage) { }
        public RemoteTypedListBuilder GetRemoteTypedListBuilder() { var w = ExternalDesignerToolWrapper; return w == null ? null : new RemoteTypedListBuilder(w); }
    }
}
namespace DevExpress.XtraReports.Design.VSCore {
    public interface IRemoteCustomFunctionService {
        List<CustomFunctionInfo> LoadCustomFunctions();
        bool CustomFunctionIsValidOperandType(int functionHash, int operandIndex, int operandCount, string typeName);
        string CustomFunctionGetResultType(int functionHash, string[] operandTypeNames);
        string CustomFunctionFormat(int functionHash, string providerTypeName, string[] operands);
    }
    public interface IRemoteCustomFunctionServiceAsync {
        Task<List<CustomFunctionInfo>> LoadCustomFunctions();
        Task<bool> CustomFunctionIsValidOperandType(int functionHash, int operandIndex, int operandCount, string typeName);
        Task<string> CustomFunctionGetResultType(int functionHash, string[] operandTypeNames);
        Task<string> CustomFunctionFormat(int functionHash, string providerTypeName, string[] operands);
    }
    public interface ICustomControlService {
        byte[] GetBrickImage(ControlStateInfo controlState, int dpi);
        int GetSelectionRules(ControlStateInfo controlState);
        byte[] GetUpdatedState(ControlStateInfo controlState, string propertyPath, string value);
        CustomControlToolboxInfo[] GetCustomControlToolboxInfos();
    }
    public interface ICustomControlServiceAsync {
        Task<byte[]> GetBrickImage(ControlStateInfo controlState, int dpi);
        Task<int> GetSelectionRules(ControlStateInfo controlState);
        Task<byte[]> GetUpdatedState(ControlStateInfo controlState, string propertyPath, string value);
        Task<CustomControlToolboxInfo[]> GetCustomControlToolboxInfos();
    }
    public interface IRemoteReportWizardService {
        DesignerTypeInfo[] GetReportTypeInfos(string[] solutionTypes);
    }
    public interface IRemoteReportWizardServiceAsync {
        Task<DesignerTypeInfo[]> GetReportTypeInfos(string[] solutionTypes);
    }
    public interface ICollectionDataSourceTypeNamesProvider {
        string[] GetObjectTypeNames(string options);
    }
    public interface ICollectionDataSourceTypeNamesProviderAsync {
        Task<string[]> GetObjectTypeNames(string options);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection {
    public interface IRemoteMongoDBService {
        bool CheckMongoDBDependency();
        string MongoDBGetConnectionString(string xmlParameters, bool blackoutCredentials);
        string ValidateMongoDBConnectionString(string connectionString);
        int CreateMongoDBClient(string connectionString);
        int CreateMongoDBClientByParameters(string xmlParameters);
        void CloseMongoDBClient(int connectionId);
        void CheckMongoDBConnection(int connectionId);
        List<string> MongoDBListDatabaseNames(int connectionId);
        int CreateMongoDBDatabase(int connectionId, string databaseName);
        List<string> MongoDBListCollectionNames(int databaseId);
        string MongoDBDatabaseGetCollectionElementType(int databaseId, string databaseName);
    }
    public interface IRemoteMongoDBServiceAsync {
        Task<bool> CheckMongoDBDependency();
        Task<string> MongoDBGetConnectionString(string xmlParameters, bool blackoutCredentials);
        Task<string> ValidateMongoDBConnectionString(string connectionString);
        Task<int> CreateMongoDBClient(string connectionString);
        Task<int> CreateMongoDBClientByParameters(string xmlParameters);
        Task CloseMongoDBClient(int connectionId);
        Task CheckMongoDBConnection(int connectionId);
        Task<List<string>> MongoDBListDatabaseNames(int connectionId);
        Task<int> CreateMongoDBDatabase(int connectionId, string databaseName);
        Task<List<string>> MongoDBListCollectionNames(int databaseId);
        Task<string> MongoDBDatabaseGetCollectionElementType(int databaseId, string databaseName);
    }
    public interface IRemoteDbConnectionsService {
        int CreateConnection(string providerKey, string connectionString, AutoCreateOption autoCreateOption);
        int CreateConnectionByParameters(string providerKey, Dictionary<string, string> parameters, AutoCreateOption autoCreateOption);
        string GetConnectionString(int connectionId);
        void SetConnectionString(int connectionId, string connectionString);
        ConnectionState GetConnectionState(int connectionId);
        void OpenConnection(int connectionId);
        void CloseConnection(int connectionId);
        string DbConnectionGetDatabase(int connectionId);
        string[] GetDatabases(string providerKey, string server, int port, string userId, string password, string[] additionalArgs);
        string OracleConnectionProviderGetCurrentUser(int connectionId);
        bool OracleConnectionProviderCheckSysUsers(int connectionId);
        bool MySqlConnectionIsCaseSensitive(int connectionId, ConnectionOptions connectionOptions);
    }
    public interface IRemoteDbConnectionsServiceAsync {
        Task<int> CreateConnection(string providerKey, string connectionString, AutoCreateOption autoCreateOption);
        Task<int> CreateConnectionByParameters(string providerKey, Dictionary<string, string> parameters, AutoCreateOption autoCreateOption);
        Task<string> GetConnectionString(int connectionId);
        Task SetConnectionString(int connectionId, string connectionString);
        Task<ConnectionState> GetConnectionState(int connectionId);
        Task OpenConnection(int connectionId);
        Task CloseConnection(int connectionId);
        Task<string> DbConnectionGetDatabase(int connectionId);
        Task<string[]> GetDatabases(string providerKey, string server, int port, string userId, string password, string[] additionalArgs);
        Task<string> OracleConnectionProviderGetCurrentUser(int connectionId);
        Task<bool> OracleConnectionProviderCheckSysUsers(int connectionId);
        Task<bool> MySqlConnectionIsCaseSensitive(int connectionId, ConnectionOptions connectionOptions);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.SchemaProviders {
    public interface IRemoteDBSchemaProvider {
        DBTable[] GetTables(int connectionId, string[] tableList);
        DBTable[] GetViews(int connectionId, string[] viewList);
        DBStoredProcedure[] GetProcedures(int connectionId, string[] procedureList);
        DBTable[] LoadColumns(int connectionId, DBTable[] tables);
        DBSchema GetSchema(int connectionId, SchemaLoadingMode schemaLoadingMode);
        DBStoredProcedureResultSet GetStoredProcedureTableSchema(int connectionId, string procedureName, QueryParameter[] parameters, ConnectionOptions connectionOptions);
    }
    public interface IRemoteDBSchemaProviderAsync {
        Task<DBTable[]> GetTables(int connectionId, string[] tableList);
        Task<DBTable[]> GetViews(int connectionId, string[] viewList);
        Task<DBStoredProcedure[]> GetProcedures(int connectionId, string[] procedureList);
        Task<DBTable[]> LoadColumns(int connectionId, DBTable[] tables);
        Task<DBSchema> GetSchema(int connectionId, SchemaLoadingMode schemaLoadingMode);
        Task<DBStoredProcedureResultSet> GetStoredProcedureTableSchema(int connectionId, string procedureName, QueryParameter[] parameters, ConnectionOptions connectionOptions);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.WizardServices {
    public interface IRemoteColumnarDataLoader {
        ColumnarData SelectData(int connectionId, System.Threading.CancellationToken cancellationToken, Query query, ColumnDescription[] columns, ConnectionOptions connectionOptions);
        ColumnDescription[] SelectSchema(int connectionId, Query query, string[] columns, ConnectionOptions connectionOptions);
        ColumnarData ExecuteStoredProcedure(int connectionId, System.Threading.CancellationToken cancellationToken, string sprocName, ConnectionOptions connectionOptions, params OperandParameter[] parameters);
        List<List<string>> ColumnarDataLoaderReadColumn(int connectionId, Query query, ConnectionOptions connectionOptions, int columnCount);
    }
    public interface IRemoteColumnarDataLoaderAsync {
        Task<ColumnarData> SelectData(int connectionId, Query query, ColumnDescription[] columns, ConnectionOptions connectionOptions);
        Task<ColumnDescription[]> SelectSchema(int connectionId, Query query, string[] columns, ConnectionOptions connectionOptions);
        Task<ColumnarData> ExecuteStoredProcedure(int connectionId, string sprocName, ConnectionOptions connectionOptions, OperandParameter[] parameters);
        Task<List<List<string>>> ColumnarDataLoaderReadColumn(int connectionId, Query query, ConnectionOptions connectionOptions, int columnCount);
    }
    public interface IDataSourceWizardService {
        DesignerTypeInfo[] GetTypeInfos(string[] typeNames);
        bool OpenEFConnection(EFConnectionParametersInfo parametersInfo);
        byte[] GetEFDBSchema(EFConnectionParametersInfo parametersInfo);
        bool TypeHasBindableMembers(string typeName);
        RemotePropertyInfo[] GetTypeProperties(string typeName);
        RemoteMethodInfo[] GetTypeMethods(string typeName);
        RemoteCtorInfo[] GetTypeCtors(string typeName);
        RemoteMethodInfo[] GetEFStoredProcedures(string typeName);
    }
    public interface IDataSourceWizardServiceAsync {
        Task<DesignerTypeInfo[]> GetTypeInfos(string[] typeNames);
        Task<bool> OpenEFConnection(EFConnectionParametersInfo parametersInfo);
        Task<byte[]> GetEFDBSchema(EFConnectionParametersInfo parametersInfo);
        Task<bool> TypeHasBindableMembers(string typeName);
        Task<RemotePropertyInfo[]> GetTypeProperties(string typeName);
        Task<RemoteMethodInfo[]> GetTypeMethods(string typeName);
        Task<RemoteCtorInfo[]> GetTypeCtors(string typeName);
        Task<RemoteMethodInfo[]> GetEFStoredProcedures(string typeName);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.DataAccess {
    public interface ITypedListProvider {
        int CreateTypedList(ObjectOptions options);
        int CreateEFTypedList(EFOptions options);
        int CreateXPObjectTypedList(XPObjectOptions options);
        int CreateCommonTypedList(string options);
        DesignerTypeInfo GetTypedListTypeInfo(string typeName);
        RemotePropertyData[] GetItemProperties(int typeListId, int[] propertyPath);
        string GetListName(int typeListId, int[] propertyPath);
    }
    public interface ITypedListProviderAsync {
        Task<int> CreateTypedList(ObjectOptions options);
        Task<int> CreateEFTypedList(EFOptions options);
        Task<int> CreateXPObjectTypedList(XPObjectOptions options);
        Task<int> CreateCommonTypedList(string options);
        Task<DesignerTypeInfo> GetTypedListTypeInfo(string typeName);
        Task<RemotePropertyData[]> GetItemProperties(int typeListId, int[] propertyPath);
        Task<string> GetListName(int typeListId, int[] propertyPath);
    }
}
namespace DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery {
    public interface ITypeInfoProvider {
        TypeId GetTypeId(string typeName);
        string GetAssemblyQualifiedName_(TypeId id);
        CoreType GetCoreType(TypeId id);
        TypeId GetGenericTypeDefinition(TypeId id);
        TypeId GetBaseType(TypeId id);
        TypeId[] GetGenericArguments(TypeId id);
        string GetTypeName(TypeId id);
        System.Reflection.TypeAttributes GetTypeAttributes(TypeId id);
        Tuple<System.Reflection.MethodAttributes, System.Reflection.CallingConventions, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[] GetCtors(TypeId id);
        Tuple<string, System.Reflection.MethodAttributes, TypeId, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[] GetMethods(TypeId id);
        Tuple<string, System.Reflection.PropertyAttributes, TypeId, int, AttributeInfo[]>[] GetProperties(TypeId id);
        TypeId[] GetInterfaces(TypeId id);
        Tuple<TypeId, int> GetArrayTypeDefinition(TypeId arrayTypeId);
        DesignerTypeInfo GetTypeInfo(string typeName);
        void CollectDebugTypeInfo(string typeName, string logDir);
        List<Tuple<int, string>> GetEnumValues(TypeId id);
    }
    public interface ITypeInfoProviderAsync {
        Task<TypeId> GetTypeId(string typeName);
        Task<string> GetAssemblyQualifiedName_(TypeId id);
        Task<CoreType> GetCoreType(TypeId id);
        Task<TypeId> GetGenericTypeDefinition(TypeId id);
        Task<TypeId> GetBaseType(TypeId id);
        Task<TypeId[]> GetGenericArguments(TypeId id);
        Task<string> GetTypeName(TypeId id);
        Task<System.Reflection.TypeAttributes> GetTypeAttributes(TypeId id);
        Task<Tuple<System.Reflection.MethodAttributes, System.Reflection.CallingConventions, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[]> GetCtors(TypeId id);
        Task<Tuple<string, System.Reflection.MethodAttributes, TypeId, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[]> GetMethods(TypeId id);
        Task<Tuple<string, System.Reflection.PropertyAttributes, TypeId, int, AttributeInfo[]>[]> GetProperties(TypeId id);
        Task<TypeId[]> GetInterfaces(TypeId id);
        Task<Tuple<TypeId, int>> GetArrayTypeDefinition(TypeId arrayTypeId);
        Task<DesignerTypeInfo> GetTypeInfo(string typeName);
        Task CollectDebugTypeInfo(string typeName, string logDir);
        Task<List<Tuple<int, string>>> GetEnumValues(TypeId id);
    }
}
