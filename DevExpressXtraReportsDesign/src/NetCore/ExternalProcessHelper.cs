/*
 * Runs the report designer against a separate external designer process when the IDE is at least
 * VS2019 and the designer settings enable it. The constructor launches that process at once and
 * starts it asynchronously. Initialize later attaches it to the designer host, waits for startup
 * and then registers the remote data-source editor services, reporting the outcome through a
 * callback. Build begin and end events are passed on to the process. Repeated startup failures are
 * counted in a static field shared by every instance, which eventually triggers a failover notice
 * to the legacy designer.
 */
using System;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using DevExpress.Data.Utils;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Native.Sql.Patchers;
using DevExpress.DataAccess.UI.EntityFramework;
using DevExpress.DataAccess.UI.MongoDB;
using DevExpress.DataAccess.UI.ObjectBinding;
using DevExpress.DataAccess.UI.Sql;
using DevExpress.DataAccess.UI.XPObjectSource;
using DevExpress.DataAccess.Wizard.Native;
using DevExpress.Printing.Utils;
using DevExpress.Utils.Design;
using DevExpress.VisualStudioInterop.Base.Helpers;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraPrinting.Preview;
using DevExpress.XtraReports.Design.Communication;
using DevExpress.XtraReports.Design.Native;
using DevExpress.XtraReports.Design.NetCore.CodeDom;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Design.NetCore.Patchers;
using DevExpress.XtraReports.Design.NetCore.Wizard.Native;
using DevExpress.XtraReports.Design.NetCore.Wizard.Remote;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.Services;
using DevExpress.XtraReports.Wizard;
using EnvDTE;
using Microsoft.VisualStudio.Shell.Interop;

namespace DevExpress.XtraReports.Design.NetCore
{
    using System;
    using System.ComponentModel.Design;
    using System.ComponentModel.Design.Serialization;
    using System.Threading.Tasks;
    using DevExpress.DataAccess.Design;
    using DevExpress.DataAccess.Native.Sql.Patchers;
    using DevExpress.DataAccess.UI.EntityFramework;
    using DevExpress.DataAccess.UI.MongoDB;
    using DevExpress.DataAccess.UI.ObjectBinding;
    using DevExpress.DataAccess.UI.Sql;
    using DevExpress.DataAccess.UI.XPObjectSource;
    using DevExpress.DataAccess.Wizard.Native;
    using DevExpress.Printing.Utils;
    using DevExpress.XtraPrinting.Native;
    using DevExpress.XtraPrinting.Preview;
    using DevExpress.XtraReports.Design.Communication;
    using DevExpress.XtraReports.Design.NetCore.CodeDom;
    using DevExpress.XtraReports.Design.NetCore.Patchers;
    using DevExpress.XtraReports.Design.NetCore.Wizard.Native;
    using DevExpress.XtraReports.Design.VSCore;
    using DevExpress.XtraReports.Design.VSCore.Services;


    /// <summary>
    /// Owns one external designer launcher per designer instance. The constructor must run before
    /// Initialize, and Initialize must run before the build events can reach a host.
    /// </summary>
    internal class ExternalProcessHelper
    {
        /// <summary>
        /// Static, so it counts failed startups across every helper in the process. It is reset to
        /// 0 by any successful startup.
        /// </summary>
        static int brokenDesignerCount = 0;
        /// <summary>
        /// Failover happens only once the shared failure count exceeds this value, so the sixth
        /// consecutive failed startup is the first to trigger it.
        /// </summary>
        private int legacyModeFailoverThresholdValue = 5;

        ExternalDesignerToolLauncher externalDesignerTool;
        /// <summary>
        /// Holds the launcher's run task at first. Initialize replaces it with the full
        /// initialization chain, which is the task GetInitializationTask hands out.
        /// </summary>
        Task externalDesignerToolRunTask;

        Action<LogMessageType, string> logMessage;
        DesignerSettingsManager settingsManager;
        IDesignerLoaderHost host;
        Func<IServiceProvider> serviceProviderFunc;
        string designerId;
        IXRDNotificationService xRDNotificationService;
        Project project;
        IVsShell shell;
        /// <summary>
        /// Set when the launcher could not be created or the process did not become ready. Cleared
        /// on a successful startup.
        /// </summary>
        bool brokenMode;

