/*
 * Forwards designer-side service calls to the designer server object held by the base class. Each
 * method, whether an explicit interface implementation or a public one, wraps one call on
 * DesignerServer (cast to the async interface for that service) in a lambda. It passes that lambda
 * to the inherited ExecuteAsyncMethod along with the call's name, a timeout and a boolean flag,
 * and returns what the helper yields. The timeout is one of three values: a literal 10000, a
 * literal 20000, or dataSourceRequestTimeout, which the constructor computes once from the
 * designer settings. Apart from that field and the inherited server reference, the class keeps no
 * state.
 */
using System;
using System.Collections.Generic;
using System.Data;
using DevExpress.Data.Filtering;
using DevExpress.DataAccess;
using DevExpress.DataAccess.Native;
using DevExpress.DataAccess.Native.Data;
using DevExpress.DataAccess.Sql;
using DevExpress.Utils.Frames;
using DevExpress.XtraReports.Design.Native;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.SchemaProviders;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Design.VSCore.WizardServices;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;
using DevExpress.XtraPrinting.Preview;
using DevExpress.Xpo.DB;
using DevExpress.Xpo.DB.Helpers;

namespace DevExpress.XtraReports.Design.Communication {
    /// <summary>
    /// Implements the remote custom-function, custom-control, report-wizard, MongoDB,
    /// database-connection, schema, columnar-data, data-source-wizard and type-name services by
    /// delegation only. Many members are explicit interface implementations, so callers reach them
    /// only through a reference typed as the matching interface, not through an
    /// ExternalDesignerToolWrapper variable.
    /// </summary>
    class ExternalDesignerToolWrapper :
        ExternalDesignerToolWrapperBase,
        IDesignerServerWrapper {
        /// <summary>
        /// Timeout given to ExecuteAsyncMethod for the calls that touch data or schema, such as
        /// table, view and procedure lists, column loading, EF schema and MongoDB collection
        /// queries. It is readonly and set once in the constructor, so settings changed after
        /// construction do not reach an existing wrapper.
        /// </summary>
        readonly int dataSourceRequestTimeout;

        /// <summary>
        /// The four custom-function calls all use the fixed 10000 timeout and pass false as the
        /// flag. The remote call is identified only by the name string and the hash passed in; this
        /// class does not check the hash.
        /// </summary>
        List<CustomFunctionInfo> IRemoteCustomFunctionService.LoadCustomFunctions() {
            return ExecuteAsyncMethod(
                () => ((IRemoteCustomFunctionServiceAsync) DesignerServer).LoadCustomFunctions(),
                "LoadCustomFunctions",
                10000,
                false
            );
        }
        bool IRemoteCustomFunctionService.CustomFunctionIsValidOperandType(int functionHash, int operandIndex, int operandCount, string typeName) {
            return ExecuteAsyncMethod(
                () => ((IRemoteCustomFunctionServiceAsync) DesignerServer).CustomFunctionIsValidOperandType(functionHash, operandIndex, operandCount, typeName),
                "CustomFunctionIsValidOperandType",
                10000,
                false
            );
        }
        string IRemoteCustomFunctionService.CustomFunctionGetResultType(int functionHash, string[] operandTypeNames) {
            return ExecuteAsyncMethod(
                () => ((IRemoteCustomFunctionServiceAsync) DesignerServer).CustomFunctionGetResultType(functionHash, operandTypeNames),
                "CustomFunctionGetResultType",
                10000,
                false
            );
        }
        string IRemoteCustomFunctionService.CustomFunctionFormat(int functionHash, string providerTypeName, string[] operands) {
            return ExecuteAsyncMethod(
                () => ((IRemoteCustomFunctionServiceAsync) DesignerServer).CustomFunctionFormat(functionHash, providerTypeName, operands),
                "CustomFunctionFormat",
                10000,
                false
            );
        }
        /// <summary>
        /// Custom-control calls follow the same pattern as the custom-function calls: a 10000
        /// timeout and false as the flag. The ControlStateInfo and dpi values are forwarded
        /// unchanged. The byte arrays returned by the server are handed straight back to the
        /// caller.
        /// </summary>
        byte[] ICustomControlService.GetBrickImage(ControlStateInfo controlState, int dpi) {
            return ExecuteAsyncMethod(
                () => ((ICustomControlServiceAsync) DesignerServer).GetBrickImage(controlState, dpi),
                "GetBrickImage",
                10000,
                false
            );
        }
        int ICustomControlService.GetSelectionRules(ControlStateInfo controlState) {
            return ExecuteAsyncMethod(
                () => ((ICustomControlServiceAsync) DesignerServer).GetSelectionRules(controlState),
                "GetSelectionRules",
                10000,
                false
            );
        }
        byte[] ICustomControlService.GetUpdatedState(ControlStateInfo controlState, string propertyPath, string value) {
            return ExecuteAsyncMethod(
                () => ((ICustomControlServiceAsync) DesignerServer).GetUpdatedState(controlState, propertyPath, value),
                "GetUpdatedState",
                10000,
                false
            );
        }
        CustomControlToolboxInfo[] ICustomControlService.GetCustomControlToolboxInfos() {
            return ExecuteAsyncMethod(
                () => ((ICustomControlServiceAsync) DesignerServer).GetCustomControlToolboxInfos(),
                "GetCustomControlToolboxInfos",
                10000,
                false
            );
        }

        /// <summary>
        /// Hides the base property with the narrower IDesignerServer type by casting
        /// base.DesignerServer. Every forwarding lambda reads this property when it runs and then
        /// casts the result again to a specific async interface. If the server object does not
        /// implement that interface, the explicit cast throws InvalidCastException inside the
        /// lambda.
        /// </summary>
        protected new IDesignerServer DesignerServer {
            get { return (IDesignerServer) base.DesignerServer; }
        }

        /// <summary>
        /// Like the custom-function calls, this uses 10000 and false. The solutionTypes array goes
        /// to the server as given.
        /// </summary>
        DesignerTypeInfo[] IRemoteReportWizardService.GetReportTypeInfos(string[] solutionTypes) {
            return ExecuteAsyncMethod(
                () => ((IRemoteReportWizardServiceAsync) DesignerServer).GetReportTypeInfos(solutionTypes),
                "GetReportTypeInfos",
                10000,
                false
            );
        }
        /// <summary>
        /// The MongoDB group switches to the 20000 timeout. Except for MongoDBGetConnectionString
        /// and ValidateMongoDBConnectionString, every call in the group passes true as the flag.
        /// </summary>
        public bool CheckMongoDBDependency() {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CheckMongoDBDependency(),
                "CheckMongoDBDependency",
                20000,
                true
            );

            return res;
        }
        /// <summary>
        /// blackoutCredentials is forwarded unchanged. Any masking of credentials in the returned
        /// string happens on the server, not in this class.
        /// </summary>
        public string MongoDBGetConnectionString(string xmlParameters, bool blackoutCredentials) {
            return ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).MongoDBGetConnectionString(xmlParameters, blackoutCredentials),
                "MongoDBGetConnectionString",
                20000,
                false
            );
        }
        public string ValidateMongoDBConnectionString(string connectionString) {
            return ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).ValidateMongoDBConnectionString(connectionString),
                "ValidateMongoDBConnectionString",
                20000,
                false
            );
        }
        /// <summary>
        /// Returns the int produced by the server. The int identifiers taken by the later MongoDB
        /// methods are opaque here: they are forwarded unchanged and this class never validates
        /// them.
        /// </summary>
        public int CreateMongoDBClient(string connectionString) {
            return ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CreateMongoDBClient(connectionString),
                "CreateMongoDBClient",
                20000,
                true
            );
        }
        public int CreateMongoDBClientByParameters(string xmlParameters) {
            return ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CreateMongoDBClientByParameters(xmlParameters),
                "CreateMongoDBClientByParameters",
                20000,
                true
            );
        }
        /// <summary>
        /// Nothing comes back, but ExecuteAsyncMethod is still awaited through the same helper. The
        /// call therefore blocks, or times out, just as the value-returning calls do.
        /// </summary>
        public void CloseMongoDBClient(int connectionId) {
            ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CloseMongoDBClient(connectionId),
                "CloseMongoDBClient",
                20000,
                true
            );
        }
        public void CheckMongoDBConnection(int connectionId) {
            ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CheckMongoDBConnection(connectionId),
                "CheckMongoDBConnection",
                20000,
                true
            );
        }
        public List<string> MongoDBListDatabaseNames(int connectionId) {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).MongoDBListDatabaseNames(connectionId),
                "MongoDBListDatabaseNames",
                20000,
                true
            );

            return res;
        }
        public int CreateMongoDBDatabase(int connectionId, string databaseName) {
            return ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).CreateMongoDBDatabase(connectionId, databaseName),
                "CreateMongoDBDatabase",
                20000,
                true
            );
        }
        /// <summary>
        /// Unlike the MongoDB calls above it, this call and the next use dataSourceRequestTimeout
        /// instead of 20000. Listing collections and resolving element types are governed by the
        /// user setting. For example, a setting of 60 gives 60000 here rather than 20000.
        /// </summary>
        public List<string> MongoDBListCollectionNames(int databaseId) {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).MongoDBListCollectionNames(databaseId),
                "MongoDBListCollectionNames",
                dataSourceRequestTimeout,
                true
            );

            return res;
        }
        public string MongoDBDatabaseGetCollectionElementType(int databaseId, string databaseName) {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteMongoDBServiceAsync) DesignerServer).MongoDBDatabaseGetCollectionElementType(databaseId, databaseName),
                "MongoDBDatabaseGetCollectionElementType",
                dataSourceRequestTimeout,
                true
            );

            return res;
        }
        #region RemoteDBConnectionsService
        /// <summary>
        /// Every connection-management call in this region uses 20000 and true. The providerKey,
        /// connection string and AutoCreateOption are passed through untouched, and the int
        /// connection id returned by the server is what the other members of this region expect.
        /// </summary>
        int IRemoteDbConnectionsService.CreateConnection(string providerKey, string connectionString, AutoCreateOption autoCreateOption) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).CreateConnection(providerKey, connectionString, autoCreateOption),
                "CreateConnection",
                20000,
                true
            );
        }
        /// <summary>
        /// The parameters dictionary is forwarded as the same reference, and this class does not
        /// inspect its keys.
        /// </summary>
        int IRemoteDbConnectionsService.CreateConnectionByParameters(string providerKey, Dictionary<string, string> parameters, AutoCreateOption autoCreateOption) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).CreateConnectionByParameters(providerKey, parameters, autoCreateOption),
                "CreateConnectionByParameters",
                20000,
                true
            );
        }
        string IRemoteDbConnectionsService.GetConnectionString(int connectionId) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).GetConnectionString(connectionId),
                "GetConnectionString",
                20000,
                true
            );
        }
        void IRemoteDbConnectionsService.SetConnectionString(int connectionId, string connectionString) {
            ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).SetConnectionString(connectionId, connectionString),
                "SetConnectionString",
                20000,
                true
            );
        }
        /// <summary>
        /// The value is the System.Data.ConnectionState reported by the server for that id. This
        /// class keeps no local copy of connection state.
        /// </summary>
        ConnectionState IRemoteDbConnectionsService.GetConnectionState(int connectionId) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).GetConnectionState(connectionId),
                "GetConnectionState",
                20000,
                true
            );
        }
        void IRemoteDbConnectionsService.OpenConnection(int connectionId) {
            ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).OpenConnection(connectionId),
                "OpenConnection",
                20000,
                true
            );
        }
        void IRemoteDbConnectionsService.CloseConnection(int connectionId) {
            ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).CloseConnection(connectionId),
                "CloseConnection",
                20000,
                true
            );
        }
        string IRemoteDbConnectionsService.DbConnectionGetDatabase(int connectionId) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).DbConnectionGetDatabase(connectionId),
                "DbConnectionGetDatabase",
                20000,
                true
            );
        }
        /// <summary>
        /// Server, port, user, password and extra arguments are forwarded exactly as received. No
        /// connection id is involved, so this call can run before any connection has been created.
        /// </summary>
        string[] IRemoteDbConnectionsService.GetDatabases(string providerKey, string server, int port, string userId, string password, string[] additionalArgs) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).GetDatabases(providerKey, server, port,  userId, password, additionalArgs),
                "GetDatabases",
                20000,
                true
            );
        }
        #endregion

        #region RemoteDBSchemaProvider
        /// <summary>
        /// Every schema-provider call uses dataSourceRequestTimeout, because loading tables, views,
        /// procedures, columns or a whole schema can take as long as the user has configured. All
        /// of them pass true.
        /// </summary>
        DBTable[] IRemoteDBSchemaProvider.GetTables(int connectionId, string[] tableList) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).GetTables(connectionId, tableList),
                "GetTables",
                dataSourceRequestTimeout,
                true
            );
        }
        DBTable[] IRemoteDBSchemaProvider.GetViews(int connectionId, string[] viewList) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).GetViews(connectionId, viewList),
                "GetViews",
                dataSourceRequestTimeout,
                true
            );
        }
        DBStoredProcedure[] IRemoteDBSchemaProvider.GetProcedures(int connectionId, string[] procedureList) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).GetProcedures(connectionId, procedureList),
                "GetProcedures",
                dataSourceRequestTimeout,
                true
            );
        }
        /// <summary>
        /// The tables array the caller supplies is sent to the server. The array returned is
        /// whatever the server sends back, and it is not merged into the argument here.
        /// </summary>
        DBTable[] IRemoteDBSchemaProvider.LoadColumns(int connectionId, DBTable[] tables) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).LoadColumns(connectionId, tables),
                "LoadColumns",
                dataSourceRequestTimeout,
                true
            );
        }
        DBSchema IRemoteDBSchemaProvider.GetSchema(int connectionId, SchemaLoadingMode schemaLoadingMode) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).GetSchema(connectionId, schemaLoadingMode),
                "GetSchema",
                dataSourceRequestTimeout,
                true
            );
        }
        /// <summary>
        /// The QueryParameter array and ConnectionOptions go to the server unchanged, and the
        /// result set describes the procedure's output as the server reports it.
        /// </summary>
        DBStoredProcedureResultSet IRemoteDBSchemaProvider.GetStoredProcedureTableSchema(int connectionId, string procedureName, QueryParameter[] parameters, ConnectionOptions connectionOptions) {
            return ExecuteAsyncMethod(
                () => ((IRemoteDBSchemaProviderAsync) DesignerServer).GetStoredProcedureTableSchema(connectionId, procedureName, parameters, connectionOptions),
                "GetStoredProcedureTableSchema",
                dataSourceRequestTimeout,
                true
            );
        }
        #endregion

        #region ColumnarDataLoader
        /// <summary>
        /// The cancellation token is handed to ExecuteAsyncMethod only. The remote SelectData
        /// signature takes no token, so cancellation is observed by the helper, not by the server
        /// call itself. Unlike the schema calls, this one uses the fixed 20000 timeout.
        /// </summary>
        public ColumnarData SelectData(int connectionId, System.Threading.CancellationToken cancellationToken, Query query, ColumnDescription[] columns, ConnectionOptions connectionOptions) {
            return ExecuteAsyncMethod(
                () => ((IRemoteColumnarDataLoaderAsync) DesignerServer).SelectData(connectionId, query, columns, connectionOptions),
                "SelectData",
                20000,
                true,
                cancellationToken
            );
        }
        /// <summary>
        /// Unlike SelectData, this overload takes no cancellation token, so only the 20000 timeout
        /// bounds the wait.
        /// </summary>
        public ColumnDescription[] SelectSchema(int connectionId, Query query, string[] columns, ConnectionOptions connectionOptions) {
            return ExecuteAsyncMethod(
                () => ((IRemoteColumnarDataLoaderAsync) DesignerServer).SelectSchema(connectionId, query, columns, connectionOptions),
                "SelectSchema",
                20000,
                true
            );
        }
        /// <summary>
        /// Because of params, a call with no trailing operands sends an empty array, not null. As
        /// in SelectData, the token reaches only ExecuteAsyncMethod.
        /// </summary>
        public ColumnarData ExecuteStoredProcedure(int connectionId, System.Threading.CancellationToken cancellationToken, string sprocName, ConnectionOptions connectionOptions, params OperandParameter[] parameters) {
            return ExecuteAsyncMethod(
                () => ((IRemoteColumnarDataLoaderAsync) DesignerServer).ExecuteStoredProcedure(connectionId, sprocName, connectionOptions, parameters),
                "ExecuteStoredProcedure",
                20000,
                true,
                cancellationToken
            );
        }
        /// <summary>
        /// columnCount is forwarded to the server along with the query and options, and the nested
        /// lists returned are passed back as is.
        /// </summary>
        public List<List<string>> ColumnarDataLoaderReadColumn(int connectionId, Query query, ConnectionOptions connectionOptions, int columnCount) {
            return ExecuteAsyncMethod(
                () => ((IRemoteColumnarDataLoaderAsync) DesignerServer).ColumnarDataLoaderReadColumn(connectionId, query, connectionOptions, columnCount),
                "ColumnarDataLoaderReadColumn",
                20000,
                true
            );
        }
        /// <summary>
        /// This method and the two after it sit in the columnar-data region, yet they cast to
        /// IRemoteDbConnectionsServiceAsync. They share the 20000 timeout and true flag of the
        /// connection calls.
        /// </summary>
        public string OracleConnectionProviderGetCurrentUser(int connectionId) {
            var user = ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).OracleConnectionProviderGetCurrentUser(connectionId),
                "OracleConnectionProviderGetCurrentUser",
                20000,
                true
            );

            return user;
        }
        public bool OracleConnectionProviderCheckSysUsers(int connectionId) {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).OracleConnectionProviderCheckSysUsers(connectionId),
                "OracleConnectionProviderCheckSysUsers",
                20000,
                true
            );

            return res;
        }
        /// <summary>
        /// ConnectionOptions is forwarded together with the id. The boolean answer comes entirely
        /// from the server.
        /// </summary>
        public bool MySqlConnectionIsCaseSensitive(int connectionId, ConnectionOptions connectionOptions) {
            var res = ExecuteAsyncMethod(
                () => ((IRemoteDbConnectionsServiceAsync) DesignerServer).MySqlConnectionIsCaseSensitive(connectionId, connectionOptions),
                "MySqlConnectionIsCaseSensitive",
                20000,
                true
            );

            return res;
        }
        #endregion ColumnarDataLoader


        /// <summary>
        /// The base constructor stores the background service, server, provider factory and logger
        /// before this body runs, so the forwarding methods can depend on them. The body then
        /// computes the only field declared here.
        /// </summary>
        public ExternalDesignerToolWrapper(IBackgroundService backgroundService, IDesignerServer designerServer, Func<IServiceProvider> getProviderFunc, Action<LogMessageType, string> logMessage)
            : base(backgroundService, designerServer, getProviderFunc, logMessage) {
            // A new settings manager is created and loaded on every construction. Its settings are
            // read once, and the manager is not kept afterwards.
            var settingsManager = new DesignerSettingsManager();
            settingsManager.LoadSettings();

            // The configured value is multiplied by 1000 to bring it to the same scale as the
            // 10000 and 20000 literals. For example, a setting of 30 yields 30000.
            dataSourceRequestTimeout = settingsManager.Settings.DataSourceRequestTimeout * 1000;
        }

        /// <summary>
        /// Returns this instance, so callers can reach the explicit IDataSourceWizardService
        /// members below, which are not visible on the class type.
        /// </summary>
        public IDataSourceWizardService GetDataSourceWizardService() {
            return this;
        }
        /// <summary>
        /// Data-source wizard calls mostly use 10000 and true. GetEFDBSchema and
        /// GetEFStoredProcedures use dataSourceRequestTimeout instead, and GetTypeCtors passes
        /// false.
        /// </summary>
        DesignerTypeInfo[] IDataSourceWizardService.GetTypeInfos(string[] typeNames) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetTypeInfos(typeNames),
                "GetTypeInfos",
                10000,
                true
            );
        }
        bool IDataSourceWizardService.OpenEFConnection(EFConnectionParametersInfo parametersInfo) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).OpenEFConnection(parametersInfo),
                "OpenEFConnection",
                10000,
                true
            );
        }
        /// <summary>
        /// The EF schema is returned as raw bytes from the server. Because schema extraction
        /// depends on the data source, it uses the configurable timeout.
        /// </summary>
        byte[] IDataSourceWizardService.GetEFDBSchema(EFConnectionParametersInfo parametersInfo) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetEFDBSchema(parametersInfo),
                "GetEFDBSchema",
                dataSourceRequestTimeout,
                true
            );
        }
        bool IDataSourceWizardService.TypeHasBindableMembers(string typeName) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).TypeHasBindableMembers(typeName),
                "TypeHasBindableMembers",
                10000,
                true
            );
        }
        RemotePropertyInfo[] IDataSourceWizardService.GetTypeProperties(string typeName) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetTypeProperties(typeName),
                "GetTypeProperties",
                10000,
                true
            );
        }
        RemoteMethodInfo[] IDataSourceWizardService.GetTypeMethods(string typeName) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetTypeMethods(typeName),
                "GetTypeMethods",
                10000,
                true
            );
        }
        /// <summary>
        /// This is the only wizard call here that passes false as the flag. Its timeout matches the
        /// neighbouring type-inspection calls.
        /// </summary>
        RemoteCtorInfo[] IDataSourceWizardService.GetTypeCtors(string typeName) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetTypeCtors(typeName),
                "GetTypeCtors",
                10000,
                false
            );
        }
        RemoteMethodInfo[] IDataSourceWizardService.GetEFStoredProcedures(string typeName) {
            return ExecuteAsyncMethod(
                () => ((IDataSourceWizardServiceAsync) DesignerServer).GetEFStoredProcedures(typeName),
                "GetEFStoredProcedures",
                dataSourceRequestTimeout,
                true
            );
        }

        /// <summary>
        /// Uses 10000 and false. The options string is sent to the server unparsed, and the
        /// type-name array returned is passed through directly.
        /// </summary>
        string[] ICollectionDataSourceTypeNamesProvider.GetObjectTypeNames(string options) {
            return ExecuteAsyncMethod(
                () => ((ICollectionDataSourceTypeNamesProviderAsync)DesignerServer).GetObjectTypeNames(options),
                "GetObjectTypeNames",
                10000,
                false
            );
        }
    }
}
