/*
 * Builds the wizard client for a report that already has a data source, adding JSON data source UI
 * registrations to the base client. Wizard customization follows the same two-step order as the
 * full wizard: base first, then the typed service if there is one.
 */
namespace DevExpress.XtraReports.Design {
    using System;
    using DevExpress.XtraPrinting.Native;
    using DevExpress.DataAccess.Wizard.Services;
    using DevExpress.Utils.IoC;
    using DevExpress.DataAccess.UI.Wizard.Clients;
    using DevExpress.Utils.Serializing;
    using DevExpress.DataAccess.Native.Json;
    using DevExpress.XtraReports.UI;
    using DevExpress.XtraReports.Wizards;
    using DevExpress.XtraReports.Wizards.Native;
    using DevExpress.XtraReports.Wizards.DataAccessServices;
    using DevExpress.XtraReports.Wizards.UI;
    using DevExpress.DataAccess.Wizard;
    using DevExpress.XtraReports.Design.Wizard;
    using DevExpress.DataAccess.Design.Json;
    using DevExpress.DataAccess.UI.Wizard;

    class VSXtraReportModelUIWithDataSource : XtraReportModelUIWithDataSource<VSXtraReportModel> {
        public VSXtraReportModelUIWithDataSource(IServiceProvider serviceProvider, object dataSource, XtraReport report) : base(serviceProvider, dataSource, report) {
        }

        protected override XtraReportWizardClient<VSXtraReportModel> CreateClient() {
            var wizardClient = base.CreateClient();
            // The handler runs each time DependenciesRegistered fires. It reads the client's
            // repository, JSON storage, parameter and property grid services at that moment rather
            // than at subscription, and registers a new JSON wizard UI into the given container.
            wizardClient.DependenciesRegistered += (client, container) => new VSJsonDataSourceWizardClientUI<VSXtraReportModel>(client.RepositoryItemsProvider, client.JsonConnectionStorageService, client.ParameterService, client.PropertyGridServices).RegisterDependencies(container);
            return wizardClient;
        }

        protected override void CustomizeBuildReportModel(IWizardCustomization<VSXtraReportModel> customization, IWizardCustomizationService customizationService) {
            base.CustomizeBuildReportModel(customization, customizationService);
            // A non-generic customization service fails the cast and gets only the base
            // customization.
            IWizardCustomizationService<VSXtraReportModel> typedService = customizationService as IWizardCustomizationService<VSXtraReportModel>;
            if (typedService != null) {
                typedService.CustomizeReportWizardSafely(customization);
            }
        }
    }
}