        private Project Project => project;
        private DesignerSettings Settings
        {
            get
            {
                // The settings are created and loaded on first access only, so later reads reuse
                // the same manager.
                if (settingsManager == null)
                {
                    settingsManager = new DesignerSettingsManager();
                    settingsManager.LoadSettings();
                }
                return settingsManager?.Settings;
            }
        }

        /// <summary>
        /// True only when the external process is enabled and the failure count has not forced a
        /// failover. FailoverToLegacyNetCoreDesigner may also show a notification as a side effect.
        /// </summary>
        internal bool ProccessStarted => UseDesignerWithExternalProcess() && !FailoverToLegacyNetCoreDesigner();

        public ExternalProcessHelper(string designerId, Project project, IVsShell shell, Func<IServiceProvider> shellServiceProviderFunc, Action<LogMessageType, string> logMessage)
        {
            this.logMessage = logMessage;
            this.designerId = designerId;
            this.serviceProviderFunc = shellServiceProviderFunc;
            this.project = project;
            this.shell = shell;

            // Launching here lets the external process start while the designer is still loading,
            // before Initialize supplies a host.
            Create();
        }

        /// <summary>
        /// Matches target monikers such as "netstandard2.0", "netcoreapp3.1", "net6.0" and
        /// "net6.0-windows10.0.19041". A moniker with no dot, such as "net48", does not match.
        /// </summary>
        static Regex[] supportedTargets = {
                    new Regex("^netstandard[2]\\.[0|1]$", RegexOptions.IgnoreCase) ,                
                    new Regex("^netcoreapp[0-9]\\.[0-9]$", RegexOptions.IgnoreCase),
                    new Regex("^net[0-9]{1,2}\\.[0-9](-windows([0-9]|\\.)+)?$", RegexOptions.IgnoreCase),
                };

        private void Create()
        {
            logMessage(LogMessageType.Info, "DX Version: 23.2.3.0");

            if (UseDesignerWithExternalProcess())
            {
                try
                {
                    logMessage(LogMessageType.Info, "Start ExternalDesignerTool(" + designerId + ")");

                    // The lambda reads the host field when it is called, not when it is created.
                    // Service requests made after Initialize therefore reach the real host, and
                    // earlier requests return null.
                    var clientImplementation = new DesignerClientImplementation { LogMessage = logMessage, GetServiceFunc = (type) => { return host?.GetService(type); } };

                    externalDesignerTool = CreateExternalDesignerTool(designerId, project, shell, clientImplementation, serviceProviderFunc, logMessage);
                    // The task is not awaited here. Initialize awaits it later through
                    // FinishInitializationAsync.
                    externalDesignerToolRunTask = externalDesignerTool.RunAsync(true);
                }
                catch (Exception e)
                {
                    // A failure is logged and swallowed. If the launcher was never assigned, it
                    // stays null, and Initialize will then enter broken mode.
                    logMessage(LogMessageType.Error, "GENERAL FAILURE: " + e);

                    externalDesignerTool?.CollectDiagnosticInfo();

                }
            }
        }

        /// <summary>
        /// finishInitialization receives true after an asynchronous startup has been awaited. It
        /// receives false when the external process is not used or there is no run task. It is
        /// never called when the launcher is missing.
        /// </summary>
        internal void Initialize(IDesignerLoaderHost host, IXRDNotificationService xRDNotificationService, DevExpress.XtraReports.Design.Tool.Services.ILog log, Action<bool> finishInitialization)
        {
            this.host = host;
            this.xRDNotificationService = xRDNotificationService;

            if (UseDesignerWithExternalProcess())
            {
                VerifyDXVersion(log);

                // The launcher is missing because Create failed. The method returns without
                // registering services or calling finishInitialization, and the failure count is
                // not incremented on this path.
                if (externalDesignerTool == null)
                {
                    brokenMode = true;
                    return;
                }

                // The launcher is exposed as a host service before startup completes, so other
                // components can find it while the process is still starting.
                host.AddService(externalDesignerTool);

                InitDesignerSerializationManager();

                if (externalDesignerTool.ProjectBuildRequired && xRDNotificationService != null)
                {
                    xRDNotificationService.ShowXRDMessage(XRDType.BUILD);
                }

                // The stored task is replaced with the continuation. Callers of
                // GetInitializationTask then wait for service registration as well as process
                // startup.
                if (externalDesignerToolRunTask != null)
                {
#pragma warning disable VSTHRD002
                    if (!externalDesignerToolRunTask.IsCompleted)
                    {
                        logMessage(LogMessageType.Info, "Waiting ExternalDesignerTool(" + externalDesignerTool.DesignerId + ")");
                    }
                    externalDesignerToolRunTask = FinishInitializationAsync(externalDesignerToolRunTask, finishInitialization);
#pragma warning restore VSTHRD002
                    return;
                }
            }

            // This is reached when the external process is disabled or no run task exists, and it
            // tells the caller that no remote initialization happened.
            if (finishInitialization != null)
            {
                finishInitialization(false);
            }
        }

