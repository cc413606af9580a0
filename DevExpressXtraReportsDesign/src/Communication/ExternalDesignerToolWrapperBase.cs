/*
 * Both sides of a designer-to-server channel are here. ExternalDesignerToolWrapperBase offers
 * synchronous typed-list and type-info provider members. Each one casts DesignerServer to the
 * matching async interface and hands the call as a lambda to ExecuteAsyncMethod, which gives the
 * caller the result directly. DesignerClientImplementation answers calls in the other direction:
 * ping, output directory, connection strings and error reporting. It resolves every host service
 * through its replaceable GetServiceFunc and returns only tasks that are already completed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using DevExpress.Data.Utils.ServiceModel;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataAccess;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.Debugging;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.Doc;
using Microsoft.VisualStudio.Shell;

namespace DevExpress.XtraReports.Design.Communication {
    /// <summary>
    /// Every ITypedListProvider and ITypeInfoProvider member here keeps one pattern: cast
    /// DesignerServer, call the async twin with the same arguments, and pass the result back
    /// unchanged. No member checks or converts data locally. If DesignerServer does not implement
    /// ITypedListProviderAsync or ITypeInfoProviderAsync, the cast throws InvalidCastException when
    /// the lambda runs.
    /// </summary>
    public class ExternalDesignerToolWrapperBase : BaseWrapper, IDesignerServerWrapperBase, ITypeProvider, ITypedListProvider {
        /// <summary>
        /// Built once in the constructor and never replaced, so every GetRemoteTypeBuilder call
        /// hands out this same instance.
        /// </summary>
        RemoteTypeBuilder remoteTypeBuilder;

        #region ITypedListProvider

        /// <summary>
        /// The int comes straight from the server. GetItemProperties and GetListName below take an
        /// int typeListId, and the value is only meaningful to the server that issued it.
        /// </summary>
        int ITypedListProvider.CreateTypedList(ObjectOptions options) {
            return ExecuteAsyncMethod<int>(() => ((ITypedListProviderAsync)DesignerServer).CreateTypedList(options));
        }

        int ITypedListProvider.CreateEFTypedList(EFOptions options) {
            return ExecuteAsyncMethod<int>(() => ((ITypedListProviderAsync)DesignerServer).CreateEFTypedList(options));
        }

        int ITypedListProvider.CreateXPObjectTypedList(XPObjectOptions options) {
            return ExecuteAsyncMethod<int>(() => ((ITypedListProviderAsync)DesignerServer).CreateXPObjectTypedList(options));
        }

        int ITypedListProvider.CreateCommonTypedList(string options) {
            return ExecuteAsyncMethod<int>(() => ((ITypedListProviderAsync)DesignerServer).CreateCommonTypedList(options));
        }

        DesignerTypeInfo ITypedListProvider.GetTypedListTypeInfo(string typeName) {
            return ExecuteAsyncMethod<DesignerTypeInfo>(() =>((ITypedListProviderAsync)DesignerServer).GetTypedListTypeInfo(typeName));
        }

        /// <summary>
        /// propertyPath is forwarded as given, so null or empty arrays reach the server unchanged.
        /// </summary>
        RemotePropertyData[] ITypedListProvider.GetItemProperties(int typeListId, int[] propertyPath) {
            return ExecuteAsyncMethod<RemotePropertyData[]>(() =>((ITypedListProviderAsync)DesignerServer).GetItemProperties(typeListId, propertyPath));
        }

        string ITypedListProvider.GetListName(int typeListId, int[] propertyPath) {
            return ExecuteAsyncMethod<string>(() =>((ITypedListProviderAsync)DesignerServer).GetListName(typeListId, propertyPath));
        }
        #endregion

        #region ITypeInfoProvider


        /// <summary>
        /// TypeId values are produced and interpreted by the server, and this side only passes them
        /// between calls. For example, a TypeId from GetTypeId can be fed back into GetBaseType or
        /// GetInterfaces on the same server.
        /// </summary>
        TypeId ITypeInfoProvider.GetTypeId(string typeName) {
            return ExecuteAsyncMethod<TypeId>(() =>((ITypeInfoProviderAsync)DesignerServer).GetTypeId(typeName));
        }
        string ITypeInfoProvider.GetAssemblyQualifiedName_(TypeId id) {
            return ExecuteAsyncMethod<string>(() =>((ITypeInfoProviderAsync)DesignerServer).GetAssemblyQualifiedName_(id));
        }
        CoreType ITypeInfoProvider.GetCoreType(TypeId id) {
            return ExecuteAsyncMethod<CoreType>(() =>((ITypeInfoProviderAsync)DesignerServer).GetCoreType(id));
        }
        TypeId ITypeInfoProvider.GetGenericTypeDefinition(TypeId id) {
            return ExecuteAsyncMethod<TypeId>(() =>((ITypeInfoProviderAsync)DesignerServer).GetGenericTypeDefinition(id));
        }
        TypeId ITypeInfoProvider.GetBaseType(TypeId id) {
            return ExecuteAsyncMethod<TypeId>(() =>((ITypeInfoProviderAsync)DesignerServer).GetBaseType(id));
        }
        TypeId[] ITypeInfoProvider.GetGenericArguments(TypeId id) {
            return ExecuteAsyncMethod<TypeId[]>(() =>((ITypeInfoProviderAsync)DesignerServer).GetGenericArguments(id));
        }
        string ITypeInfoProvider.GetTypeName(TypeId id) {
            return ExecuteAsyncMethod<string>(() =>((ITypeInfoProviderAsync)DesignerServer).GetTypeName(id));
        }
        System.Reflection.TypeAttributes ITypeInfoProvider.GetTypeAttributes(TypeId id) {
            return ExecuteAsyncMethod<System.Reflection.TypeAttributes>(() =>((ITypeInfoProviderAsync)DesignerServer).GetTypeAttributes(id));
        }
        /// <summary>
        /// Each array element describes one constructor: its MethodAttributes, its
        /// CallingConventions and its parameters. Each parameter is a tuple of TypeId, string,
        /// object and ParameterAttributes, passed through exactly as the server builds it.
        /// </summary>
        Tuple<System.Reflection.MethodAttributes, System.Reflection.CallingConventions, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[] ITypeInfoProvider.GetCtors(TypeId id) {
            return ExecuteAsyncMethod<Tuple<System.Reflection.MethodAttributes, System.Reflection.CallingConventions, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[]>(() =>((ITypeInfoProviderAsync)DesignerServer).GetCtors(id));
        }
        /// <summary>
        /// Same shape as GetCtors, with a leading string and a TypeId added before the parameter
        /// array of each method.
        /// </summary>
        Tuple<string, System.Reflection.MethodAttributes, TypeId, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[] ITypeInfoProvider.GetMethods(TypeId id) {
            return ExecuteAsyncMethod<Tuple<string, System.Reflection.MethodAttributes, TypeId, Tuple<TypeId, string, object, System.Reflection.ParameterAttributes>[]>[]>(() => ((ITypeInfoProviderAsync)DesignerServer).GetMethods(id));
        }
        /// <summary>
        /// Each element carries a string, PropertyAttributes, a TypeId, an int and an AttributeInfo
        /// array, all taken from the server's reply.
        /// </summary>
        Tuple<string, System.Reflection.PropertyAttributes, TypeId, int, AttributeInfo[]>[] ITypeInfoProvider.GetProperties(TypeId id) {
            return ExecuteAsyncMethod<Tuple<string, System.Reflection.PropertyAttributes, TypeId, int, AttributeInfo[]>[]>(() =>((ITypeInfoProviderAsync)DesignerServer).GetProperties(id));
        }
        TypeId[] ITypeInfoProvider.GetInterfaces(TypeId id) {
            return ExecuteAsyncMethod<TypeId[]>(() =>((ITypeInfoProviderAsync)DesignerServer).GetInterfaces(id));
        }
        Tuple<TypeId, int> ITypeInfoProvider.GetArrayTypeDefinition(TypeId arrayTypeId) {
            return ExecuteAsyncMethod<Tuple<TypeId, int>>(() =>((ITypeInfoProviderAsync)DesignerServer).GetArrayTypeDefinition(arrayTypeId));
        }
        DesignerTypeInfo ITypeInfoProvider.GetTypeInfo(string typeName) {
            return ExecuteAsyncMethod<DesignerTypeInfo>(() =>((ITypeInfoProviderAsync)DesignerServer).GetTypeInfo(typeName));
        }
        /// <summary>
        /// No result is expected, so the non-generic ExecuteAsyncMethod overload is used, as in the
        /// Set...Async methods below.
        /// </summary>
        void ITypeInfoProvider.CollectDebugTypeInfo(string typeName, string logDir) {
            ExecuteAsyncMethod(() =>((ITypeInfoProviderAsync)DesignerServer).CollectDebugTypeInfo(typeName, logDir));
        }

        List<Tuple<int, string>> ITypeInfoProvider.GetEnumValues(TypeId id) {
            return ExecuteAsyncMethod<List<Tuple<int, string>>>(() =>((ITypeInfoProviderAsync)DesignerServer).GetEnumValues(id));
        }
        #endregion

        /// <summary>
        /// The base class takes the background service, server and logger. getProviderFunc goes
        /// only to the RemoteTypeBuilder, which also gets the same logMessage delegate. Passing
        /// this means the builder reaches the server through this wrapper's own provider members,
        /// so it works from construction onward.
        /// </summary>
        protected ExternalDesignerToolWrapperBase(DevExpress.XtraPrinting.Preview.IBackgroundService backgroundService, IDesignerServerBase designerServer, Func<IServiceProvider> getProviderFunc, Action<LogMessageType, string> logMessage)
            : base(backgroundService, designerServer, logMessage) {
            remoteTypeBuilder = new RemoteTypeBuilder(this, getProviderFunc) { LogMessage = logMessage };
        }
        /// <summary>
        /// Despite the Async suffix, the caller gets a plain bool rather than a Task.
        /// </summary>
        public bool PingAsync() {
            return ExecuteAsyncMethod<bool>(() => DesignerServer.PingAsync());
        }

        /// <summary>
        /// The path list reaches the server as passed. Like the two setters below, it has no local
        /// return value or validation.
        /// </summary>
        public void SetProjectDepsJsonFilesAsync(List<string> projectDepsFilePaths) {
            ExecuteAsyncMethod(() => DesignerServer.SetProjectDepsJsonFilesAsync(projectDepsFilePaths));
        }

        public void SetDataDirectoryAsync(string dataDirectory) {
            ExecuteAsyncMethod(() => DesignerServer.SetDataDirectoryAsync(dataDirectory));
        }

        public void SetBaseDirectoryAsync(string baseDirectory) {
            ExecuteAsyncMethod(() => DesignerServer.SetBaseDirectoryAsync(baseDirectory));
        }
        /// <summary>
        /// Returns the builder created in the constructor, never a new one.
        /// </summary>
        public RemoteTypeBuilder GetRemoteTypeBuilder() {
            return remoteTypeBuilder;
        }
    }

    /// <summary>
    /// Serves callbacks from the designer server inside the host process. Every method finishes its
    /// work synchronously and wraps the result with Task.FromResult.
    /// </summary>
    class DesignerClientImplementation : IDesignerClientWrapper {
        /// <summary>
        /// The default no-op delegate lets every trace call below run before a real logger is
        /// assigned.
        /// </summary>
        public Action<LogMessageType, string> LogMessage = (messageType, message) => { };
        /// <summary>
        /// With the default, every lookup yields null. The connection methods then return null or
        /// an empty array, and the error-container steps are skipped.
        /// </summary>
        public Func<Type, object> GetServiceFunc { get; set; } = type => { return null; };

        public string ProjectOutputDirectory { get; set; }

        /// <summary>
        /// Always reports true, so any reply at all shows the client is reachable.
        /// </summary>
        public Task<bool> PingAsync() {
            return Task.FromResult(true);
        }

        /// <summary>
        /// Returns whatever was last assigned, or null if the property was never set.
        /// </summary>
        public Task<string> GetProjectOutputDirectoryAsync() {
            return Task.FromResult(ProjectOutputDirectory);
        }

        /// <summary>
        /// Without an IConnectionStringsProvider the result is null. Otherwise, the named
        /// connection's run-time string is passed through
        /// AddDataDirectoryToLocalPathInConnectionString before it is returned, which the
        /// config-file listing below does not do.
        /// </summary>
        public Task<ConnectionStringInformation> GetConnectionStringInfoAsync(string connectionName) {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.GetConnectionStringInfoAsync: " + connectionName);
            DevExpress.Data.Entity.IConnectionStringsProvider service = GetService<DevExpress.Data.Entity.IConnectionStringsProvider>();
            if(service == null)
                return Task.FromResult<ConnectionStringInformation>(null);

            DevExpress.Data.Entity.IConnectionStringInfo connectionInfo = service.GetConnectionStringInfo(connectionName);
            ConnectionStringInformation info = new ConnectionStringInformation() {
                Name = connectionInfo.Name,
                ProviderName = connectionInfo.ProviderName,
                ConnectionString = DevExpress.DataAccess.Native.Sql.DataConnectionHelper.AddDataDirectoryToLocalPathInConnectionString(connectionInfo.RunTimeConnectionString)
            };
            return Task.FromResult(info);
        }

        /// <summary>
        /// A missing provider gives an empty array rather than null, so callers can iterate the
        /// result directly.
        /// </summary>
        public Task<ConnectionStringInformation[]> GetConfigFileConnectionsAsync() {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.GetConfigFileConnectionStringsAsync");
            DevExpress.Data.Entity.IConnectionStringsProvider service = GetService<DevExpress.Data.Entity.IConnectionStringsProvider>();
            if(service == null)
                return Task.FromResult(new ConnectionStringInformation[] { });

            var connections = service.GetConfigFileConnections();
            // The run-time connection string is copied as is here, with no data-directory
            // adjustment.
            var results = connections.Select(connection => new ConnectionStringInformation() {
                Name = connection.Name,
                ProviderName = connection.ProviderName,
                ConnectionString = connection.RunTimeConnectionString
            }).ToArray();

            return Task.FromResult(results);
        }

        /// <summary>
        /// The ?. guards against GetServiceFunc being set to null. A null lookup then casts to null
        /// for the interface types requested in this class.
        /// </summary>
        T GetService<T>() {
            return (T)GetServiceFunc?.Invoke(typeof(T));
        }

        /// <summary>
        /// The host's root component is passed to ToControlErrorData as an XtraReport, or as null
        /// when the root is not an XtraReport.
        /// </summary>
        public Task AddPreviewErrorAsync(ControlErrorDataInfo errorDataInfo) {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.AddPreviewErrorAsync: " + errorDataInfo.ControlName + " control");
            IDesignerHost host = GetService<IDesignerHost>();
            var report = host.RootComponent as DevExpress.XtraReports.UI.XtraReport;
            var errorData = errorDataInfo.ToControlErrorData(report);
            AddDiagnosticData(errorData);
            return Task.FromResult(true);
        }

        /// <summary>
        /// Script errors carry only line and column here and convert without a report reference,
        /// unlike the control-error overload.
        /// </summary>
        public Task AddPreviewErrorAsync(ScriptErrorDataInfo errorDataInfo) {
            LogMessage(LogMessageType.Trace, string.Format("DesignerClientImplementation.AddPreviewErrorAsync: scripts({0}, {1}", errorDataInfo.Line, errorDataInfo.Column));
            IDesignerHost host = GetService<IDesignerHost>();
            var errorData = errorDataInfo.ToErrorData();
            AddDiagnosticData(errorData);
            return Task.FromResult(true);
        }

        /// <summary>
        /// When no IErrorContainer service is available, the error is dropped silently, with no log
        /// entry beyond the caller's trace.
        /// </summary>
        void AddDiagnosticData(DevExpress.XtraReports.Diagnostics.ErrorData errorData) {
            var container = GetService<DevExpress.XtraReports.Diagnostics.IErrorContainer>();
            if(container != null) {
                container.Add(errorData);
            }
        }


        /// <summary>
        /// Only DesignTime-source entries are removed, so export errors stay in the container.
        /// Preview errors added above are cleared by this call.
        /// </summary>
        public Task ClearPreviewErrorsAsync() {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.ClearPreviewErrorsAsync");
            var container = GetService<DevExpress.XtraReports.Diagnostics.IErrorContainer>();
            if(container != null) {
                container.RemoveRange(DevExpress.XtraReports.Diagnostics.ErrorSource.DesignTime);
            }
            return Task.FromResult(true);
        }

        /// <summary>
        /// Export errors go through the same AddDiagnosticData path as preview errors. They are
        /// removed separately by ClearExportErrorsAsync.
        /// </summary>
        public Task AddExportErrorAsync(ErrorDataInfo errorDataInfo) {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.AddExportErrorAsync");
            IDesignerHost host = GetService<IDesignerHost>();
            var errorData = errorDataInfo.ToErrorData();
            AddDiagnosticData(errorData);
            return Task.FromResult(true);
        }

        /// <summary>
        /// Mirrors ClearPreviewErrorsAsync but removes only Export-source entries, leaving
        /// design-time errors in place.
        /// </summary>
        public Task ClearExportErrorsAsync() {
            LogMessage(LogMessageType.Trace, "DesignerClientImplementation.ClearExportErrorsAsync");
            var container = GetService<DevExpress.XtraReports.Diagnostics.IErrorContainer>();
            if(container != null) {
                container.RemoveRange(DevExpress.XtraReports.Diagnostics.ErrorSource.Export);
            }
            return Task.FromResult(true);
        }
    }

}
