/*
 * Temporarily replaces the global data-connection factories and providers in DataConnectionHelper,
 * and the MongoDB client factory, with remote versions built around the service provider. Dispose
 * puts the saved originals back. Constructing with patch true registers the Postgres, Oracle,
 * MySql and Hana factories, six provider keys and the Mongo client factory, recording any prior
 * registration before each replacement. Constructing without patch only stores the service
 * provider. GetDataConnectionFactoryPatcher returns a fresh patched instance, which the caller
 * disposes to undo the swap.
 */
using System;
using System.Collections.Generic;
using DevExpress.DataAccess.Native.MongoDB;
using DevExpress.DataAccess.Native.Sql;
using DevExpress.DataAccess.Native.Sql.ConnectionProviders;
using DevExpress.DataAccess.Native.Sql.Patchers;
using DevExpress.Xpo.DB;
using DevExpress.XtraReports.Design.DataAccess.MongoDB;
using DevExpress.XtraReports.Design.NetCore.Services;

namespace DevExpress.XtraReports.Design.NetCore.Patchers {
	class CRDataConnectionFactoryPatcher : IDataConnectionFactoryPatcher {
		/// <summary>
		/// These fields hold the registrations that were in place before patching, so Dispose can
		/// reinstate them.
		/// </summary>
		List<ProviderFactory> savedProviderFactories = new List<ProviderFactory>();
		Dictionary<string, Xpo.DB.Helpers.DataStoreCreationFromStringDelegate> savedProviders = new Dictionary<string, Xpo.DB.Helpers.DataStoreCreationFromStringDelegate>();
		IMongoDBClientFactory savedMongoDBClientFactory;
		IServiceProvider serviceProvider;
		public CRDataConnectionFactoryPatcher(IServiceProvider serviceProvider, bool patch = false) {
			this.serviceProvider = serviceProvider;
			if(patch) {
				// Each remote factory gets a lambda that returns the captured service provider
				// instead of the provider itself.
				var postgreSqlPF = new RemotePostgreSqlProviderFactory(() => serviceProvider);
				SaveAndRegisterFactory("Postgres", postgreSqlPF);
				var oraclePF = new RemoteOracleProviderFactory(() => serviceProvider);
				SaveAndRegisterFactory("Oracle", oraclePF);
				var mySqlPF = new RemoteMySqlProviderFactory(() => serviceProvider);
				SaveAndRegisterFactory("MySql", mySqlPF);
				var hanaPF = new RemoteHanaProviderFactory(() => serviceProvider);
				SaveAndRegisterFactory("Hana", hanaPF);
				SaveAndRegisterProvider("Postgres", (string x, AutoCreateOption y, out IDisposable[] z) => RemotePostgreSqlConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				SaveAndRegisterProvider("Oracle", (string x, AutoCreateOption y, out IDisposable[] z) => RemoteOracleConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				// ODP and ODPManaged go to the same remote Oracle provider as the Oracle key.
				SaveAndRegisterProvider("ODP", (string x, AutoCreateOption y, out IDisposable[] z) => RemoteOracleConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				SaveAndRegisterProvider("ODPManaged", (string x, AutoCreateOption y, out IDisposable[] z) => RemoteOracleConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				SaveAndRegisterProvider("MySql", (string x, AutoCreateOption y, out IDisposable[] z) => RemoteMySqlConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				SaveAndRegisterProvider("Hana", (string x, AutoCreateOption y, out IDisposable[] z) => RemoteHanaConnectionProvider.DataAccessCreateProviderFromString(x, y, out z, () => serviceProvider));
				savedMongoDBClientFactory = MongoDBClientHelper.Factory;
				MongoDBClientHelper.Factory = new RemoteMongoDBClientFactory(() => serviceProvider);
				// Unlike the factories and providers, this type assignment is not reverted by
				// Dispose.
				MongoDBDatabase.TypeObjectId = typeof(DevExpress.XtraReports.Design.DataAccess.MongoDB.ObjectId);
			}
		}
		void SaveAndRegisterProvider(string providerKey, Xpo.DB.Helpers.DataStoreCreationFromStringDelegate newProvider) {
			// A prior provider is saved only when the key was already registered; otherwise
			// Dispose leaves the remote provider in place. Each key is registered once per
			// instance, so the dictionary Add does not collide.
			if(DataConnectionHelper.Providers.TryGetValue(providerKey, out var savedProvider)) {
				var savedFactory = (Xpo.DB.Helpers.DataStoreCreationFromStringDelegate)savedProvider;
				savedProviders.Add(providerKey, savedFactory);
			}
			DataConnectionHelper.RegisterProvider(providerKey, newProvider);
		}
		void SaveAndRegisterFactory(string providerKey, ProviderFactory newProviderFactory) {
			// Factories are saved without their key; restoring them means registering each one
			// again in the same order.
			if(DataConnectionHelper.Factories.TryGetValue(providerKey, out ProviderFactory savedProviderFactory))
				savedProviderFactories.Add(savedProviderFactory);
			DataConnectionHelper.RegisterFactory(newProviderFactory);
		}
		public IDataConnectionFactoryPatcher GetDataConnectionFactoryPatcher() {
			return new CRDataConnectionFactoryPatcher(serviceProvider, true);
		}
		public void Dispose() {
			foreach(var providerFactory in savedProviderFactories)
				DataConnectionHelper.RegisterFactory(providerFactory);
			foreach(var provider in savedProviders)
				DataConnectionHelper.RegisterProvider(provider.Key, provider.Value);
			// On an instance built without patch, this field was never set, so its default null is
			// assigned to the factory.
			MongoDBClientHelper.Factory = savedMongoDBClientFactory;
		}
	}
}
