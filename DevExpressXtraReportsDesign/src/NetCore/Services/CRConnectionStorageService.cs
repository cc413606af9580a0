/*
 * Stores and lists SQL connections for the data-source wizard by merging two stores: app.config,
 * handled by VSConnectionStorageService, and appsettings.json, handled by
 * NetCoreConnectionStringsProvider. Reads take app.config connections first, and the first
 * connection seen under a name wins. When app.config supplied any connection, appsettings entries
 * are wrapped so their displayed name shows their source. Saves pick a store based on which config
 * files the active project contains. The saved connection is then marked to keep only its name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.DataAccess.Native;
using DevExpress.DataAccess.Native.Sql;
using DevExpress.DataAccess.Sql;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Utils.Design.NetCore;
using DevExpress.DataAccess.Design.NetCore;
using DevExpress.DataAccess.Design;
using static DevExpress.XtraReports.Design.ReportProjectHelper;
using DevExpress.VisualStudioInterop.Base.Helpers;
using static DevExpress.VisualStudioInterop.Base.VisualStudioInterop;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore.Services {
	class CRConnectionStorageService : IConnectionStorageService {
		enum ConfigFileType {
			AppConfig = 1,
			AppSettings = 2
		}
		readonly IServiceProvider serviceProvider;
		readonly NetCoreConnectionStringsProvider appSettingsProvider;
		readonly IConnectionStorageService appConfigProvider;
		public CRConnectionStorageService(IServiceProvider serviceProvider) {
			this.serviceProvider = serviceProvider;
			this.appSettingsProvider = new NetCoreConnectionStringsProvider(serviceProvider);
			this.appConfigProvider = new VSConnectionStorageService(serviceProvider);
		}
		public bool CanSaveConnection {
			get {
				return true;
			}
		}
		public bool Contains(string connectionName) {
			// The match here ignores case, but the merged dictionary uses the default
			// case-sensitive comparer, so names differing only in case can both appear in the
			// list.
			return GetAllConnections().Keys.Any(n => string.Equals(n, connectionName, StringComparison.InvariantCultureIgnoreCase));
		}
		public IEnumerable<SqlDataConnection> GetConnections() {
			return GetAllConnections().Values;
		}
		public void SaveConnection(string connectionName, IDataConnection connection, bool saveCredentials) {
			// This string is used only for the appsettings branch; the app.config branch receives
			// the connection and the credentials flag directly.
			var connectionString = connection.CreateConnectionString(!saveCredentials);
			ConfigFileType configFileType = GetConnectionConfigFileType();
			if(configFileType == ConfigFileType.AppConfig && appConfigProvider.CanSaveConnection)
				appConfigProvider.SaveConnection(connectionName, connection, saveCredentials);
			else
				appSettingsProvider.AddConnectionString(connectionName, connectionString);
			// After saving, the connection refers to the stored entry by name, not by its full
			// parameters.
			connection.Name = connectionName;
			connection.StoreConnectionNameOnly = true;
		}
		Dictionary<string, SqlDataConnection> GetAllConnections() {
			var connections = new Dictionary<string, SqlDataConnection>();
			var appConfigConnections = appConfigProvider.GetConnections();
			foreach(var appConfigConnection in appConfigConnections)
				if(!connections.ContainsKey(appConfigConnection.Name))
					connections.Add(appConfigConnection.Name, appConfigConnection);
			// This is evaluated before appsettings entries are added, so it is true only if
			// app.config contributed at least one connection.
			var anyConnectionFromConfig = connections.Any();
			var configFileConnections = appSettingsProvider.GetConfigFileConnections();
			foreach(var connectionInfo in configFileConnections) {
				SqlDataConnection sqlConnection = AppConfigHelper.CreateSqlConnection(null, connectionInfo, true);
				// Entries that cannot be turned into a connection are skipped, and an appsettings
				// entry is hidden by an app.config connection with the same name.
				if(sqlConnection != null && !connections.ContainsKey(sqlConnection.Name))
					connections.Add(sqlConnection.Name, anyConnectionFromConfig ? new AppSettingsSqlConnection(sqlConnection) : sqlConnection);
			}
			return connections;
		}
		ConfigFileType GetConnectionConfigFileType() {
			var result = ConfigFileType.AppSettings;
			Project project = ProjectHelper.GetActiveProject(serviceProvider).Unwrap() as Project;
			if(project == null) {
				return result;
			}
			// Only projects passing this check can get AppConfig; a missing project or a project
			// that fails it always saves to appsettings. Traced cases: app.config only gives
			// AppConfig, appsettings.json only gives AppSettings, both give AppConfig, and neither
			// gives AppConfig.
			if(IsNet5AppSupported(project)) {
				bool hasAppConfig = false, hasAppSettings = false;
				foreach(ProjectItem item in project.ProjectItems) {
					if(item == null) continue;
					// File names are lower-cased so the comparison ignores case; only the
					// project's direct items are visited.
					var fileName = GetProjectItem(item).Properties.GetPropertyValue("FileName")?.ToString().ToLower();
					if(fileName == "app.config")
						hasAppConfig = true;
					if(fileName == "appsettings.json")
						hasAppSettings = true;
					// Once both files are found, the remaining items cannot change the result.
					if(hasAppConfig && hasAppSettings)
						break;
				}
				if(hasAppConfig || !hasAppSettings) {
					result = ConfigFileType.AppConfig;
				}
			}
			return result;
		}
	}
	/// <summary>
	/// Wraps an appsettings connection for display. INamedItem.Name appends a source suffix to the
	/// wrapped name and ignores assignments. The connection itself is built from the wrapped name
	/// and parameters and keeps only its name when saved.
	/// </summary>
	class AppSettingsSqlConnection : SqlDataConnection, INamedItem {
		readonly SqlDataConnection connection;
		string INamedItem.Name {
			get {
				return ((INamedItem)connection).Name + " (from appsettings.json)";
			}
			set {
			}
		}
		public AppSettingsSqlConnection(SqlDataConnection connection)
			: base(null, connection.Name, connection.ConnectionParameters) {
			this.connection = connection;
			StoreConnectionNameOnly = true;
		}
	}
}
