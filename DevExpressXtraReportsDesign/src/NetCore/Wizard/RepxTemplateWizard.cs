/*
 * Runs the Visual Studio item-template wizard that adds a report to a .NET project, either as a
 * class-based XtraReport or as a .repx file. Before the run it records which of the two kinds is
 * being created, installs the Reporting Core NuGet package when the project lacks both the
 * XtraReports reference and that package, and validates the target framework and referenced
 * DevExpress version, aborting with WizardCancelledException on failure. CreateClient builds a
 * service container, may start an external designer process and register its services there, and
 * configures the data-source wizard client. After the run, class-based items get the "XtraReport"
 * designer type, and OnEndOfWizard disposes the launcher and log. The IsRepxTemplate, log and
 * externalToolLauncher members carry state between these steps.
 */
using Microsoft.VisualStudio.Shell;
using System;
using System.Threading.Tasks;
using EnvDTE80;
using DevExpress.XtraReports.Design.Wizard;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.TemplateWizard;
using EnvDTE;
using System.Collections.Generic;
using DevExpress.DataAccess.Native.Data;
using System.ComponentModel.Design;
using System.IO;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.DataAccess.Native.Sql.Patchers;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.XtraPrinting.Native;
using static DevExpress.XtraReports.Design.AsyncHelper;
using DevExpress.Utils.Design;
using DevExpress.XtraReports.Design.Communication;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.NetCore.Designers;
using IDesignerClient = DevExpress.XtraReports.Design.VSCore.IDesignerClient;
using IDesignerServer = DevExpress.XtraReports.Design.VSCore.IDesignerServer;
using IDesignerServerWrapper = DevExpress.XtraReports.Design.VSCore.IDesignerServerWrapper;
using DevExpress.Data.Utils;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using Microsoft.VisualStudio.ComponentModelHost;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Projects.DXTemplateGallery.Utils;
using DevExpress.Utils;
using DevExpress.XtraReports.Design.ReportExtensions;
using DevExpress.XtraReports.Design.NetCore.Services;
using System.ComponentModel.Composition.Hosting;
using DevExpress.DataAccess.Design.NuGet;