        internal Task GetInitializationTask()
        {
            return externalDesignerToolRunTask;
        }

        /// <summary>
        /// Exceptions from the launch task are logged but do not stop the sequence. The core step
        /// still runs and decides between ready and broken by checking ExternalProcessReady.
        /// </summary>
        private async Task FinishInitializationAsync(Task externalDesignerToolRunTask, Action<bool> finishInitialization)
        {
            try
            {
                await externalDesignerToolRunTask;
            }
            catch (Exception e)
            {
                logMessage(LogMessageType.Error, "GENERAL FAILURE: " + e);

                externalDesignerTool?.CollectDiagnosticInfo();
            }

            // This runs even after a failed launch, so a broken startup still raises the
            // connection error and bumps the failure count before the callback fires.
            await FinishInitializationCoreAsync();

            // The callback receives true here even when the process turned out not to be ready.
            // The outcome is reported only through broken mode and the notification.
            finishInitialization?.Invoke(true);
        }

        private async Task FinishInitializationCoreAsync()
        {
            if (externalDesignerTool.ExternalProcessReady)
            {
                logMessage(LogMessageType.Info, "Started ExternalDesignerTool(" + externalDesignerTool.DesignerId + ")");

                // The deps.json paths are sent to the process before any remote editor service is
                // registered.
                await externalDesignerTool.ExternalDesignerTool.SetProjectDepsJsonFilesAsync(externalDesignerTool.ProjectDepsJsonPaths);

                // A successful startup resets the shared failure count, so failover requires
                // consecutive failures.
                brokenDesignerCount = 0;
                brokenMode = false;

                // The remote editor and customization services are registered as factory delegates
                // on the host. Only the collection type-name provider and the connection factory
                // patcher are given as ready-made instances.
                host.AddService<IEFEditorsCustomizationService>(() => new CRRemoteEFEditorsCustomization(host));
                host.AddService<IObjectEditorsCustomizationService>(() => new CRRemoteObjectEditorsCustomizationService(host));
                host.AddService<IXPObjectSourceEditorsCustomizationService>(() => new CRRemoteXPObjectSourceEditorsCustomizationService(host));

                host.AddService<ISqlEditorsCustomizationService>(() => new Wizard.Remote.SQL.CRRemoteSqlEditorsCustomizationService(host));
                host.AddService<ICollectionDataSourceTypeNamesProvider>((ICollectionDataSourceTypeNamesProvider)externalDesignerTool.ExternalDesignerToolWrapper);
                host.AddService<IObjectTypeInfoProvider>(() => new CRRemoteObjectTypeInfoProvider(host));
                host.AddService<IDataConnectionFactoryPatcher>(new CRDataConnectionFactoryPatcher(host, false));
                host.AddService<IMongoDBEditorsCustomizationService>(() =>
                {
                    // This factory also sets a static type on MongoDBDatabase each time it runs,
                    // before it builds the remote MongoDB service.
                    DevExpress.DataAccess.Native.MongoDB.MongoDBDatabase.TypeObjectId = typeof(DevExpress.XtraReports.Design.DataAccess.MongoDB.ObjectId);
                    return new DevExpress.XtraReports.Design.NetCore.Wizard.Remote.MongoDB.CRRemoteMongoDBEditorsCustomizationService(host);
                });
            }
            else
            {
                logMessage(LogMessageType.Error, "ERROR: external process is not ready!");
                externalDesignerTool?.CollectDiagnosticInfo();

                brokenMode = true;
            }

            // Both failure routes end here: the process was not ready, or broken mode was already
            // set.
            if (brokenMode)
            {
                xRDNotificationService?.ShowXRDMessage(XRDType.CONNECTIONERROR);
                brokenDesignerCount++;
            }
        }

