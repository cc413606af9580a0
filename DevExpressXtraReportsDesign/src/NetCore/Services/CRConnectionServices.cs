using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DevExpress.Data.Entity;
using DevExpress.DataAccess.Json;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Utils.Design;
using DevExpress.Utils.Design.NetCore;
using DevExpress.XtraReports.Design.NetCore.Wizard.Services;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRConnectionStringsProvider : IConnectionStringsProvider {
        readonly IConnectionStringsProvider appConfigProvider;
        readonly IConnectionStringsProvider appSettingsProvider;
        public CRConnectionStringsProvider(IServiceProvider serviceProvider) {
            appConfigProvider = new VSConnectionStringsService(serviceProvider);
            appSettingsProvider = new NetCoreConnectionStringsProvider(serviceProvider);
        }
        public IConnectionStringInfo[] GetConfigFileConnections() {
            var result = new List<IConnectionStringInfo>(appConfigProvider.GetConfigFileConnections());
            result.AddRange(appSettingsProvider.GetConfigFileConnections().Where(x => !result.Any(y => string.Equals(y.Name, x.Name, StringComparison.OrdinalIgnoreCase))));
            return result.ToArray();
        }
        public IConnectionStringInfo GetConnectionStringInfo(string connectionName) {
            return appConfigProvider.GetConnectionStringInfo(connectionName) ?? appSettingsProvider.GetConnectionStringInfo(connectionName);
        }
    }
    class CRJsonConnectionStorageService : IJsonConnectionStorageService {
        readonly VSJsonConnectionStorageService appConfigStorage;
        readonly NetCoreConnectionStringsProvider appSettingsProvider;
        public CRJsonConnectionStorageService(IServiceProvider serviceProvider) {
            appConfigStorage = new VSJsonConnectionStorageService(serviceProvider, null);
            appSettingsProvider = new NetCoreConnectionStringsProvider(serviceProvider);
        }
        public bool CanSaveConnection { get { return true; } }
        public bool Contains(string connectionName) {
            return GetConnections().Any(x => string.Equals(x.Name, connectionName, StringComparison.OrdinalIgnoreCase));
        }
        public IEnumerable<JsonDataConnection> GetConnections() {
            var result = appConfigStorage.GetConnections().ToList();
            result.AddRange(appSettingsProvider.GetConfigFileConnections()
                .Select(x => VSJsonConnectionStorageService.CreateConnection(x.Name, x.RunTimeConnectionString))
                .Where(x => x != null && !result.Any(y => string.Equals(y.Name, x.Name, StringComparison.OrdinalIgnoreCase))));
            return result;
        }
        public void SaveConnection(string connectionName, JsonDataConnection connection, bool saveCredentials) {
            var configPath = appConfigStorage.ConfigFilePath;
            if(configPath != null && File.Exists(configPath)) {
                appConfigStorage.SaveConnection(connectionName, connection, saveCredentials);
                return;
            }
            appSettingsProvider.AddConnectionString(connectionName, VSJsonConnectionStorageService.UriPrefix + connection.Uri);
            connection.Name = connectionName;
            connection.StoreConnectionNameOnly = true;
        }
    }
}