namespace DevExpress.XtraReports.Design.NetCore.Wizard {
    public class RepxTemplateWizard : ReportTemplateWizardBase {
        const string ReportingCorePackageName = "DevExpress.Reporting.Core";
        /// <summary>
        /// Read from the container in CreateClient; stays null when the registered customization
        /// service is not the VSXtraReportModel variant, and OnCustomize then skips it.
        /// </summary>
        IWizardCustomizationService<VSXtraReportModel> wizardCustomizationService;
        /// <summary>
        /// Set only when CreateClient chose the external-process designer and it started; otherwise
        /// null.
        /// </summary>
        ExternalDesignerToolLauncher externalToolLauncher;
        /// <summary>
        /// Created in CreateAndStartExternalDesignerTool; while it is null, LogMessage only writes
        /// warnings and errors to the Visual Studio output pane.
        /// </summary>
        DevExpress.XtraReports.Design.Tool.Services.ILog log;
        /// <summary>
        /// Controls item renaming, the wizard settings flag and whether the designer subtype is set
        /// after the run.
        /// </summary>
        bool IsRepxTemplate { get; set; }
        protected override string WindowVSViewKind { get { return "{00000000-0000-0000-0000-000000000000}"; } }
        protected override void BeforeRunStarted(Dictionary<string, string> replacementsDictionary) {
            base.BeforeRunStarted(replacementsDictionary);
            // The key must exist and match "Repx" exactly, case included; otherwise the flag keeps
            // its false default.
            if(replacementsDictionary.TryGetValue("$reporttemplatetype$", out string type) && type == "Repx") {
                IsRepxTemplate = true;
            }
            // A project that already references the XtraReports assembly needs no package, so the
            // install steps are skipped.
            if(DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.IsReferenceExists(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project), $"DevExpress.XtraReports.v23.2"))
                return;
            // NuGet services are reached through the MEF component model host; without it
            // installation is skipped silently.
            if(!(ServiceProvider.GetService(typeof(SComponentModel)) is IComponentModel compositionService))
                return;
            ExportProvider provider = compositionService.DefaultExportProvider;
            var accessor = new VsPackageInstallerServicesAccessor(provider);
            if(Project == null || accessor.IsPackageInstalled(Project, ReportingCorePackageName)) 
                return;
            // Reached only when the project exists and the package is not yet installed.
            InstallReportingCorePackage(provider);
        }
        /// <summary>
        /// Renames new .repx items until neither a base.cs nor a base.designer.cs exists beside
        /// them. Example: "Report.repx" with Report.cs present tests "Report" (taken), then
        /// "Report1" (free), and renames the item "Report1.repx". The suffix is appended to the
        /// original base name, so it replaces the previous number instead of accumulating.
        /// </summary>
        protected override void CheckNewProjectItemName(ProjectItem projectItem) {
            if(!IsRepxTemplate)
                return;
            string baseName = Path.GetFileNameWithoutExtension(projectItem.Name);
            string extension = Path.GetExtension(projectItem.Name);
            var count = 1;
            var itemBaseName = baseName;
            while(ShouldChangeRepxItemName(itemBaseName, projectItem))
                itemBaseName = string.Format("{0}{1}", baseName, count++);
            DevExpress.Projects.DXTemplateGallery.DTEUtils.RenameItem(projectItem, itemBaseName + extension);
        }
        /// <summary>
        /// Returns true when a sibling file with the given base name and a .cs or .designer.cs
        /// extension exists in the item's folder; if the folder cannot be derived from FullPath it
        /// returns false, which ends the rename loop.
        /// </summary>
        static bool ShouldChangeRepxItemName(string baseName, ProjectItem projectItem) {
            string[] extensions = new[] { ".cs", ".designer.cs" };
            var filePath = projectItem.Properties.Item("FullPath").Value as string;
            string path = System.IO.Path.GetDirectoryName(filePath);
            if(string.IsNullOrEmpty(path))
                return false;
            foreach(string extension in extensions) {
                var itemName = baseName + extension;
                if(DevExpress.Projects.DXTemplateGallery.DTEUtils.IsItemExist(projectItem.Collection, path, itemName))
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Installs from the local DevExpress NuGet folder; the version stays null when that folder
        /// does not exist. Any exception is logged as a warning instead of stopping the wizard, and
        /// the finally block restores the cursor on both paths.
        /// </summary>
        void InstallReportingCorePackage(ExportProvider provider) {
            string source = SystemHelper.NugetPackagesPath;
            string packageVersion = null;
            if(Directory.Exists(source))
                packageVersion = GetDXNugetPackageVersion(source);
            try {
                Cursor.Current = Cursors.WaitCursor;
                var packageInstallerAccessor = new VsPackageInstallerInterfaceAccessor(provider);
                packageInstallerAccessor.InstallPackage(source, Project, ReportingCorePackageName, packageVersion, false);
            }
            catch(Exception e) {
                // LogMessage writes this to the log when one exists and, being a warning, also to
                // the output pane.
                LogWarning(source, packageVersion, e);
            }
            finally {
                Cursor.Current = Cursors.Default;
            }
        }
        /// <summary>
        /// The assembly-resolve service is disposed right after base initialization, so it is
        /// active only for that call.
        /// </summary>
        protected override void InitWizardModel() {
            using(new CRAssemblyResolveService(ServiceProvider))
                base.InitWizardModel();
        }
        protected override void ValidateBeforeRunStarted(Dictionary<string, string> replacementsDictionary) {
            base.ValidateBeforeRunStarted(replacementsDictionary);
            ValidateBeforeRunStarted();
        }
        /// <summary>
        /// Each check shows a warning and throws WizardCancelledException to abort the wizard; the
        /// first rejects unsupported target frameworks, the second a project that references a
        /// different DevExpress version, which is written into dxVersion and shown next to
        /// DXVersion.
        /// </summary>
        void ValidateBeforeRunStarted() {
            if(!ReportProjectHelper.IsNetStandardOrAspNetCoreSupported(Project)) {
                ShowMessage(WrongTargetFramework, MessageBoxIcon.Warning);
                throw new WizardCancelledException();
            }
            string dxVersion = null;
            if(DevExpress.Utils.Design.ProjectHelper.IsAnotherDxVersionReferenced(Project, ref dxVersion, true)) {
                ShowMessage(string.Format(WrongDXVersionReferenceFormat, DXVersion, dxVersion), MessageBoxIcon.Warning, WrongDXVersionReferenceHelpUrlCaption, WrongDXVersionReferenceHelpUrl);
                throw new WizardCancelledException();
            }
        }
        /// <summary>
        /// Builds one ServiceContainer over the wizard's provider, fills it with wizard services,
        /// optionally overrides some of them for the external designer process, and hands it to the
        /// returned client.
        /// </summary>
        protected override VSXtraReportWizardClient CreateClient() {
            var container = new ServiceContainer(ServiceProvider);
            // ServiceHelper lets the shared initializer add and replace services in this
            // container.
            CRReportDesignerBase.InitializeWizardServicesInternal(new ServiceHelper(container), container);
            var designerSettings = new DevExpress.XtraReports.Design.Native.DesignerSettingsManager();
            designerSettings.LoadSettings();
            // The choice depends on the active project's DTE and the designer settings just loaded
            // from storage.
            bool useExternalProcessDesigner = ExternalProcessHelper.UseDesignerWithExternalProcess(ReportProjectHelper.GetActiveProject(ServiceProvider)?.DTE as DTE2, designerSettings?.Settings);
            if(useExternalProcessDesigner) {
                // The external tool resolves services lazily from this same container.
                externalToolLauncher = CreateAndStartExternalDesignerTool(type => container.GetService(type));
                // If the tool failed to start, the launcher is null and the in-process services
                // registered above stay in place.
                if(externalToolLauncher != null) {
                    container.AddService(externalToolLauncher);
                    container.AddService(log);
                    // Type resolution is switched to a CRTypeResolutionService supplied on demand
                    // by the callback.
                    container.ReplaceService(typeof(ITypeResolutionService), delegate (IServiceContainer sc, Type type) {
                            return new CRTypeResolutionService(container, null, true);
                        }
                    );
                    container.AddService(typeof(IDataConnectionFactoryPatcher), new DevExpress.XtraReports.Design.NetCore.Patchers.CRDataConnectionFactoryPatcher(container, false));
                }
            }
            wizardCustomizationService = container.GetService<DevExpress.XtraReports.Wizards.IWizardCustomizationService>() as IWizardCustomizationService<VSXtraReportModel>;
            var result = new VSXtraReportWizardClient(container.GetService<DevExpress.DataAccess.Wizard.Services.IConnectionStorageService>(), container.GetService<DevExpress.Entity.ProjectModel.ISolutionTypesProvider>(), container.GetService<DevExpress.Data.Entity.IConnectionStringsProvider>(), parameterService, container);
            result.CustomQueryValidator = new DevExpress.DataAccess.Design.VSCustomQueryValidator();
            result.Options = DevExpress.DataAccess.Wizard.SqlWizardOptions.AllowSetCustomSql | DevExpress.DataAccess.Wizard.SqlWizardOptions.AllowSetParameters | DevExpress.DataAccess.Wizard.SqlWizardOptions.AllowTablesRelations;
            // Database credentials are never saved; MongoDB sensitive info is removed through the
            // registration below.
            result.DatabaseCredentialsSavingBehavior = DevExpress.DataAccess.Wizard.SensitiveInfoSavingBehavior.Never;
            result.EFOptions = DevExpress.DataAccess.Wizard.EFWizardOptions.AllowSelectStoredProcedures;
            result.JsonConnectionStorageService = container.GetService<DevExpress.DataAccess.Wizard.Services.IJsonConnectionStorageService>();
            result.MongoDBConnectionStorageService = container.GetService<DevExpress.DataAccess.Wizard.Services.IMongoDBConnectionStorageService>();
            result.DataSourceFactory = new DevExpress.XtraReports.Wizards.Native.DataSourceFactory(container);
            // The argument is true for class-based reports and false for .repx templates.
            result.ReportWizardSettings = GetReportWizardSettings(!IsRepxTemplate);
            // Runs whenever the client registers dependencies, exposing the project, this service
            // container and the MongoDB saving behavior to its IoC container.
            result.DependencyRegistered += delegate (object s, DevExpress.Utils.IoC.IntegrityContainer c) {
                c.RegisterInstance<EnvDTE.Project>(this.Project);
                c.RegisterInstance<IServiceProvider>(container);
                c.RegisterInstance<DevExpress.DataAccess.Wizard.MongoDBSensitiveInfoSavingBehavior>(DevExpress.DataAccess.Wizard.MongoDBSensitiveInfoSavingBehavior.MongoDBSensitiveInfoRemoving);
            };
            return result;
        }
        /// <summary>
        /// Clearing log after disposal stops LogMessage from writing to it; base cleanup runs last.
        /// </summary>
        protected override void OnEndOfWizard() {
            externalToolLauncher?.Dispose();
            if(log != null) {
                log.Dispose();
                log = null;
            }
            base.OnEndOfWizard();
        }
        /// <summary>
        /// The designer subtype is set before base finishing, and only for class-based reports.
        /// </summary>
        protected override async Task RunFinishedCoreAsync() {
            if(!IsRepxTemplate) {
                await SetSubTypeAsync();
            }
            await base.RunFinishedCoreAsync();
        }
        /// <summary>
        /// Walks from the item's project to its hierarchy, gets the root item's service provider,
        /// requests the service by GUID and throws when it is absent. The accessor then marks the
        /// item's first file with the "XtraReport" designer type, and the returned task completes
        /// when that call does.
        /// </summary>
        Task SetSubTypeAsync() {
            IProject project = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(ProjectItem.ContainingProject);
            IVsHierarchy hierarchy = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetHierarchy(project).As<IVsHierarchy>();
            var vsProject = (IVsProject)hierarchy;
            vsProject.GetItemContext(Microsoft.VisualStudio.VSConstants.VSITEMID_ROOT, out Microsoft.VisualStudio.OLE.Interop.IServiceProvider serviceProvider);
            var sp = new Microsoft.VisualStudio.Shell.ServiceProvider(serviceProvider);
            object obj = sp.GetService(new Guid("68852308-3589-46F9-88B6-594150BBF562"));
            if(obj == null) {
                throw new Exception("Service of type IProjectItemDesignerTypeUpdateService is not found.");
            }
            var wrapper = new ProjectItemDesignerTypeUpdateServiceAcessor(obj);
            return wrapper.SetProjectItemDesignerTypeAsync(ProjectItem.FileNames[0], "XtraReport");
        }
        /// <summary>
        /// Forwards add and replace requests straight to the wrapped container.
        /// </summary>
        class ServiceHelper : ReportDesignerBase.IServiceHelper {
            IServiceContainer serviceContainer;
            public ServiceHelper(IServiceContainer serviceContainer) {
                this.serviceContainer = serviceContainer;
            }
            public void AddService(Type serviceType, ServiceCreatorCallback callback) {
                serviceContainer.AddService(serviceType, callback);
            }
            public void ReplaceService(Type serviceType, ServiceCreatorCallback callback) {
                serviceContainer.ReplaceService(serviceType, callback);
            }
        }
        /// <summary>
        /// Creates a logger and client under a fresh correlation id, builds the launcher, registers
        /// it when ServiceProvider is a container, and waits for the launch with an int.MaxValue
        /// timeout. A cancelled launch throws, which the catch below turns into a null result. On
        /// success it passes the project deps.json paths and the data directory to the external
        /// tool.
        /// </summary>
        ExternalDesignerToolLauncher CreateAndStartExternalDesignerTool(Func<Type, object> getServiceFunc) {
            ExternalDesignerToolLauncher externalToolLauncher = null;
            try {
                string correlationUid = Guid.NewGuid().ToString();
                log = VSDesignerLogManagerHelper.GetLogger(correlationUid);
                LogMessage(LogMessageType.Info, $"Start ExternalDesignerTool({correlationUid})");
                var client = new DesignerClientImplementation() { LogMessage = LogMessage, GetServiceFunc = getServiceFunc };
                EnvDTE.Project project = ServiceProvider.GetService<EnvDTE.Project>();
                externalToolLauncher = ExternalProcessHelper.CreateExternalDesignerTool(correlationUid, project, ServiceProvider.GetService(typeof(SVsShell)) as IVsShell, client, () => ServiceProvider, LogMessage);
                if(ServiceProvider is IServiceContainer container) {
                    container.AddService(typeof(ExternalDesignerToolLauncher), externalToolLauncher);
                }
                Task<bool> launchTask = externalToolLauncher.RunAsync(forWizard: true);
                externalToolLauncher.WaitTask(launchTask, int.MaxValue);
                if(launchTask.IsCanceled)
                    throw new OperationCanceledException();
                externalToolLauncher.ExternalDesignerToolWrapper.SetProjectDepsJsonFilesAsync(externalToolLauncher.ProjectDepsJsonPaths);
                var connStringsProvider = ServiceProvider.GetService<IConnectionStringsService>();
                // Without the connection-strings service the data directory is not sent; only a
                // warning is logged.
                if(connStringsProvider == null)
                    LogMessage(LogMessageType.Warning, "CreateAndStartExternalDesignerTool: connectionStringService = null");
                else
                    externalToolLauncher.ExternalDesignerToolWrapper.SetDataDirectoryAsync(CRNet5ReportDesigner.GetDataDirectory(connStringsProvider));
                return externalToolLauncher;
            }
            catch(Exception e) {
                externalToolLauncher?.CollectDiagnosticInfo();
                LogMessage(LogMessageType.Error, string.Format("CreateAndStartExternalDesignerTool: ERROR: {0}", e));
                externalToolLauncher?.Dispose();
            }
            return null;
        }
        /// <summary>
        /// Base customization runs first, then the customization service, when one was found.
        /// </summary>
        protected override void OnCustomize(DevExpress.DataAccess.UI.Wizard.IWizardCustomization<VSXtraReportModel> customization) {
            base.OnCustomize(customization);
            wizardCustomizationService?.CustomizeReportWizardSafely(customization);
        }
        void LogWarning(string nugetPackagesPath, string packageVersion, Exception e) {
            LogMessage(LogMessageType.Warning, string.Format("Source: {0}\r\nVersion: {1}\r\nException: {2}", nugetPackagesPath, packageVersion, e));
        }
        /// <summary>
        /// Trims trailing CR/LF and prefixes the message type and local time. With a log present,
        /// Info, Warning and Error go to the matching log level. Warnings and errors pass the
        /// bitwise test and are also written to the Visual Studio output pane, unless no service
        /// provider or project is available, in which case the method returns quietly.
        /// </summary>
        void LogMessage(LogMessageType messageType, string message) {
            message = message.TrimEnd('\r', '\n');
            string result = $"DevExpress XtraReport Designer(Wizard) {messageType.ToString()}: {System.DateTime.Now}: {message}";
            if(log != null) {
                switch(messageType) {
                    case LogMessageType.Info:
                        log.Info(result);
                        break;
                    case LogMessageType.Warning:
                        log.Warn(result);
                        break;
                    case LogMessageType.Error:
                        log.Error(result);
                        break;
                }
            }
            if((messageType & (LogMessageType.Warning | LogMessageType.Error)) != LogMessageType.DoNothing) {
                if(ServiceProvider == null)
                    return;
                var project = ServiceProvider.GetService<EnvDTE.Project>();
                if(project == null)
                    return;
                var output = new VSOutputService(project.DTE as DTE2);
                output.OutputString(result + "\r\n");
            }
        }
        /// <summary>
        /// Calls IProjectItemDesignerTypeUpdateService on an object of unknown static type by
        /// naming the interface and method, and casts the result to Task.
        /// </summary>
        class ProjectItemDesignerTypeUpdateServiceAcessor : DevExpress.Utils.Design.InterfaceAccessor {
            public ProjectItemDesignerTypeUpdateServiceAcessor(object obj) : base(obj, "Microsoft.VisualStudio.Shell.Services.IProjectItemDesignerTypeUpdateService") {
            }
            public Task SetProjectItemDesignerTypeAsync(string projectItemPath, string designerType) {
                return (Task)InvokeMethod("SetProjectItemDesignerTypeAsync", projectItemPath, designerType);
            }
        }
        /// <summary>
        /// Picks a version from the local .nupkg files by stripping the package name and dot from
        /// each file name. It returns null when the folder is missing or holds no match, and the
        /// only version when there is one. Otherwise, with DXVersion "1.2.3", it prefers a version
        /// starting "1.2.4-pre", then one starting "1.2.3-", then falls back to "1.2.3". Among
        /// several matches, the first one enumerated wins.
        /// </summary>
        static string GetDXNugetPackageVersion(string nugetPackagesPath) {
            if(string.IsNullOrEmpty(nugetPackagesPath) || !Directory.Exists(nugetPackagesPath))
                return null;
            string[] versions = null;
            try {
                versions = Directory
                    .EnumerateFiles(nugetPackagesPath, $"{ReportingCorePackageName}.*.nupkg")
                    .Select(x => Path.GetFileNameWithoutExtension(x).Substring(ReportingCorePackageName.Length + 1))
                    .ToArray();
            }
            catch(DirectoryNotFoundException) {
                return null;
            }
            if(versions == null || versions.Length == 0)
                return null;
            if(versions.Length == 1)
                return versions[0];
            var dxVersion = new Version(DXVersion);
            string preVersion = new Version(dxVersion.Major, dxVersion.Minor, dxVersion.Build + 1).ToString(3);
            var hotFixPrefix = preVersion + "-pre";
            preVersion = (from v in versions where v.StartsWith(hotFixPrefix) select v).FirstOrDefault();
            if(!string.IsNullOrEmpty(preVersion))
                return preVersion;
            var preRealeasePrefix = dxVersion.ToString(3) + "-";
            var preReleaseVersion = (from v in versions where v.StartsWith(preRealeasePrefix) select v).FirstOrDefault();
            if(!string.IsNullOrEmpty(preReleaseVersion))
                return preReleaseVersion;
            return dxVersion.ToString(3);
        }
    }
}
