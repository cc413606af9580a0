using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DevExpress.DataAccess.Json;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.VisualStudioInterop.Base.Helpers;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Services {
    class VSJsonConnectionStorageService : IJsonConnectionStorageService {
        internal const string UriPrefix = "Uri=";
        internal const string ProviderName = "JsonSourceProvider";
        readonly IServiceProvider serviceProvider;
        readonly string configFilePath;
        public VSJsonConnectionStorageService(IServiceProvider serviceProvider, string configFilePath) {
            this.serviceProvider = serviceProvider;
            this.configFilePath = configFilePath;
        }
        internal string ConfigFilePath {
            get {
                if(!string.IsNullOrEmpty(configFilePath))
                    return configFilePath;
                var dir = ProjectHelper.GetPropertyValue(ProjectHelper.GetActiveProject(serviceProvider), "FullPath") as string;
                return dir == null ? null : Path.Combine(dir, "app.config");
            }
        }
        public bool CanSaveConnection { get { return ConfigFilePath != null; } }
        public bool Contains(string connectionName) {
            return GetConnections().Any(x => string.Equals(x.Name, connectionName, StringComparison.OrdinalIgnoreCase));
        }
        public IEnumerable<JsonDataConnection> GetConnections() {
            var path = ConfigFilePath;
            if(path == null || !File.Exists(path))
                return Enumerable.Empty<JsonDataConnection>();
            return XDocument.Load(path).Root?.Element("connectionStrings")?.Elements("add")
                .Select(x => CreateConnection((string)x.Attribute("name"), (string)x.Attribute("connectionString")))
                .Where(x => x != null).ToList() ?? Enumerable.Empty<JsonDataConnection>();
        }
        internal static JsonDataConnection CreateConnection(string name, string connectionString) {
            if(string.IsNullOrEmpty(name) || connectionString == null || !connectionString.StartsWith(UriPrefix, StringComparison.OrdinalIgnoreCase))
                return null;
            Uri uri;
            return Uri.TryCreate(connectionString.Substring(UriPrefix.Length).Trim(), UriKind.RelativeOrAbsolute, out uri) ? new JsonDataConnection(name) { Uri = uri, StoreConnectionNameOnly = true } : null;
        }
        public void SaveConnection(string connectionName, JsonDataConnection connection, bool saveCredentials) {
            var path = ConfigFilePath;
            var document = File.Exists(path) ? XDocument.Load(path) : new XDocument(new XElement("configuration"));
            var section = document.Root.Element("connectionStrings");
            if(section == null)
                document.Root.Add(section = new XElement("connectionStrings"));
            section.Elements("add").Where(x => string.Equals((string)x.Attribute("name"), connectionName, StringComparison.OrdinalIgnoreCase)).Remove();
            section.Add(new XElement("add", new XAttribute("name", connectionName), new XAttribute("connectionString", UriPrefix + connection.Uri), new XAttribute("providerName", ProviderName)));
            document.Save(path);
            connection.Name = connectionName;
            connection.StoreConnectionNameOnly = true;
        }
    }
}
