/*
 * Assembles the report wizard client for the designer from services in the service provider, and
 * applies extra customization when the customization service is strongly typed. CreateClient asks
 * the provider for each service it needs. It falls back to built-in runtime implementations where
 * a default exists, and passes the rest on as they are, null included. CustomizeBuildReportModel
 * runs the base customization first and then the typed one.
 */
namespace DevExpress.XtraReports.Design {
    using System;
    using DevExpress.Data;
    using DevExpress.Data.Entity;
    using DevExpress.Data.Utils;
    using DevExpress.DataAccess.Wizard;
    using DevExpress.DataAccess.Wizard.Services;
    using DevExpress.DataAccess.UI.Design;
    using DevExpress.XtraPrinting.Native;
    using DevExpress.Utils.Serializing;
    using DevExpress.DataAccess.UI.Wizard;
    using DevExpress.XtraReports.Design.Wizard;
    using DevExpress.XtraReports.UI;
    using DevExpress.XtraReports.Wizards;
    using DevExpress.XtraReports.Wizards.Native;
    using DevExpress.DataAccess.Native.Json;

    /// <summary>
    /// Wizard model UI for the full report wizard, where the report's data source is picked or
    /// created inside the wizard.
    /// </summary>
    class VSXtraReportModelUIFull : XtraReportModelUIFull<VSXtraReportModel> {
        public VSXtraReportModelUIFull(IServiceProvider serviceProvider, IConnectionStorageService connectionStorageService, XtraReport report) : base(serviceProvider, connectionStorageService, report) {
        }

        protected override XtraReportWizardClient<VSXtraReportModel> CreateClient() {
            // Falls back to a runtime solution types provider when the host registers none, so the
            // client always gets a non-null provider.
            var solutionTypesProvider = serviceProvider.GetService<DevExpress.Entity.ProjectModel.ISolutionTypesProvider>() ?? CreateDefaultRuntimeSolutionTypesProvider();
            // Unlike the solution types and connection strings providers, these lookups have no
            // fallback and may pass null to the client.
            var parameterService = serviceProvider.GetService<IParameterService>();
            var connectionStringsProvider = serviceProvider.GetService<IConnectionStringsProvider>() ?? new DevExpress.DataAccess.Native.RuntimeConnectionStringsProvider();
            var dbSchemaProvider = serviceProvider.GetService<DevExpress.DataAccess.Sql.IDBSchemaProvider>();
            var syncDbSchemaProvider = serviceProvider.GetService<DevExpress.DataAccess.Sql.IDBSchemaProviderEx>();
            var repositoryItemsProvider = serviceProvider.GetService<DevExpress.DataAccess.UI.Wizard.Services.IRepositoryItemsProvider>();
            var options = serviceProvider.GetSqlWizardOptions();
            // If no EF options provider is registered, the null-conditional yields null and the
            // type's default value is used instead.
            var efOptions = serviceProvider.GetService<DevExpress.DataAccess.UI.Native.EntityFramework.IEFWizardOptionsProvider>()?.EFWizardOptions ?? default(DevExpress.DataAccess.Wizard.EFWizardOptions);
            var validator = serviceProvider.GetService<DevExpress.DataAccess.Wizard.Services.ICustomQueryValidator>();
            var dataSourceWizardSettings = serviceProvider.GetDataSourceWizardSettings();
            var dataSourceFactory = new XtraReports.Wizards.Native.DataSourceFactory(serviceProvider);
            var dataDirectoryPatchingService = serviceProvider.GetService<IDataDirectoryPatchingService>();
            var jsonConnectionStorage = serviceProvider.GetService<IJsonConnectionStorageService>();
            var mongoDBConnectionStorage = serviceProvider.GetService<IMongoDBConnectionStorageService>();

            // A connection storage service given to the constructor takes priority; if it is null,
            // a fresh ConnectionStorageService is created for this client only. The service
            // provider is passed twice, in two separate constructor arguments.
            var vscoreWizardClient = new VSXtraReportWizardClient(ConnectionStorageService ?? new DevExpress.DataAccess.Wizard.Native.ConnectionStorageService(), parameterService, solutionTypesProvider, connectionStringsProvider, dbSchemaProvider, syncDbSchemaProvider, null, serviceProvider, OperationMode.Both, dataSourceWizardSettings, null, new DevExpress.DataAccess.Excel.ExcelSchemaProvider(), XRDataSourceType.AllEx, validator, dataDirectoryPatchingService, serviceProvider) {
                RepositoryItemsProvider = repositoryItemsProvider,
                Options = options,
                EFOptions = efOptions,
                DataSourceFactory = dataSourceFactory,
                JsonConnectionStorageService = jsonConnectionStorage,
                MongoDBConnectionStorageService = mongoDBConnectionStorage
            };
            return vscoreWizardClient;
        }

        protected override void CustomizeBuildReportModel(IWizardCustomization<VSXtraReportModel> customization, IWizardCustomizationService customizationService) {
            base.CustomizeBuildReportModel(customization, customizationService);
            // The "as" cast yields null for a customization service that does not implement the
            // generic interface; the typed step is then skipped and only the base customization
            // applies.
            IWizardCustomizationService<VSXtraReportModel> typedService = customizationService as IWizardCustomizationService<VSXtraReportModel>;
            if (typedService != null) {
                typedService.CustomizeReportWizardSafely(customization);
            }
        }
    }
}
