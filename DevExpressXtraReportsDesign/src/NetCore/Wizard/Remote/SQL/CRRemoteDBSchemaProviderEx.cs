using System;
using DevExpress.DataAccess.Sql;
using DevExpress.Xpo.DB;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.SchemaProviders;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote.SQL {
    class CRRemoteDBSchemaProviderEx : IDBSchemaProviderEx, IDBSchemaProvider {
        readonly Func<IDesignerServerWrapper> getServer;
        readonly IDBSchemaProviderEx localProviderEx;
        readonly IDBSchemaProvider localProvider;
        public CRRemoteDBSchemaProviderEx(IDesignerServerWrapper server, IDBSchemaProviderEx localProviderEx, IDBSchemaProvider localProvider)
            : this(() => server, localProviderEx, localProvider) {
        }
        public CRRemoteDBSchemaProviderEx(Func<ExternalDesignerToolLauncher> getLauncher, IDBSchemaProviderEx localProviderEx, IDBSchemaProvider localProvider)
            : this(() => getLauncher()?.ExternalDesignerToolWrapper, localProviderEx, localProvider) {
        }
        CRRemoteDBSchemaProviderEx(Func<IDesignerServerWrapper> getServer, IDBSchemaProviderEx localProviderEx, IDBSchemaProvider localProvider) {
            this.getServer = getServer;
            this.localProviderEx = localProviderEx;
            this.localProvider = localProvider ?? localProviderEx as IDBSchemaProvider;
        }
        T Remote<T>(SqlDataConnection connection, Func<IDesignerServerWrapper, int, T> action, Func<T> local) {
            var server = getServer();
            if(server == null || connection == null)
                return local();
            IRemoteDbConnectionsService connections = server;
            int id = connections.CreateConnection(connection.ProviderKey, connection.CreateConnectionString(false), AutoCreateOption.SchemaAlreadyExists);
            try {
                connections.OpenConnection(id);
                return action(server, id);
            } finally {
                connections.CloseConnection(id);
            }
        }
        public DBTable[] GetTables(SqlDataConnection connection, params string[] tableList) {
            return Remote(connection, (s, id) => ((IRemoteDBSchemaProvider)s).GetTables(id, tableList), () => localProviderEx?.GetTables(connection, tableList) ?? new DBTable[0]);
        }
        public DBTable[] GetViews(SqlDataConnection connection, params string[] viewList) {
            return Remote(connection, (s, id) => ((IRemoteDBSchemaProvider)s).GetViews(id, viewList), () => localProviderEx?.GetViews(connection, viewList) ?? new DBTable[0]);
        }
        public DBStoredProcedure[] GetProcedures(SqlDataConnection connection, params string[] procedureList) {
            return Remote(connection, (s, id) => ((IRemoteDBSchemaProvider)s).GetProcedures(id, procedureList), () => localProviderEx?.GetProcedures(connection, procedureList) ?? new DBStoredProcedure[0]);
        }
        public void LoadColumns(SqlDataConnection connection, params DBTable[] tables) {
            var loaded = Remote(connection, (s, id) => ((IRemoteDBSchemaProvider)s).LoadColumns(id, tables), () => { localProviderEx?.LoadColumns(connection, tables); return tables; });
            for(int i = 0; i < tables.Length && loaded != null && i < loaded.Length; i++) {
                if(ReferenceEquals(tables[i], loaded[i]))
                    continue;
                tables[i].Columns.Clear();
                tables[i].Columns.AddRange(loaded[i].Columns);
            }
        }
        public DBSchema GetSchema(SqlDataConnection connection, SchemaLoadingMode schemaLoadingMode) {
            return Remote(connection, (s, id) => ((IRemoteDBSchemaProvider)s).GetSchema(id, schemaLoadingMode), () => localProvider?.GetSchema(connection, schemaLoadingMode) ?? new DBSchema());
        }
    }
}