        /// <summary>
        /// A CRSerializationProvider is added to the host's existing serialization manager. If the
        /// host has none, a manager built with that provider is registered as a factory.
        /// </summary>
        void InitDesignerSerializationManager()
        {
            var dsm = host.GetService<IDesignerSerializationManager>();
            if (dsm == null)
            {
                host.AddService<IDesignerSerializationManager>(() =>
                {
                    IDesignerSerializationManager d = new DesignerSerializationManager(host);
                    d.AddSerializationProvider(new CRSerializationProvider());
                    return d;
                });
            }
            else
            {
                dsm.AddSerializationProvider(new CRSerializationProvider());
            }
        }

        /// <summary>
        /// Exceptions are logged rather than thrown, so a failure here cannot break the IDE build
        /// event. If the launcher is null, this does nothing.
        /// </summary>
        internal void OnBuildBegin()
        {
            try
            {
                externalDesignerTool?.OnBuildBegin();
            }
            catch (Exception exc)
            {
                logMessage(LogMessageType.Error, string.Format("OnBuildBegin: {0}", exc));
            }
        }

        /// <summary>
        /// Returns true only when a launcher exists and both the build-done notification and the
        /// remote configuration finished without throwing.
        /// </summary>
        internal bool OnBuildDone()
        {
            try
            {
                if (externalDesignerTool != null)
                {
                    externalDesignerTool.OnBuildDone();

                    var projectPath = System.IO.Path.GetDirectoryName(project.FullName);
                    // The remote process is reconfigured after every build, using the project
                    // directory and the host's connection strings service, if there is one.
                    Designers.CRNet5ReportDesigner.ConfigureRemoteDesigerProcess(externalDesignerTool, host?.GetService<IConnectionStringsService>(), projectPath);

                    return true;
                }
            }
            catch (Exception exc)
            {
                logMessage(LogMessageType.Error, string.Format("OnBuildDone: {0}", exc));
            }
            return false;
        }

        internal void Dispose()
        {
            if (externalDesignerTool != null)
            {
                externalDesignerTool.Dispose();
                // Clearing the field makes repeated Dispose calls and later build events no-ops.
                externalDesignerTool = null;
            }
        }

        bool FailoverToLegacyNetCoreDesigner()
        {
            // The failover needs both the current broken state and a failure count above the
            // threshold. For example, six broken startups in a row give a count of 6, which is
            // greater than 5.
            if (brokenMode && brokenDesignerCount > legacyModeFailoverThresholdValue)
            {
                xRDNotificationService?.ShowXRDMessage(XRDType.OBSOLETE);
                return true;
            }

            return false;
        }

        bool UseDesignerWithExternalProcess()
        {
            // A missing project or DTE yields a null DTE2 here. Any exception that causes is
            // absorbed by the static overload.
            return UseDesignerWithExternalProcess(Project?.DTE as EnvDTE80.DTE2, this.Settings);
        }

        /// <summary>
        /// Returns true only when the IDE is VS2019 or later and the setting is on. Any exception,
        /// such as one from null settings, counts as false.
        /// </summary>
        internal static bool UseDesignerWithExternalProcess(EnvDTE80.DTE2 dte2, DevExpress.XtraReports.Design.Native.DesignerSettings designerSettings)
        {
            try
            {
                return DevExpress.Projects.DXTemplateGallery.DTEUtils.IsVS2019OrHigher(dte2) && designerSettings.UseReportDesignerWithExternalProcess;
            }
            catch
            {
                // ignored
            }
            return false;
        }

