/*
 * Configures the report and data source wizards for a Visual Studio project by registering page
 * presenters, page views and services into each wizard's container. It chooses between in-process
 * pages and pages that work through an external designer process, based on the active project and
 * the loaded designer settings. Both VSXtraReportModel entry points first call RegisterTypes
 * through a wrapper. Only in external-process mode do they then replace the data pages with remote
 * variants and register the launcher, schema provider and type resolution service those variants
 * take. The XtraReportModel overloads only run RegisterTypes, TryCreateDataSource builds a remote
 * data component in external-process mode, and both TryCreateReport overloads always return false.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using DevExpress.DataAccess;
using DevExpress.DataAccess.Sql;
using DevExpress.DataAccess.UI;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.UI.Wizard.Views;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Native;
using DevExpress.DataAccess.Wizard.Presenters;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.DataAccess.Wizard.Views;
using DevExpress.Entity.ProjectModel;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.Native;
using DevExpress.XtraReports.Design.NetCore.Wizard.Remote;
using DevExpress.XtraReports.Design.NetCore.Wizard.Remote.SQL;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.Wizard;
using DevExpress.XtraReports.Design.Wizard.ControlsHelpers;
using DevExpress.XtraReports.Extensions;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Presenters;
using DevExpress.XtraReports.Wizards3.Services;
using EnvDTE;
using EnvDTE80;
using VSLangProj;
using Version = System.Version;

namespace DevExpress.XtraReports.Design.NetCore.Wizard {
    class CRWizardCustomizationService : IWizardCustomizationService<VSXtraReportModel>, IWizardCustomizationService {
        /// <summary>
        /// Loaded once in the constructor; its Settings feed every external-process check in this
        /// class.
        /// </summary>
        readonly DesignerSettingsManager settingsManager;
        readonly IServiceProvider serviceProvider;
        /// <summary>
        /// Re-queried from the service provider on every access and may be null, which is why
        /// callers use null-conditional access on it; RegisterTypes reads it once into a local.
        /// </summary>
        Project ActiveProject {
            get => ReportProjectHelper.GetActiveProject(serviceProvider);
        }


        public CRWizardCustomizationService(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
            settingsManager = new DesignerSettingsManager();
            // Settings must be loaded here, before any customization method runs, because each
            // mode check reads them.
            settingsManager.LoadSettings();
        }

        /// <summary>
        /// RegisterTypes registers nothing in external-process mode, so when execution gets past
        /// the early return, the remote registrations below are the only changes made.
        /// </summary>
        public void CustomizeDataSourceWizard(IWizardCustomization<VSXtraReportModel> tool) {
            RegisterTypes(new VSToolWrapper(tool));
            // In-process mode keeps the stock pages, changed only by what RegisterTypes did.
            if (!ExternalProcessHelper.UseDesignerWithExternalProcess(ActiveProject?.DTE as DTE2, settingsManager?.Settings)) {
                return;
            }
            // Registered before anything is resolved, because the model helper is resolved from
            // the container a few lines down and assigned to the model; that model must implement
            // IEFDataSourceModel or the cast throws.
            tool.RegisterType<IEntityFrameworkModelHelper, CRRemoteEntityFrameworkModelHelper>();

            // May be null; the null-conditional access below then hands the schema provider a null
            // tool wrapper.
            var remoteToolLauncher = serviceProvider.GetService<ExternalDesignerToolLauncher>();
            tool.RegisterInstance(remoteToolLauncher);

            var vsSchemaProvider = serviceProvider.GetService<IDBSchemaProviderEx>();
            // The remote schema provider wraps the external tool wrapper and the Visual Studio
            // schema provider, and takes the latter's place as the registered IDBSchemaProviderEx.
            tool.RegisterInstance<IDBSchemaProviderEx>(new CRRemoteDBSchemaProviderEx(remoteToolLauncher?.ExternalDesignerToolWrapper, vsSchemaProvider, null));
            // Makes the host's type resolution service, possibly null, resolvable from the wizard
            // container.
            tool.RegisterInstance(serviceProvider.GetService<ITypeResolutionService>());
            ((IEFDataSourceModel)tool.Model).ModelHelper = tool.Resolve<IEntityFrameworkModelHelper>();
            // Registers the default value of EFWizardOptions as the options instance.
            tool.RegisterInstance(default(EFWizardOptions));
            // Each registration from here maps a stock page type to its remote counterpart, so
            // resolving the stock type yields the remote page.
            tool.RegisterType<ChooseEFContextPage<VSXtraReportModel>, CRRemoteChooseEFContextPage<VSXtraReportModel>>();
            tool.RegisterType<ChooseEFConnectionStringPage<VSXtraReportModel>, CRRemoteConfigureEFConnectionPage<VSXtraReportModel>>();
            tool.RegisterType<ConfigureEFFiltersPage<VSXtraReportModel>, CRREmoteConfigureEFFiltersPage<VSXtraReportModel>>();
            tool.RegisterType<ConfigureEFStoredProceduresPage<VSXtraReportModel>, CRRemoteConfigureEFStoredProceduresPage<VSXtraReportModel>>();
            tool.RegisterType<ChooseDataSourceTypePage<VSXtraReportModel>, CRRemoteChooseDataSourceTypePage<VSXtraReportModel>>();
            tool.RegisterType<ChooseDataProviderPage<VSXtraReportModel>, CRRemoteChooseDataProviderPage<VSXtraReportModel>>();
            // Mapped to itself because CRRemoteChooseDataProviderPage navigates to it by its own
            // type when XPObject is chosen, so the container must be able to create it.
            tool.RegisterType<CRRemoteChooseXPObjectSourceEntityTypePage<VSXtraReportModel>, CRRemoteChooseXPObjectSourceEntityTypePage<VSXtraReportModel>>();
            tool.RegisterType<ICRRemoteChooseXPObjectSourceEntityTypePageView, CRRemoteChooseXPObjectSourceEntityTypePageView>();
            tool.RegisterType<ChooseObjectTypePage<VSXtraReportModel>, CRRemoteChooseObjectTypePage<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectMemberPage<VSXtraReportModel>, CRRemoteChooseObjectMemberPage<VSXtraReportModel>>();
            tool.RegisterType<ObjectMemberParametersPage<VSXtraReportModel>, CRRemoteObjectMemberParametersPage<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectBindingModePage<VSXtraReportModel>, CRRemoteChooseObjectBindingModePage<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectConstructorPage<VSXtraReportModel>, CRRemoteChooseObjectConstructorPage<VSXtraReportModel>>();
            tool.RegisterType<ObjectConstructorParametersPage<VSXtraReportModel>, CRRemoteObjectConstructorParametersPage<VSXtraReportModel>>();
            tool.RegisterType<ConnectionPropertiesPage<VSXtraReportModel>, CRRemoteConnectionPropertiesPage<VSXtraReportModel>>();
            // The connection properties view is swapped as well, through RegisterPageView rather
            // than RegisterType.
            tool.RegisterPageView<IConnectionPropertiesPageView, CRConnectionPropertiesPageView>();
            tool.RegisterType<ChooseConnectionPage<VSXtraReportModel>, CRRemoteChooseConnectionPage<VSXtraReportModel>>();
            tool.RegisterType<ConfigureMongoDBConnectionPage<VSXtraReportModel>, NetCore.Wizard.Remote.MongoDB.CRRemoteConfigureMongoDBConnectionPage<VSXtraReportModel>>();
            tool.RegisterType<ConfigureMongoDBQueriesPage<VSXtraReportModel>, NetCore.Wizard.Remote.MongoDB.CRRemoteConfigureMongoDBQueriesPage<VSXtraReportModel>>();
        }

        /// <summary>
        /// Same sequence as CustomizeDataSourceWizard, plus the report type and inherited report
        /// pages; most data pages map to the Ex variants instead of the ones the data source wizard
        /// uses.
        /// </summary>
        public void CustomizeReportWizard(IWizardCustomization<VSXtraReportModel> tool) {
            RegisterTypes(new VSToolWrapper(tool));
            if (!ExternalProcessHelper.UseDesignerWithExternalProcess(ActiveProject?.DTE as DTE2, settingsManager?.Settings)) {
                return;
            }
            tool.RegisterType<IEntityFrameworkModelHelper, CRRemoteEntityFrameworkModelHelper>();

            var remoteToolLauncher = serviceProvider.GetService<ExternalDesignerToolLauncher>();
            tool.RegisterInstance(remoteToolLauncher);

            var vsSchemaProvider = serviceProvider.GetService<IDBSchemaProviderEx>();
            tool.RegisterInstance<IDBSchemaProviderEx>(new CRRemoteDBSchemaProviderEx(remoteToolLauncher?.ExternalDesignerToolWrapper, vsSchemaProvider, null));
            tool.RegisterInstance(serviceProvider.GetService<ITypeResolutionService>());
            ((IEFDataSourceModel)tool.Model).ModelHelper = tool.Resolve<IEntityFrameworkModelHelper>();
            tool.RegisterInstance(default(EFWizardOptions));
            // The report type page maps to a local variant even in external-process mode.
            tool.RegisterType<ChooseReportTypePage<VSXtraReportModel>, VSLocalChooseReportTypePage<VSXtraReportModel>>();
            tool.RegisterType<InheritedReportPage<VSXtraReportModel>, CRRemoteInheritedReportPage<VSXtraReportModel>>();
            tool.RegisterType<IInheritedReportPageView, CRRemoteInheritedReportPageView>();
            tool.RegisterType<ChooseEFContextPage<VSXtraReportModel>, CRRemoteChooseEFContextPage<VSXtraReportModel>>();
            tool.RegisterType<ChooseEFConnectionStringPage<VSXtraReportModel>, CRRemoteConfigureEFConnectionPageEx<VSXtraReportModel>>();
            tool.RegisterType<ConfigureEFFiltersPage<VSXtraReportModel>, CRREmoteConfigureEFFiltersPageEx<VSXtraReportModel>>();
            tool.RegisterType<ConfigureEFStoredProceduresPage<VSXtraReportModel>, CRRemoteConfigureEFStoredProceduresPageEx<VSXtraReportModel>>();
            tool.RegisterType<ChooseDataSourceTypePage<VSXtraReportModel>, CRRemoteChooseDataSourceTypePageEx<VSXtraReportModel>>();
            tool.RegisterType<ChooseDataProviderPage<VSXtraReportModel>, CRRemoteChooseDataProviderPage<VSXtraReportModel>>();
            tool.RegisterType<CRRemoteChooseXPObjectSourceEntityTypePage<VSXtraReportModel>, CRRemoteChooseXPObjectSourceEntityTypePage<VSXtraReportModel>>();
            tool.RegisterType<ICRRemoteChooseXPObjectSourceEntityTypePageView, CRRemoteChooseXPObjectSourceEntityTypePageView>();
            tool.RegisterType<ChooseObjectTypePage<VSXtraReportModel>, CRRemoteChooseObjectTypePageEx<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectMemberPage<VSXtraReportModel>, CRRemoteChooseObjectMemberPageEx<VSXtraReportModel>>();
            tool.RegisterType<ObjectMemberParametersPage<VSXtraReportModel>, CRRemoteObjectMemberParametersPageEx<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectBindingModePage<VSXtraReportModel>, CRRemoteChooseObjectBindingModePageEx<VSXtraReportModel>>();
            tool.RegisterType<ChooseObjectConstructorPage<VSXtraReportModel>, CRRemoteChooseObjectConstructorPageEx<VSXtraReportModel>>();
            tool.RegisterType<ObjectConstructorParametersPage<VSXtraReportModel>, CRRemoteObjectConstructorParametersPageEx<VSXtraReportModel>>();
            tool.RegisterPageView<IConnectionPropertiesPageView, CRConnectionPropertiesPageView>();
            tool.RegisterType<ChooseConnectionPage<VSXtraReportModel>, CRRemoteChooseConnectionPageEx<VSXtraReportModel>>();
            tool.RegisterType<ConnectionPropertiesPage<VSXtraReportModel>, CRRemoteConnectionPropertiesPageEx<VSXtraReportModel>>();
            tool.RegisterType<ConfigureMongoDBConnectionPage<VSXtraReportModel>, NetCore.Wizard.Remote.MongoDB.CRRemoteConfigureMongoDBConnectionPage<VSXtraReportModel>>();
            tool.RegisterType<ConfigureMongoDBQueriesPage<VSXtraReportModel>, NetCore.Wizard.Remote.MongoDB.CRRemoteConfigureMongoDBQueriesPage<VSXtraReportModel>>();
        }

        /// <summary>
        /// Shared by both wizards through IToolWrapper, and acts only in in-process mode. For
        /// projects reported as .NET Standard or .NET Core it swaps in the NetCore views for the
        /// object type, EF context and object assembly pages. It may also remove the Entity data
        /// source type.
        /// </summary>
        void RegisterTypes(IToolWrapper tool) {
            Project activeProject = ActiveProject;
            if (ReportProjectHelper.IsNetStandardOrNetCoreAppSupported(activeProject)) {
                if (!ExternalProcessHelper.UseDesignerWithExternalProcess((activeProject?.DTE) as DTE2, settingsManager?.Settings)) {
                    tool.RegisterPageView<IChooseObjectTypePageView, NetCoreChooseObjectTypePageView>();
                    tool.RegisterPageView<IChooseEFContextPageView, NetCoreChooseEFContextPageView>();
                    tool.RegisterPageView<IChooseObjectAssemblyPageView, NetCoreChooseObjectAssemblyPageView>();
                }
            }
            if (!ExternalProcessHelper.UseDesignerWithExternalProcess((activeProject?.DTE) as DTE2, settingsManager?.Settings)) {
                Version referencedEFCoreVersion = GetReferencedEFCoreVersion(activeProject);
                // Entity is removed only when all of these hold: a parsable EF Core reference, a
                // version of at least 2.2, a .NET Core app project and a target framework of at
                // least 2.2. For example, EF Core 3.1 on netcoreapp3.1 removes it, while EF Core
                // 2.1, or no reference, keeps it. Short-circuit evaluation reads the target
                // framework only after the other checks pass.
                if (referencedEFCoreVersion != null && referencedEFCoreVersion >= new Version(2, 2) && ReportProjectHelper.IsNetCoreAppSupported(activeProject) && ReportProjectHelper.GetTargetFramework(activeProject).Version >= new Version(2, 2))
                    tool.Resolve<DataSourceTypes>().Remove(DataSourceType.Entity);
            }
        }

        /// <summary>
        /// In external-process mode, builds the component through RemoteDataComponentCreator and
        /// returns true even if that component is null, in which case dataMember becomes an empty
        /// string. Otherwise both outputs are null and false is returned.
        /// </summary>
        public bool TryCreateDataSource(IDataSourceModel model, out object dataSource, out string dataMember) {
            if (ExternalProcessHelper.UseDesignerWithExternalProcess(ActiveProject?.DTE as DTE2, settingsManager?.Settings)) {
                var dataComponentCreator = new RemoteDataComponentCreator(serviceProvider);
                IDataComponent dataComponent = dataComponentCreator.CreateDataComponent(model);
                dataSource = dataComponent;
                dataMember = dataComponent?.DataMember ?? string.Empty;
                return true;
            }
            dataSource = null;
            dataMember = null;
            return false;
        }

        /// <summary>
        /// Always returns false without using its arguments.
        /// </summary>
        public bool TryCreateReport(IDesignerHost designerHost, VSXtraReportModel model, object dataSource, string dataMember) {
            return false;
        }

        /// <summary>
        /// The XtraReportModel overloads apply only the in-process registrations from
        /// RegisterTypes; no remote pages are registered for this model.
        /// </summary>
        public void CustomizeReportWizard(IWizardCustomization<XtraReportModel> tool) {
            RegisterTypes(new ToolWrapper(tool));
        }

        public void CustomizeDataSourceWizard(IWizardCustomization<XtraReportModel> tool) {
            RegisterTypes(new ToolWrapper(tool));
        }

        public bool TryCreateReport(IDesignerHost designerHost, XtraReportModel model, object dataSource, string dataMember) {
            return false;
        }

        static Version GetReferencedEFCoreVersion(Project activeProject) {
            var vsproject = activeProject?.Object as VSProject;
            if (vsproject == null)
                return null;
            var reference = vsproject.References.Cast<Reference>().FirstOrDefault(x => x.Name == "Microsoft.EntityFrameworkCore");
            if (reference == null)
                return null;
            Version version;
            Version.TryParse(reference.Version, out version);
            return version;
        }

        /// <summary>
        /// Adapts the VSXtraReportModel customization to IToolWrapper so RegisterTypes can serve
        /// both model types.
        /// </summary>
        class VSToolWrapper : IToolWrapper {
            readonly IWizardCustomization<VSXtraReportModel> inner;
            public VSToolWrapper(IWizardCustomization<VSXtraReportModel> inner) {
                this.inner = inner;
            }

            public void RegisterPageView<TViewType, TViewInstance>() where TViewInstance : WizardViewBase, TViewType {
                this.inner.RegisterPageView<TViewType, TViewInstance>();
            }

            /// <summary>
            /// Goes through the non-generic Resolve and casts the result; a result of another type
            /// throws InvalidCastException.
            /// </summary>
            public TService Resolve<TService>() {
                return (TService)inner.Resolve(typeof(TService));
            }
        }

        /// <summary>
        /// The same adapter for XtraReportModel customizations.
        /// </summary>
        class ToolWrapper : IToolWrapper {
            readonly IWizardCustomization<XtraReportModel> inner;
            public ToolWrapper(IWizardCustomization<XtraReportModel> inner) {
                this.inner = inner;
            }
            public void RegisterPageView<TViewType, TViewInstance>() where TViewInstance : WizardViewBase, TViewType {
                this.inner.RegisterPageView<TViewType, TViewInstance>();
            }

            public TService Resolve<TService>() {
                return (TService)inner.Resolve(typeof(TService));
            }
        }

        /// <summary>
        /// The two operations RegisterTypes needs, common to both customization types.
        /// </summary>
        interface IToolWrapper {
            void RegisterPageView<TViewType, TViewInstance>() where TViewInstance : WizardViewBase, TViewType;
            TService Resolve<TService>();
        }
    }
}
