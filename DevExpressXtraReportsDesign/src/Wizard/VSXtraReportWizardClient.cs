/*
 * Configures the report wizard for use inside the Visual Studio designer. Both constructors pass
 * their arguments to the base client and then run Initialize. Initialize stores the designer's
 * service provider, builds the federated data source provider from the designer host, narrows the
 * offered data source types for web projects, and registers the SQLite connection provider.
 * RegisterDependencies adds JSON and MongoDB wizard clients to the container, swaps several
 * generic pages for Visual Studio variants, and then notifies DependencyRegistered subscribers.
 * Dispose releases the MongoDB connection storage when it is disposable.
 */
using System;
using System.ComponentModel.Design;
using DevExpress.DataAccess;
using DevExpress.DataAccess.EntityFramework;
using DevExpress.DataAccess.Excel;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Design.MongoDB;
using DevExpress.DataAccess.UI.Native.DataFederation;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.UI.Wizard.Clients;
using DevExpress.DataAccess.UI.Wizard.Services;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Data.Entity;
using DevExpress.DataAccess.Design.Json;
using DevExpress.DataAccess.Native.Sql;
using DevExpress.DataAccess.Sql;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.Data.Utils;
using DevExpress.Entity.ProjectModel;
using DevExpress.Utils.Design;
using DevExpress.Utils.IoC;
using DevExpress.Data;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Presenters;
using DevExpress.XtraReports.ServiceModel.DataContracts;
using DevExpress.DataAccess.UI.Localization;
namespace DevExpress.XtraReports.Design.Wizard {
	public sealed class VSXtraReportWizardClient : XtraReportWizardClient<VSXtraReportModel>, IDisposable {
		/// <summary>
		/// The static constructor runs once, when the type is first used, and subscribes to a
		/// global event so that Entity Framework data sources are allowed to load custom
		/// assemblies.
		/// </summary>
		static VSXtraReportWizardClient() {
			EFDataSource.BeforeLoadCustomAssemblyGlobal += (sender, args) => { args.AllowLoading = true; };
		}
		/// <summary>
		/// Raised at the end of RegisterDependencies with the container, after every built-in
		/// registration, so handlers can add or override registrations.
		/// </summary>
		public event IntegrityContainerDelegate DependencyRegistered;
		public VSXtraReportWizardClient(IConnectionStorageService connectionStorage, IParameterService parameterService, ISolutionTypesProvider solutionTypesProvider,
			IConnectionStringsProvider connectionStringsProvider, IDBSchemaProvider dbSchemaProvider, IDBSchemaProviderEx dbSchemaProviderEx,
			IDataSourceNameCreationService dataSourceNameCreationService, IServiceProvider propertyGridServices, OperationMode operationMode, DataSourceWizardSettings wizardSettings,
			IDisplayNameProvider displayNameProvider, IExcelSchemaProvider excelSchemaProvider, DataSourceTypes dataSourceTypes, ICustomQueryValidator customQueryValidator, IDataDirectoryPatchingService dataDirectoryPatchingService, IServiceProvider serviceProvider)
			: base(connectionStorage, parameterService, solutionTypesProvider, connectionStringsProvider, dbSchemaProvider, dbSchemaProviderEx, dataSourceNameCreationService, propertyGridServices,
			operationMode, wizardSettings, displayNameProvider, excelSchemaProvider, dataSourceTypes, customQueryValidator, dataDirectoryPatchingService) {
			this.Initialize(serviceProvider);
		}
		public VSXtraReportWizardClient(IConnectionStorageService connectionProvider, ISolutionTypesProvider solutionTypesProvider, IConnectionStringsProvider connectionStringsProvider, IParameterService parameterService, IServiceProvider serviceProvider)
			: base(connectionProvider, parameterService, solutionTypesProvider, connectionStringsProvider) {
			this.Initialize(serviceProvider);
		}
		void Initialize(IServiceProvider serviceProvider) {
			PropertyGridServices = serviceProvider;
			var designerHost = serviceProvider.GetService<IDesignerHost>();
			DataSourcesProvider = new DesignFederatedDataSourceProvider(designerHost);
			// Web projects get only XPO, Excel and no-data sources; other projects get the full
			// AllEx set. This assignment replaces the dataSourceTypes argument passed to the
			// longer constructor.
			DataSourceTypes = ProjectHelper.IsWebProject(serviceProvider)
					? new DataSourceTypes(new[] { DataSourceType.Xpo, DataSourceType.Excel, XRDataSourceType.NoData }) 
					: XRDataSourceType.AllEx;
			// Falls back to the shared default provider when the host supplies none.
			RepositoryItemsProvider = serviceProvider.GetService<IRepositoryItemsProvider>() ?? DefaultRepositoryItemsProvider.Instance;
			VSSqliteConnectionProvider.Register(serviceProvider);
		}
		public override void RegisterDependencies(IntegrityContainer container) {
			base.RegisterDependencies(container);
			// The JSON client receives this client's services and registers its own pages in the
			// same container.
			var jsonClient = new VSJsonDataSourceWizardClientUI<VSXtraReportModel>(RepositoryItemsProvider, JsonConnectionStorageService, ParameterService, PropertyGridServices);
			jsonClient.RegisterDependencies(container);
			// Each RegisterType maps a generic wizard page to the Visual Studio variant resolved
			// in its place.
			container.RegisterType<ChooseJsonSchemaPage<VSXtraReportModel>, ChooseJsonSchemaPageEx<VSXtraReportModel>>();
			// The MongoDB client shares this client's connection storage, parameter, property grid
			// and solution type services.
			var mongoDBClient = new VSMongoDBDataSourceWizardClientUI<VSXtraReportModel>() {
				ConnectionStorageService = this.ConnectionStorageService,
				RepositoryItemsProvider = this.RepositoryItemsProvider,
				ParameterService = this.ParameterService,
				MongoDBConnectionStorageService = this.MongoDBConnectionStorageService,
				PropertyGridServices = this.PropertyGridServices,
				SolutionTypesProvider = this.SolutionTypesProvider,
			};
			mongoDBClient.RegisterDependencies(container);
			container.RegisterType<ChooseMongoDBSchemaPage<VSXtraReportModel>, ChooseMongoDBSchemaPageEx<VSXtraReportModel>>();
			// Data source type selection goes through VSChooseDataSourceTypePageEx, which checks
			// for JSON and MongoDB references.
			container.RegisterType<ChooseDataSourceTypePage<VSXtraReportModel>, VSChooseDataSourceTypePageEx<VSXtraReportModel>>();
			container.RegisterType<ChooseDataProviderPage<VSXtraReportModel>, VSChooseDataProviderPageEx<VSXtraReportModel>>();
			container.RegisterType<ChooseObjectAssemblyPage<VSXtraReportModel>, VSChooseObjectAssemblyPage<VSXtraReportModel>>();
			container.RegisterType<ChooseObjectTypePage<VSXtraReportModel>, VSChooseObjectTypePage<VSXtraReportModel>>();
			if(DependencyRegistered != null)
				DependencyRegistered(this, container);
		}
		/// <summary>
		/// Only the MongoDB connection storage is released; nothing happens if it is null or not
		/// IDisposable.
		/// </summary>
		public void Dispose() {
			(MongoDBConnectionStorageService as IDisposable)?.Dispose();
		}
	}
}
