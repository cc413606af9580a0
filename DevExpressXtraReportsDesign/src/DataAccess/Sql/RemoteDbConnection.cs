/*
 * Implements IDbConnection as a proxy: the real connection lives in a remote designer service and
 * is addressed by the integer ConnectionId. Each constructor asks that service to create the
 * connection and stores the returned id, or -1 when no service can be reached. Properties and
 * Open/Close forward the id on each call. When the service is missing they fall back to an empty
 * connection string, a Closed state and a null database. Transactions and ChangeDatabase throw
 * NotSupportedException, and CreateCommand returns a StubDbCommand that runs nothing against any
 * database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using DevExpress.Utils;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;
using DevExpress.Xpo.DB;

namespace DevExpress.XtraReports.Design.DataAccess.Sql {
    public class RemoteDbConnection : IDbConnection {

        Func<IServiceProvider> GetServiceProvider = null;

        /// <summary>
        /// Starts at int.MinValue, but both constructors overwrite it: with the remote id, or with
        /// -1 when the service is unavailable.
        /// </summary>
        public int ConnectionId { get; set; } = int.MinValue;

        internal IDesignerServerWrapper GetRemoteDesignerService() {
            var service = GetServiceProvider()?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher;
            return service?.ExternalDesignerToolWrapper;
        }

        IRemoteDbConnectionsService GetRemoteDbConnectionsService() {
            // Compiles without a cast, so IDesignerServerWrapper converts implicitly to
            // IRemoteDbConnectionsService; a null wrapper gives a null service.
            return GetRemoteDesignerService(); 
        }

        public RemoteDbConnection(string providerKey, string connectionString, Func<IServiceProvider> getServiceProvider) {
            this.GetServiceProvider = getServiceProvider;
            // Connections opened from a connection string always use
            // AutoCreateOption.SchemaAlreadyExists.
            ConnectionId = GetRemoteDbConnectionsService()?.CreateConnection(providerKey, connectionString, AutoCreateOption.SchemaAlreadyExists) ?? -1;
        }

        /// <summary>
        /// Variant for a provider key plus named parameters, where the caller picks the
        /// AutoCreateOption.
        /// </summary>
        public RemoteDbConnection(string providerKey, Dictionary<string, string> parameters, AutoCreateOption autoCreateOption, Func<IServiceProvider> getServiceProvider) {
            this.GetServiceProvider = getServiceProvider;
            ConnectionId = GetRemoteDbConnectionsService()?.CreateConnectionByParameters(providerKey, parameters, autoCreateOption) ?? -1;
        }

        public string ConnectionString {
            get { return GetRemoteDbConnectionsService()?.GetConnectionString(ConnectionId) ?? string.Empty; }
            // Without a service, the assignment is dropped silently.
            set { GetRemoteDbConnectionsService()?.SetConnectionString(ConnectionId, value); }
        }

        public int ConnectionTimeout {
            // Fixed value; no remote call is made.
            get { return 30; }
        }

        public string Database {
            get { return GetRemoteDbConnectionsService()?.DbConnectionGetDatabase(ConnectionId); }
        }

        public ConnectionState State {
            get { return GetRemoteDbConnectionsService()?.GetConnectionState(ConnectionId) ?? ConnectionState.Closed; }
        }

        public IDbTransaction BeginTransaction() {
            throw new NotSupportedException();
        }

        public IDbTransaction BeginTransaction(IsolationLevel il) {
            throw new NotSupportedException();
        }

        public void ChangeDatabase(string databaseName) {
            throw new NotSupportedException();
        }

        public void Open() {
            GetRemoteDbConnectionsService()?.OpenConnection(ConnectionId);
        }

        public void Close() {
            GetRemoteDbConnectionsService()?.CloseConnection(ConnectionId);
        }

        public IDbCommand CreateCommand() {
            // The stub is created without this connection attached: its Connection property stays
            // null.
            return new StubDbCommand();
        }

        /// <summary>
        /// Does nothing, so the remote connection is released only through Close.
        /// </summary>
        public void Dispose() {
        }
    }

    /// <summary>
    /// IDbCommand whose setters just store values. Execution never reaches a database: it returns
    /// -1, null or an empty stub reader.
    /// </summary>
    public class StubDbCommand : IDbCommand {

        public StubDbCommand() { }

        public IDbConnection Connection { get; set; }

        public IDbTransaction Transaction { get; set; }

        public string CommandText { get; set; }

        public int CommandTimeout { get; set; }

        public CommandType CommandType { get; set; }

        public IDataParameterCollection Parameters {
            // Returns null, not a collection; CreateParameter below also returns null.
            get { return null; }
        }

        public UpdateRowSource UpdatedRowSource {
            get { throw new NotSupportedException(); }
            set { throw new NotSupportedException(); }
        }

        public void Cancel() {
        }

        public IDbDataParameter CreateParameter() {
            return null;
        }

        public void Dispose() {
        }

        public int ExecuteNonQuery() {
            return -1;
        }

        public IDataReader ExecuteReader() {
            // Both ExecuteReader overloads return a new StubDataReader and ignore the command text
            // and behavior.
            return new StubDataReader();
        }

        public IDataReader ExecuteReader(CommandBehavior behavior) {
            return new StubDataReader();
        }

        public object ExecuteScalar() {
            return null;
        }

        public void Prepare() {
        }
    }
}
