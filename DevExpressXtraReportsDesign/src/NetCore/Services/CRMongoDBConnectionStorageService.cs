/*
 * Collects MongoDB connections from two configuration sources for the report designer and saves
 * new ones through a connection storage service. GetAllConnections rebuilds the list on every
 * query: entries from the VS connection strings service are read first, then those from the .NET
 * Core appsettings provider. When a name repeats, the first entry found wins. When a remote
 * designer server is reachable through ExternalDesignerToolLauncher, each connection string is
 * checked by that server; otherwise MongoDBConfigurationHelper builds the connections locally.
 */
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;
using System.Linq;
using DevExpress.Utils.Design;
using DevExpress.Utils.Design.NetCore;
using System.Collections.Generic;
using DevExpress.DataAccess.Native.MongoDB;
using DevExpress.DataAccess.MongoDB;
using DevExpress.DataAccess.Native;
using DevExpress.DataAccess.Wizard.Services;
using System;

namespace DevExpress.XtraReports.Design.NetCore.Services {

	public class CRMongoDBConnectionStorageService : IMongoDBConnectionStorageService {
		private readonly DevExpress.Data.Entity.IConnectionStringsProvider appSettingsProvider;
		private readonly DevExpress.Data.Entity.IConnectionStringsProvider appConfigProvider;
		private readonly IConnectionStorageService connectionStorageService;
		private readonly System.IServiceProvider serviceProvider;
		public CRMongoDBConnectionStorageService(System.IServiceProvider serviceProvider) {
			// Uses the host's IConnectionStorageService if one is registered, otherwise a new
			// CRConnectionStorageService.
			this.connectionStorageService = GetConnectionStorageService(serviceProvider);
			this.appSettingsProvider = new NetCoreConnectionStringsProvider(serviceProvider);
			this.appConfigProvider = new VSConnectionStringsService(serviceProvider);
			this.serviceProvider = serviceProvider;
		}
		public bool CanSaveConnection { get { return true; } }
		public bool ContainsConnection(string connectionName) {
			return GetAllConnections().ContainsKey(connectionName);
		}
		public IEnumerable<MongoDBDataConnection> GetConnections() {
			return GetAllConnections().Values;
		}
		public void SaveConnection(string connectionName, MongoDBDataConnection dataConnection, bool saveCredentials) {
			connectionStorageService.SaveConnection(connectionName, dataConnection, saveCredentials);
		}
		Dictionary<string, MongoDBDataConnection> GetAllConnections() {
			Dictionary<string, MongoDBDataConnection> result = new Dictionary<string, MongoDBDataConnection>();
			var vsInfos = appConfigProvider.GetConfigFileConnections();
			var appInfos = appSettingsProvider.GetConfigFileConnections();
			AddMongoDBConnectionStrings(result, vsInfos, false);
			// Appsettings entries are wrapped only when the first source produced at least one
			// connection. Example: app config has "A" and appsettings has "B", so B is listed as
			// "B (from appsettings.json)". With an empty app config, B keeps its plain name.
			AddMongoDBConnectionStrings(result, appInfos, result.Any());
			return result;
		}
		void AddMongoDBConnectionStrings(Dictionary<string, MongoDBDataConnection> result, DevExpress.Data.Entity.IConnectionStringInfo[] infos, bool wrapConnection) {
            var serverMongoDBService = GetRemoteDesignerService();
			List<MongoDBDataConnection> mongoDBConnections = new List<MongoDBDataConnection>();
			// Without a remote server, parsing and filtering are left to the local configuration
			// helper.
			if (serverMongoDBService == null) {
				mongoDBConnections = MongoDBConfigurationHelper.GetConnections(infos);
			} else {
				foreach (var info in infos) {
					MongoDBDataConnection connection;
					if (this.TryCreateMongoDBDataConnection(info, out connection)) {
						mongoDBConnections.Add(connection);
					}
				}
			}
			foreach (var item in mongoDBConnections) {
				// Because the VS config source is added first, its entry keeps a name that also
				// appears in appsettings, and the later one is dropped.
				if (!result.ContainsKey(item.Name)) {
					result.Add(item.Name, wrapConnection ? new AppSettingsMongoDBConnection(item) : item);
				}
			}
		}
		bool TryCreateMongoDBDataConnection(DevExpress.Data.Entity.IConnectionStringInfo connectionsInfo, out MongoDBDataConnection connection) {
            var serverMongoDBService = GetRemoteDesignerService();
			connection = null;
			// An empty provider name is accepted; any other provider than "MongoDBProvider" is
			// skipped.
			if (!string.IsNullOrWhiteSpace(connectionsInfo.ProviderName) && connectionsInfo.ProviderName != "MongoDBProvider") {
				return false;
			}
			if (string.IsNullOrWhiteSpace(connectionsInfo.RunTimeConnectionString)) {
				return false;
			}
			if (!connectionsInfo.RunTimeConnectionString.StartsWith("mongodb://", StringComparison.InvariantCultureIgnoreCase) && !connectionsInfo.RunTimeConnectionString.StartsWith("mongodb+srv://", StringComparison.InvariantCultureIgnoreCase)) {
				return false;
			}
			string connectionString;
			try {
				// Any exception from the remote check just skips this entry. The string returned
				// by the server, not the raw one, is what the connection is built from.
				connectionString = ((IRemoteMongoDBService)serverMongoDBService).ValidateMongoDBConnectionString(connectionsInfo.RunTimeConnectionString);
			} catch {
				return false;
			}
			if (string.IsNullOrEmpty(connectionString)) {
				return false;
			}
			connection = new MongoDBDataConnection(connectionString) { Name = connectionsInfo.Name, StoreConnectionNameOnly = true };
			return true;
		}
		IConnectionStorageService GetConnectionStorageService(IServiceProvider serviceProvider) {
			IConnectionStorageService result = (IConnectionStorageService)serviceProvider.GetService(typeof(IConnectionStorageService));
			return result ?? new CRConnectionStorageService(serviceProvider);
		}
		/// <summary>
		/// Returns null when there is no service provider, no launcher, or no wrapper; callers
		/// treat null as local mode.
		/// </summary>
		IDesignerServerWrapper GetRemoteDesignerService() {
			var vsi = serviceProvider?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher;
			return vsi?.ExternalDesignerToolWrapper;
		}
		class AppSettingsMongoDBConnection : MongoDBDataConnection, INamedItem {
			/// <summary>
			/// Only the INamedItem view gets the suffix and its setter discards values, so the real
			/// Name, used as the dictionary key and when saving, stays unchanged.
			/// </summary>
			string INamedItem.Name { get { return Name + " (from appsettings.json)"; } set { } }
			public AppSettingsMongoDBConnection(MongoDBDataConnection other) : base(other) { }
		}
	}
}