        /// <summary>
        /// Builds the launcher without starting it. The caller is responsible for calling RunAsync.
        /// </summary>
        internal static ExternalDesignerToolLauncher CreateExternalDesignerTool(string designerId, Project project, IVsShell shell, DesignerClientImplementation clientImplementation, Func<IServiceProvider> getProviderFunc, Action<LogMessageType, string> logMessageAction)
        {
            ExternalToolLauncherContext externalToolContext = CreateExternalToolLauncherContext(project, shell);

            var externalDesignerTool = new ExternalDesignerToolLauncher(designerId, clientImplementation, externalToolContext, logMessageAction);

            // The client receives the project output location from the launcher's
            // CopyProjectOutput.
            clientImplementation.ProjectOutputDirectory = externalDesignerTool.CopyProjectOutput;

            // The wrapper is built on demand. It reads the launcher's ExternalDesignerTool at call
            // time and shares the context's BackgroundService.
            externalDesignerTool.GetExternalDesignerToolWrapperFunc = () =>
            {
                return new ExternalDesignerToolWrapper(externalToolContext.BackgroundService, externalDesignerTool.ExternalDesignerTool, getProviderFunc, logMessageAction);
            };

            return externalDesignerTool;
        }

        /// <summary>
        /// The platform, target framework and WebAssembly check are stored as delegates, so they
        /// reflect the project's active configuration when the launcher queries them, not when the
        /// context is built.
        /// </summary>
        public static ExternalToolLauncherContext CreateExternalToolLauncherContext(Project project, IVsShell shell)
        {
            var externalToolContext = new ExternalToolLauncherContext();
            CalculateProjectOutputs(project, shell, out var projectOutput, out var projectDepsJsonPaths);

            var additionalProbingPaths = new System.Collections.Generic.List<string>();

            // The NuGet global packages folder is added as an extra assembly probing path only
            // when it resolves to a non-blank string.
            var localNugetPackages = NugetPackagesHelper.GetNugetGlobalPackagesFolder(AssemblyResolver.FindInCurrentDomain);
            if (!string.IsNullOrWhiteSpace(localNugetPackages))
                additionalProbingPaths.Add(localNugetPackages);

            externalToolContext.SetIsWasmProjectFunc(() => { return GetIsWasmProject(project); });

            // A project version that cannot be parsed becomes Version 0.0.
            externalToolContext.ProjectVersion = ParseVersion(project.Properties.Item("Version").Value.ToString());
            externalToolContext.ProjectOutputPath = projectOutput;
            externalToolContext.ProjectDepsJsonPaths = projectDepsJsonPaths;
            externalToolContext.AdditionalProbingPaths = additionalProbingPaths;
            externalToolContext.GetPlatform = () => { return GetPlatfomTarget(project); };
            externalToolContext.GetTargetFramework = () => { return GetTargetFramework(project); };
            externalToolContext.BackgroundService = new BackgroundService();
            return externalToolContext;
        }

        /// <summary>
        /// For example, "1.2.3" parses to 1.2.3, while an empty or malformed string returns new
        /// Version(), which is 0.0.
        /// </summary>
        private static Version ParseVersion(string versionString) => Version.TryParse(versionString, out var v) ? v : new Version();
        /// <summary>
        /// Starts with the output path and deps.json paths of the default build. For multi-targeted
        /// projects it may replace them with the outputs for the first supported target framework.
        /// </summary>
        private static void CalculateProjectOutputs(Project project, IVsShell shell,out string projectOutput, out System.Collections.Generic.List<string> projectDepsJsonPaths)
        {
            var p = VisualStudioInterop.Base.VisualStudioInterop.GetProject(project);
            projectOutput = DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.GetOutputPath(p);
            projectDepsJsonPaths = DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.GetOutputDepsJsonPaths(p);

            var targets = p.Properties.Item("TargetFrameworks").Value.ToString().Split(';');
            // A single target framework, or an empty property, keeps the default outputs.
            if (targets.Length <= 1)
                return;

            // The first matching moniker in project order wins. For "net48;net6.0-windows",
            // "net48" fails every pattern and "net6.0-windows" is chosen.
            var target = targets.FirstOrDefault(x => supportedTargets.Any(r => r.IsMatch(x)));

            if (target == null) return;

            var reportingPackageGuid = new Guid("88125B50-3359-46F5-89D4-76EAAFA1F7BF");
            // The package is loaded by its GUID. If loading fails, the default outputs are kept.
            var result = shell.LoadPackage(ref reportingPackageGuid, out var package);

            if (result == Microsoft.VisualStudio.VSConstants.S_OK)
            {
                var config = p.ConfigurationManager.ActiveConfiguration;

                // The last two slots are left null for the method's output values.
                var parameters = new object[] { project, config.ConfigurationName, config.PlatformName,  target, null, null };

                // The method is called by reflection. Reflection copies out and ref results back
                // into the argument array, which is why slots 4 and 5 are read afterwards.
                var success = (bool)package.GetType().GetMethod("TryGetProjectOutputPath").Invoke(package, parameters);
                if (success) {
                    projectOutput = (string)parameters[4];
                    projectDepsJsonPaths = (System.Collections.Generic.List<string>)parameters[5];
                }
            }
        }

