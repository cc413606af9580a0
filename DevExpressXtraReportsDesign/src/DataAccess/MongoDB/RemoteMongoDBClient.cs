using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DevExpress.DataAccess.Native.MongoDB;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.WizardServices.RemoteConnection;

namespace DevExpress.XtraReports.Design.DataAccess.MongoDB {
    class RemoteMongoDBClient : IMongoDBClient {
        readonly Func<IServiceProvider> getServiceProvider;
        readonly int clientId;
        IRemoteMongoDBService Service {
            get { return (getServiceProvider()?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher)?.ExternalDesignerToolWrapper; }
        }
        public RemoteMongoDBClient(string connectionString, Func<IServiceProvider> getServiceProvider) {
            this.getServiceProvider = getServiceProvider;
            var service = Service;
            if(service == null)
                throw new InvalidOperationException("The external report designer process is not available.");
            clientId = service.CreateMongoDBClient(connectionString);
        }
        public void CheckConnection() {
            Service?.CheckMongoDBConnection(clientId);
        }
        public List<string> ListDatabaseNames() {
            return Service?.MongoDBListDatabaseNames(clientId) ?? new List<string>();
        }
        public IMongoDBDatabase GetDatabase(string name) {
            var service = Service;
            return service == null ? null : new RemoteMongoDBDatabase(service, service.CreateMongoDBDatabase(clientId, name));
        }
        public void Dispose() {
            Service?.CloseMongoDBClient(clientId);
        }
        class RemoteMongoDBDatabase : IMongoDBDatabase {
            readonly IRemoteMongoDBService service;
            readonly int databaseId;
            public RemoteMongoDBDatabase(IRemoteMongoDBService service, int databaseId) {
                this.service = service;
                this.databaseId = databaseId;
            }
            public List<string> ListCollectionNames() {
                return service.MongoDBListCollectionNames(databaseId);
            }
            public string GetCollectionElementType(string collectionName) {
                return service.MongoDBDatabaseGetCollectionElementType(databaseId, collectionName);
            }
        }
    }
    public struct ObjectId : IComparable<ObjectId>, IEquatable<ObjectId> {
        readonly string value;
        public ObjectId(string value) {
            if(value == null || value.Length != 24 || !value.All(Uri.IsHexDigit))
                throw new FormatException("An ObjectId is a string of 24 hexadecimal digits.");
            this.value = value.ToLowerInvariant();
        }
        public static ObjectId Parse(string value) { return new ObjectId(value); }
        public int CompareTo(ObjectId other) { return string.CompareOrdinal(ToString(), other.ToString()); }
        public bool Equals(ObjectId other) { return CompareTo(other) == 0; }
        public override bool Equals(object obj) { return obj is ObjectId && Equals((ObjectId)obj); }
        public override int GetHashCode() { return ToString().GetHashCode(); }
        public override string ToString() { return value ?? new string('0', 24); }
    }
}
