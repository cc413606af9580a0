/*
 * Gives the MongoDB data access layer clients and connection strings by delegating to a remote
 * designer service. That service is reached through the ExternalDesignerToolLauncher registered in
 * the service provider. Custom connection parameters return their stored string locally. Other
 * parameters are saved to XML and sent to the remote service, with a flag that selects between the
 * normal string and one with blacked-out credentials. When the provider, launcher or wrapper is
 * missing, the connection-string methods return null.
 */
using System;
using System.IO;
using System.Windows.Forms;
using DevExpress.DataAccess.ConnectionParameters;
using DevExpress.DataAccess.Native.MongoDB;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;

namespace DevExpress.XtraReports.Design.DataAccess.MongoDB {
    class RemoteMongoDBClientFactory : IMongoDBClientFactory {
        /// <summary>
        /// Called on every lookup, so the service provider is resolved when a request is made, not
        /// when the factory is built.
        /// </summary>
        Func<IServiceProvider> GetServiceProvider;

        IDesignerServerWrapper GetRemoteDesignerService() {
            var service = GetServiceProvider()?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher;
            return service?.ExternalDesignerToolWrapper;
        }

        public RemoteMongoDBClientFactory(Func<IServiceProvider> getServiceProvider) {
            this.GetServiceProvider = getServiceProvider;
        }

        public IMongoDBClient GetClient(string connectionString) {
            // Passes the provider delegate on, so the client does its own remote lookups.
            return new RemoteMongoDBClient(connectionString, GetServiceProvider);
        }

        public string GetConnectionString(MongoDBConnectionParametersBase parameters) {
            if(parameters == null)
                return null;

            // Custom parameters already hold a finished string, so no remote call is made for
            // them.
            if(parameters is MongoDBCustomConnectionParameters)
                return (parameters as MongoDBCustomConnectionParameters).ConnectionString;

            string parametersXml = null;
            using (StringWriter sw = new StringWriter()) {
                parameters.SaveToXml().Save(sw);
                parametersXml = sw.ToString();
            }

            // A null wrapper stays null through the cast, and the null-conditional call then
            // returns null.
            var service = (IRemoteMongoDBService)GetRemoteDesignerService();
            return service?.MongoDBGetConnectionString(parametersXml, false);
        }

        public string CreateConnectionStringWithBlackoutCredentials(MongoDBConnectionParametersBase parameters) {
            string parametersXml = null;
            using(StringWriter sw = new StringWriter()) {
                parameters.SaveToXml().Save(sw);
                parametersXml = sw.ToString();
            }
            var service = (IRemoteMongoDBService)GetRemoteDesignerService();
            // Differs from GetConnectionString only in passing true as the second argument to the
            // remote service.
            return service?.MongoDBGetConnectionString(parametersXml, true);
        }
    }
}