        /// <summary>
        /// Reports a WebAssembly project when any reference name contains the WebAssembly pack
        /// identifier.
        /// </summary>
        private static bool GetIsWasmProject(Project project)
        {
            var vsproject = project.Object as VSLangProj.VSProject;
            foreach (VSLangProj.Reference reference in vsproject.References)
            {
                if (reference.Name.Contains("Microsoft.NET.Sdk.WebAssembly.Pack"))
                    return true;
            }
            return false;
        }


        /// <summary>
        /// The comparison ignores case: "x86" maps to X86 and "arm64" maps to Arm64. Every other
        /// value, including "x64" and "AnyCPU", falls back to X64.
        /// </summary>
        private static PlatformTarget GetPlatfomTarget(Project project)
        {
            switch (GetPlatformTarget(project).ToLower())
            {
                case "x86":
                    return PlatformTarget.X86;
                case "arm64":
                    return PlatformTarget.Arm64;
                default:
                    return PlatformTarget.X64;
            }
        }

        private static string GetPlatformTarget(Project project)
        {
            return project.ConfigurationManager.ActiveConfiguration.Properties.Item("PlatformTarget").Value.ToString();
        }

        /// <summary>
        /// Any failure while reading the framework is reported as null rather than thrown.
        /// </summary>
        private static System.Runtime.Versioning.FrameworkName GetTargetFramework(Project project)
        {
            try
            {
                return ReportProjectHelper.GetTargetFramework(project);
            }
            catch
            {
                // ignored
            }
            return null;
        }

        /// <summary>
        /// Verifies the DX version used by the current project is the same as the Designer API version, 
        /// and if not shows a message on the designer surface to the user.
        /// </summary>
        /// <param name="log"></param>
        private void VerifyDXVersion(DevExpress.XtraReports.Design.Tool.Services.ILog log)
        {
            // The elapsed time is logged in the finally block, so it is recorded whether the check
            // passes, fails or throws.
            var sw = Stopwatch.StartNew();
            try
            {
                string errorMessage = null;
                if (DevExpress.Utils.Design.ProjectHelper.IsAnotherDxVersionReferenced(project, ref errorMessage, false))
                {
                    var dxProjectVersion = "n/a";
                    var dxVersion = DevExpress.Utils.Design.ProjectHelper.GetDxVersion(project, out errorMessage);
                    if (dxVersion != null)
                    {
                        dxProjectVersion = string.Format("{0}.{1}.{2}", dxVersion.Major, dxVersion.Minor, dxVersion.Build);
                    }

                    log?.Error("ExternalProcessHelper.VerifyDXVersion: Installed version: 23.2.3.0, DX project references version: " + dxProjectVersion);
                    xRDNotificationService?.ShowXRDMessage(XRDType.DXERROR, dxProjectVersion);
                }
            }
            catch (Exception exc)
            {
                // Errors in the check are only logged. They never stop Initialize.
                log?.Error(string.Format("ExternalProcessHelper.VerifyDXVersion: ERROR: {0}", exc));
            }
            finally
            {
                log?.Info(string.Format("ExternalProcessHelper.VerifyDXVersion: {0}", sw.Elapsed));
            }
        }
    }


}
