/*
 * Loads a report design surface from a code document and saves it back, working as a CodeDom
 * designer loader whose parse and write steps go through a document adapter that is built lazily
 * over the primary document. The shell first calls IVSMDDesignerLoader.Initialize to supply the
 * hierarchy, item id, doc data and service provider. After that, Initialize registers designer
 * services on the loader host, and PerformLoad holds the real load until the text buffer and an
 * external helper process are ready. Resource readers and writers are backed by per-culture .resx
 * child documents, which are cached in a dictionary. Shell events (renames, builds, theme changes,
 * assembly refreshes and external edits) trigger reloads, and Dispose removes the services and
 * drops the subscriptions.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using DevExpress.DataAccess.Native;
using DevExpress.DataAccess.Native.EntityFramework;
using DevExpress.DataAccess.Native.ObjectBinding;
using DevExpress.Xpo;
using DevExpress.Data.Internal;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraPrinting.Native.Extensions;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.Services;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.UI;
using EnvDTE;
using EnvDTE80;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Designer.Interfaces;
using Microsoft.VisualStudio.OLE.Interop;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Design;
using Microsoft.VisualStudio.Shell.Design.Serialization;
using Microsoft.VisualStudio.Shell.Design.Serialization.CodeDom;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.TextManager.Interop;
using Microsoft.VisualStudio.Threading;
using IServiceProvider = System.IServiceProvider;
using VsServiceProvider = Microsoft.VisualStudio.Shell.ServiceProvider;
using Task = System.Threading.Tasks.Task;
using DevExpress.XtraReports.Design.Communication;
using DevExpress.XtraReports.Design.NetCore.Services.RemoteBuildService;
using DevExpress.XtraReports.Design.InfoBar;
using DevExpress.XtraPrinting.Native.Controls.InfoBar;

namespace DevExpress.XtraReports.Design.NetCore {
    /// <summary>
    /// Serves as the CodeDom loader, the shell's designer loader, a running document table and
    /// broadcast listener, the resource service and the root class name source, all in one instance
    /// registered on its own loader host.
    /// </summary>
    public class CRCodeDesignerLoader : CodeDomDesignerLoader,
        IVSMDDesignerLoader,
        IVsRunningDocTableEvents,
        IVsRunningDocTableEvents2,
        IVsBroadcastMessageEvents,
        IResourceService,
        IRootClassNameProvider,
        ICodeDomAdapterProvider {
        /// <summary>
        /// Key under which the merged compile unit keeps its constituent units in UserData. The
        /// static constructor reads it by reflection, and DisableQuickReload uses it.
        /// </summary>
        static readonly object ConstituentCodeCompileUnitKey;
        /// <summary>
        /// UserData key, read by reflection, that DisableQuickReload sets to false on each
        /// single-type constituent unit.
        /// </summary>
        static readonly string QuickReloadKey;
        readonly ILog log;
        /// <summary>
        /// A fresh GUID string for each loader instance. It keys the logger, the notification
        /// service and the external process helper, so the log output of each open designer stays
        /// separate.
        /// </summary>
        readonly string designerId;
        VsServiceProvider serviceProvider;
        IVsHierarchy hierarchy;
        uint itemid;
        /// <summary>
        /// Raw doc data object passed in by the shell. DesignerDocDataService wraps it, and
        /// DeferredLoader subscribes to it when the buffer has not been loaded yet.
        /// </summary>
        object pDocData;
        DocData docData;
        /// <summary>
        /// Created on first access through CodeDom. It is disposed and set to null on a matching
        /// rename, so the next access rebuilds it over the document.
        /// </summary>
        CodeDomDocDataAdapter codeDomDocData;
        ITypeResolutionService typeResolutionService;
        DesignerDocDataService designerDocDataService;
        ExternalProcessHelper externalProcessHelper;
        OutputWindowLogHelper outputWindowLog;
        IVsMonitorSelection monitorSelection;
        CRAssemblyResolveService assemblyResolveHelper;
        VSInfoBarService vsInfoBarService;
        string baseEditorCaption;
        /// <summary>
        /// Started in the constructor, restarted in PerformLoad if it has been stopped, and logged
        /// then stopped in OnEndLoad. It therefore measures each load separately.
        /// </summary>
        Stopwatch reportDesignerStartingTimer;
        CodeDomLocalizationProvider codeDomLocalizationProvider;

        /// <summary>
        /// Each of these cookies is zero while the matching subscription or lookup is absent, and
        /// the advise and unadvise helpers test for zero.
        /// </summary>
        uint debuggingCookie;
        uint rdtEventsCookie;
        uint broadcastMessageCookie;

        private JoinableTaskFactory joinableTaskFactory;
        /// <summary>
        /// Window message ids for system color and theme changes. OnBroadcastMessage forces a
        /// reload for either one.
        /// </summary>
        const int WM_SYSCOLORCHANGE = 0x0015;
        const int WM_THEMECHANGED = 0x031A;
        /// <summary>
        /// Per-culture resource documents, created on the first successful lookup. Only non-null
        /// results are stored.
        /// </summary>
        Dictionary<CultureInfo, DocData> resourceDocDatas;
        /// <summary>
        /// PerformLoad captures this token and uses it both to cancel the deferred continuation and
        /// to abort its switch to the main thread once the designer is disposed.
        /// </summary>
        public CancellationToken DisposalToken { private get; set; }

        public JoinableTaskFactory JoinableTaskFactory {
            // Falls back to the shell's shared factory and caches it when no factory has been
            // assigned.
            private get => joinableTaskFactory ?? (joinableTaskFactory = ThreadHelper.JoinableTaskFactory);
            set => joinableTaskFactory = value;
        }

        public bool UseAsyncDesignerUI => true;

        uint DebuggingCookie {
            // Looks up the command UI context cookie only while it is still zero. If the monitor
            // selection service is missing, the cookie stays zero.
            get {
                if(debuggingCookie == 0 && MonitorSelection != null) {
                    Guid rguidCmdUI = new Guid("{48EA4A80-F14E-4107-88FA-8D0016F30B9C}");
                    MonitorSelection.GetCmdUIContextCookie(ref rguidCmdUI, out debuggingCookie);
                }
                return debuggingCookie;
            }
        }
        IVsMonitorSelection MonitorSelection {
            get {
                if(monitorSelection == null) {
                    monitorSelection = GetService<IVsMonitorSelection>();
                }
                return monitorSelection;
            }
        }
        bool IsDebugging {
            get {
                // Returns false when no monitor selection service can be obtained.
                if(MonitorSelection != null) {
                    int pfActive = 1;
                    MonitorSelection.IsCmdUIContextActive(DebuggingCookie, out pfActive);
                    return pfActive == 0;
                }
                return false;
            }
        }
        public CodeDomDocDataAdapter UserCodeAdapter { get { return CodeDom; } }

        CodeDomDocDataAdapter CodeDom {
            // Returns null until Initialize has set docData. After that, it builds the adapter
            // once and subscribes to its CodeDomChanged event, so that outside edits to the code
            // cause a NoFlush reload.
            get {
                if(codeDomDocData == null && docData != null) {
                    codeDomDocData = new CodeDomDocDataAdapter(serviceProvider, docData);
                    codeDomDocData.CodeDomChanged += OnExternalDocDataChange;
                }
                return codeDomDocData;
            }
        }
        string IRootClassNameProvider.ClassName {
            // Both names come from the adapter's parsed type declaration. Before the document is
            // available, the null-conditional access yields null.
            get { return CodeDom?.TypeDeclaration.Name; }
        }
        string IRootClassNameProvider.Namespace {
            get { return CodeDom?.TypeNamespace?.Name; }
        }
        protected override bool Modified {
            get { return base.Modified; }
            // Setting the flag to true also marks the underlying document as modified, so the
            // shell shows the dirty state and offers to save.
            set {
                if(value)
                    docData.Modify();
                base.Modified = value;
            }
        }
        protected override CodeDomProvider CodeDomProvider {
            get { return CodeDom.Provider; }
        }
        protected override ITypeResolutionService TypeResolutionService {
            // Each read goes through GetTypeResolutionService, which creates and wraps the service
            // once and then returns the cached instance.
            get { return GetTypeResolutionService(); }
        }

        /// <summary>
        /// Each instance gets its own designer id and a logger keyed by that id. The startup timer
        /// begins here, so the logged load time includes the time spent waiting for initialization.
        /// </summary>
        public CRCodeDesignerLoader(string path) {
            designerId = Guid.NewGuid().ToString();
            log = VSDesignerLogManagerHelper.GetLogger(designerId);
            reportDesignerStartingTimer = Stopwatch.StartNew();
        }

        /// <summary>
        /// Reads the two UserData keys once per process, by reflection, from the shell's design
        /// serialization assembly. Their values are then shared by every loader instance.
        /// </summary>
        static CRCodeDesignerLoader() {
            var serializeAssembly = SafeTypeResolver.GetOrLoadAssembly("Microsoft.VisualStudio.Design, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", false);
            ConstituentCodeCompileUnitKey = SafeTypeResolver.GetKnownType(serializeAssembly, "Microsoft.VisualStudio.Design.Serialization.CodeDom.MergedCodeDomParser", false)
                .GetField("ConstituentCodeCompileUnitKey", BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public).GetValue(null);
            QuickReloadKey = (string)SafeTypeResolver.GetKnownType(serializeAssembly, "Microsoft.VisualStudio.Design.Serialization.CodeDom.VSCodeDomParser", false)
                .GetField("QuickReloadKey", BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public).GetValue(null);
        }

        /// <summary>
        /// Performs no parsing here and simply returns the compile unit that the document adapter
        /// keeps.
        /// </summary>
        protected override CodeCompileUnit Parse() {
            return CodeDom.CompileUnit;
        }
        /// <summary>
        /// Ignores the unit argument; the adapter regenerates the code from its own compile unit.
        /// </summary>
        protected override void Write(CodeCompileUnit unit) {
            CodeDom.Generate();
        }
        /// <summary>
        /// Refuses any change while a debugging session is active, using a localized message that
        /// names the document. Otherwise it tells the document that a change is about to happen.
        /// </summary>
        protected override void OnModifying() {
            if(IsDebugging)
                throw new InvalidOperationException(string.Format(VSLocalization.GetString("DocData_NoModifyDebug"), docData.Name));
            docData?.RaiseModifying();
        }
        /// <summary>
        /// Depends on IVSMDDesignerLoader.Initialize having already set hierarchy, itemid and
        /// pDocData. Services registered with a lambda are created only when first requested.
        /// </summary>
        protected override void Initialize() {
            base.Initialize();
            designerDocDataService = new DesignerDocDataService(LoaderHost, hierarchy, itemid, pDocData);
            docData = designerDocDataService.PrimaryDocData;
            LoaderHost.AddService<IResourceService>(this);
            LoaderHost.AddService(designerDocDataService);
            LoaderHost.AddService<IRootClassNameProvider>(this);
            LoaderHost.AddService<IEventBindingService>(() => new CREventBindingService(LoaderHost, this));
            LoaderHost.AddService<IAssemblyCacheService>(() => new CRAssemblyCacheService(LoaderHost));
            LoaderHost.AddService<CRDTEService>(() => new CRDTEService(LoaderHost));
            // The undo engine starts disabled so that the steps of deserialization are not
            // recorded. OnEndLoad enables it only after a successful load.
            LoaderHost.AddService<UndoEngine>(() => new OleUndoEngine(LoaderHost.GetService<DesignSurface>()) { Enabled = false, });
            LoaderHost.AddService<ILog>(log);
            LoaderHost.AddService<TypeDescriptionProviderService>(() => new CRTypeDescriptionProviderService(LoaderHost, this));
            assemblyResolveHelper = new CRAssemblyResolveService(LoaderHost);
            vsInfoBarService = new VSInfoBarService(LoaderHost);
            XRDNotificationService notificationService = new XRDNotificationService(LoaderHost, designerId);
            LoaderHost.AddService<IVSInfoBarService>(vsInfoBarService);
            LoaderHost.AddService<IXRDNotificationService>(notificationService);
            // The project item and the global object service are registered only when the
            // hierarchy yields a project item.
            ProjectItem projectItem = GetProjectItem(hierarchy, itemid);
            if(projectItem != null) {
                LoaderHost.AddService(typeof(EnvDTE.ProjectItem), projectItem);
                LoaderHost.AddService(new GlobalObjectService(LoaderHost, projectItem.ContainingProject, typeof(CodeDomSerializer)));
            }
            // The helper calls FinishInitialization once it knows whether the external process is
            // active.
            externalProcessHelper?.Initialize(LoaderHost, notificationService, log, FinishInitialization);
        }

        /// <summary>
        /// Typed-list services are added only when the external process is running. Build events
        /// are hooked through the automation model whenever it is available.
        /// </summary>
        void FinishInitialization(bool externalProcessActive) {
            if(externalProcessActive)
                AddTypedListServices();

            DTE2 dte2 = GetService<DTE>() as DTE2;
            if(dte2 != null) {
                InteropEventHelper.SubscribeOnBuildBegin(dte2.Events.BuildEvents, OnBuildBegin);
                InteropEventHelper.SubscribeOnBuildDone(dte2.Events.BuildEvents, OnBuildDone);
            }
        }

        /// <summary>
        /// Asks the launcher for a remote builder and registers that single object under four
        /// provider interfaces. Any failure is logged rather than thrown, and the elapsed time is
        /// always logged in the finally block.
        /// </summary>
        void AddTypedListServices() {
            var sw = Stopwatch.StartNew();
            try {
                var designerToolLauncher = GetService<ExternalDesignerToolLauncher>();
                var typedListBuilder = designerToolLauncher?.GetRemoteTypedListBuilder();
                if(typedListBuilder != null) {
                    LoaderHost.AddService<IResultTypedListProvider>(typedListBuilder);
                    LoaderHost.AddService<IEFTypedListProvider>(typedListBuilder);
                    LoaderHost.AddService<IXPObjectTypedListProvider>(typedListBuilder);
                    LoaderHost.AddService<IRemoteTypedListProvider>(typedListBuilder);
                }
            } catch(Exception ex) {
                LogMessage(LogMessageType.Error, "AddTypedListServices: " + ex.ToString());
            } finally {
                LogMessage(LogMessageType.Information, nameof(AddTypedListServices) + string.Format(". Elapsed = {0}", sw.Elapsed));
            }
        }

        /// <summary>
        /// Adds a load dependency so the host waits, then performs the real load in a continuation
        /// on the main thread after DeferLoad finishes. The outcome is reported through
        /// DependentLoadComplete.
        /// </summary>
        protected override void PerformLoad(IDesignerSerializationManager manager) {
            AdviseBroadcastMessages();
            CancellationToken disposalToken = DisposalToken;
            IDesignerLoaderService designerLoaderService = GetService<IDesignerLoaderService>();
            if(designerLoaderService == null) {
                throw new NotSupportedException(VSLocalization.GetString("DesignerLoader_IncompatibleDocData"));
            }
            designerLoaderService.AddLoadDependency();

            // The continuation runs on the current synchronization context and is canceled by the
            // disposal token, so a disposed loader does not start a load.
            DeferLoad().ContinueWith(async task =>
            {
                await JoinableTaskFactory.SwitchToMainThreadAsync(disposalToken);
                if(task.Status == TaskStatus.RanToCompletion) {
                    try {
                        // The localization provider is registered only once for each loader, so
                        // later reloads do not add a second one to the manager.
                        if(codeDomLocalizationProvider == null) {
                            codeDomLocalizationProvider = new CodeDomLocalizationProvider(manager, CodeDomLocalizationModel.PropertyReflection);
                            manager.AddSerializationProvider(codeDomLocalizationProvider);
                        }
                        // Runs before base.PerformLoad, so the deserialization that follows sees
                        // the quick-reload flags already turned off.
                        DisableQuickReload();
                        vsInfoBarService.ShowPendingBars();
                        // After an earlier load, OnEndLoad has stopped the timer. Restarting it
                        // here means each reload's time is measured from zero.
                        if (reportDesignerStartingTimer != null && !reportDesignerStartingTimer.IsRunning) {
                            reportDesignerStartingTimer.Restart();
                        }
                        EnableUndoEngine(false);
                        using(DpiAwarnessHelper.EnterDpiSystemAwareScope()) {
                            base.PerformLoad(manager);
                            designerLoaderService.DependentLoadComplete(true, null);
                        }
                    } catch(Exception ex) {
                        // Critical exceptions other than NullReferenceException are rethrown.
                        // Every other exception is passed to the host as a failed load.
                        if(!(ex is NullReferenceException) && IsCriticalException(ex))
                            throw;
                        designerLoaderService.DependentLoadComplete(false, new Object[] { ex });
                    }
                } else if(task.IsFaulted) {
                    // A faulted deferral is flattened, so each inner exception becomes a separate
                    // load error.
                    designerLoaderService.DependentLoadComplete(false, task.Exception.Flatten().InnerExceptions.ToArray());
                }
            }, disposalToken, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.FromCurrentSynchronizationContext());
        }

        void DisableQuickReload() {
            CodeCompileUnit compileUnit = CodeDom.CompileUnit;
            if(compileUnit == null)
                return;
            var constituentUnits = compileUnit.UserData[ConstituentCodeCompileUnitKey] as ICollection;
            if(constituentUnits == null)
                return;
            foreach(CodeCompileUnit unit in constituentUnits) {
                if(unit.Namespaces.Count == 1 && unit.Namespaces[0].Types.Count == 1)
                    unit.Namespaces[0].Types[0].UserData[QuickReloadKey] = false;
            }
        }

        /// <summary>
        /// Enables undo only on success, so a failed load leaves it disabled. The load time is
        /// logged at most once, because the timer is stopped afterwards.
        /// </summary>
        protected override void OnEndLoad(bool successful, ICollection errors) {
            base.OnEndLoad(successful, errors);
            if (successful) {
                EnableUndoEngine(true);
            }
            if (reportDesignerStartingTimer != null) {
                LogMessage(LogMessageType.Information, $"Report Designer loaded in {reportDesignerStartingTimer.Elapsed}");
                reportDesignerStartingTimer.Stop();
            }
        }

        /// <summary>
        /// When the primary document has no name yet, the load waits for the buffer's
        /// load-completed event. The result completes only after both that wait and the external
        /// process initialization have finished.
        /// </summary>
        Task DeferLoad() {
            var deferredLoader = string.IsNullOrEmpty(designerDocDataService.PrimaryDocData.Name) ? DeferredLoader.Create(pDocData).Task : TaskHelper.CompletedTask;
            Task externaProcessTask = externalProcessHelper?.GetInitializationTask() ?? TaskHelper.CompletedTask;
            return Task.WhenAll(deferredLoader, externaProcessTask);
        }

        /// <summary>
        /// Picks the root designer type by whether the external process has started, attaches it to
        /// the given instance and returns the resulting provider.
        /// </summary>
        TypeDescriptionProvider AddDesingerAttribute(object instance) {
            var attr = (externalProcessHelper?.ProccessStarted ?? false)
                ? new DesignerAttribute(typeof(CRNet5ReportDesigner), typeof(IRootDesigner))
                : new DesignerAttribute(typeof(CRReportDesigner), typeof(IRootDesigner));
            return TypeDescriptor.AddAttributes(instance, attr);
        }

        /// <summary>
        /// Returns null when the ExtObject property call does not return S_OK or the value it
        /// returns is not a ProjectItem.
        /// </summary>
        static ProjectItem GetProjectItem(IVsHierarchy hierarchy, uint itemid) {
            if(hierarchy.GetProperty(itemid, (int)__VSHPROPID.VSHPROPID_ExtObject, out object value) == VSConstants.S_OK)
                return value as ProjectItem;
            return null;
        }

        /// <summary>
        /// The service is built only when DynamicTypeService exists; otherwise null is returned and
        /// the next call tries again. The shell's service is wrapped unless it already is the
        /// custom type, and the assembly loader and type discovery services are registered
        /// alongside it.
        /// </summary>
        ITypeResolutionService GetTypeResolutionService() {
            if(typeResolutionService == null) {
                DynamicTypeService dts = GetService<DynamicTypeService>();
                if(dts != null) {
                    typeResolutionService = dts.GetTypeResolutionService(hierarchy, itemid);
                    if(typeResolutionService is IDesignTimeAssemblyLoader loader) {
                        LoaderHost.AddService(typeof(IDesignTimeAssemblyLoader), loader);
                    }
                    if(!(typeResolutionService is CRTypeResolutionService)) {
                        typeResolutionService = new CRTypeResolutionService(LoaderHost, typeResolutionService, true);
                    }
                    ITypeDiscoveryService tds = dts.GetTypeDiscoveryService(hierarchy, itemid);
                    if(tds != null) {
                        LoaderHost.AddService(typeof(ITypeDiscoveryService), tds);
                    }
                    dts.AssemblyRefreshed += OnAssemblyRefreshed;
                }
            }
            return typeResolutionService;
        }
        /// <summary>
        /// NoFlush reloads without first writing the designer's state back to the code, so the
        /// refreshed assemblies and the outside text take precedence.
        /// </summary>
        void OnAssemblyRefreshed(object sender, AssemblyRefreshedEventArgs e) {
            Reload(ReloadOptions.NoFlush);
        }
        void OnExternalDocDataChange(object sender, EventArgs e) {
            Reload(ReloadOptions.NoFlush);
        }

        /// <summary>
        /// Does nothing when the host has no undo engine.
        /// </summary>
        void EnableUndoEngine(bool enabled) {
            UndoEngine udoEngine = GetService<UndoEngine>();
            if(udoEngine != null) {
                udoEngine.Enabled = enabled;
            }
        }

        /// <summary>
        /// Stops message delivery first, then removes the services only while a host exists,
        /// releases the helpers and the document adapters, drops the event subscriptions and calls
        /// base.Dispose last.
        /// </summary>
        public override void Dispose() {
            UnadviseBroadcastMessages();
            if(LoaderHost != null) {
                EnableUndoEngine(false);
                LoaderHost.RemoveService<IResourceService>();
                LoaderHost.RemoveService<DesignerDocDataService>();
                LoaderHost.RemoveService<IRootClassNameProvider>();
                LoaderHost.RemoveService<System.ComponentModel.Design.IEventBindingService>();
                LoaderHost.RemoveService<CRDTEService>();
                LoaderHost.RemoveService<UndoEngine>();
                LoaderHost.RemoveService<ILog>();
                LoaderHost.RemoveService<IDesignTimeAssemblyLoader>();
                LoaderHost.RemoveService<TypeDescriptionProviderService>();
                LoaderHost.RemoveService<ProjectItem>();
                LoaderHost.RemoveService<ExternalDesignerToolLauncher>();
            }
            if(externalProcessHelper != null) {
                externalProcessHelper.Dispose();
                externalProcessHelper = null;
            }
            if(assemblyResolveHelper != null) {
                assemblyResolveHelper.Dispose();
                assemblyResolveHelper = null;
            }
            if(codeDomLocalizationProvider != null) {
                codeDomLocalizationProvider.Dispose();
                codeDomLocalizationProvider = null;
            }
            DynamicTypeService dts = GetService<DynamicTypeService>();
            if(dts != null) {
                dts.AssemblyRefreshed -= new AssemblyRefreshedEventHandler(OnAssemblyRefreshed);
            }
            if(codeDomDocData != null) {
                // CodeDomProvider reads from the adapter, so the provider must be disposed while
                // codeDomDocData is still set.
                if(CodeDomProvider != null)
                    CodeDomProvider.Dispose();
                codeDomDocData.CodeDomChanged -= OnExternalDocDataChange;
                codeDomDocData.Dispose();
                codeDomDocData = null;
            }
            if (designerDocDataService != null) {
                designerDocDataService.Dispose();
                designerDocDataService = null;
            }
            UnadviseRunningDocTableEvents(serviceProvider);
            DTE2 dte2 = GetService<DTE>() as DTE2;
            if(dte2 != null) {
                InteropEventHelper.UnsubscribeOnBuildBegin(dte2.Events.BuildEvents, OnBuildBegin);
                InteropEventHelper.UnsubscribeOnBuildDone(dte2.Events.BuildEvents, OnBuildDone);
            }
            if(log != null)
                log.Dispose();
            ExternalDesignerToolLauncherBase<IDesignerClient, IDesignerServer, IDesignerServerWrapper>.CleanupLogFolder();
            base.Dispose();
        }

        /// <summary>
        /// Subscribes only once. Any failure is swallowed and leaves the cookie at zero, so no
        /// unadvise is attempted later.
        /// </summary>
        void AdviseBroadcastMessages() {
            if(broadcastMessageCookie == 0) {
                if(GetService(typeof(SVsShell)) is IVsShell shell) {
                    try {
                        shell.AdviseBroadcastMessages(this, out broadcastMessageCookie);
                    } catch {
                    }
                }
            }
        }

        /// <summary>
        /// The cookie is reset even when the shell is missing or the unadvise call throws.
        /// </summary>
        void UnadviseBroadcastMessages() {
            if(broadcastMessageCookie != 0) {
                if(GetService(typeof(SVsShell)) is IVsShell shell) {
                    try {
                        shell.UnadviseBroadcastMessages(broadcastMessageCookie);
                    } catch {
                    }
                }
                broadcastMessageCookie = 0;
            }
        }

        void AdviseRunningDocTableEvents(IServiceProvider serviceProvider) {
            IVsRunningDocumentTable runningDocumentTable = (IVsRunningDocumentTable)serviceProvider.GetService(typeof(IVsRunningDocumentTable));
            if(runningDocumentTable != null)
                runningDocumentTable.AdviseRunningDocTableEvents(this, out rdtEventsCookie);
        }

        /// <summary>
        /// The cookie is cleared only when the table is found, so a later call can try again.
        /// </summary>
        void UnadviseRunningDocTableEvents(IServiceProvider serviceProvider) {
            if(rdtEventsCookie != 0) {
                IVsRunningDocumentTable runningDocumentTable = (IVsRunningDocumentTable)serviceProvider.GetService(typeof(IVsRunningDocumentTable));
                if(runningDocumentTable != null) {
                    runningDocumentTable.UnadviseRunningDocTableEvents(rdtEventsCookie);
                    rdtEventsCookie = 0;
                }
            }
        }

        int IVsBroadcastMessageEvents.OnBroadcastMessage(uint msg, IntPtr wParam, IntPtr lParam) {
            // A system color or theme change forces a full reload, so the designer is rebuilt with
            // the new colors.
            if(msg == WM_SYSCOLORCHANGE || msg == WM_THEMECHANGED) {
                Reload(ReloadOptions.Force);
            }
            return VSConstants.S_OK;
        }
        /// <summary>
        /// A status of -1 means the value is taken from the buffer: if either of the two low
        /// read-only flag bits is set, the status becomes 1. For example, flags equal to 2 give a
        /// status of 1, and the read-only suffix is added. The result always begins with a space.
        /// </summary>
        string IVSMDDesignerLoader.GetEditorCaption(int status) {
            string caption = baseEditorCaption;
            if(caption == null) {
                caption = VSLocalization.GetString("DesignerLoader_Caption");
            }
            if(status == -1) {
                status = 0;
                IVsTextBuffer buffer = docData.Buffer;
                if(buffer != null) {
                    ErrorHandler.ThrowOnFailure(buffer.GetStateFlags(out uint pdwReadOnlyFlags));
                    if((pdwReadOnlyFlags & 3u) != 0) {
                        status = 1;
                    }
                }
            }
            if(status == 1) {
                caption += " "  + VSLocalization.GetString("DesignerLoader_ReadOnly");
            }
            return " " + caption;
        }
        void IVSMDDesignerLoader.SetBaseEditorCaption(string pwszCaption) {
            baseEditorCaption = pwszCaption;
        }
        /// <summary>
        /// Can be called only once, because a second call finds hierarchy already set and throws.
        /// LoaderHost is passed to the helper as a lambda because the host is not yet available at
        /// this point.
        /// </summary>
        void IVSMDDesignerLoader.Initialize(object pSp, object pHier, int itemid, object pDocData) {
            if(hierarchy != null) {
                throw new InvalidOperationException();
            }
            if(pSp is Microsoft.VisualStudio.OLE.Interop.IServiceProvider == false) {
                throw new ArgumentException(nameof(pSp));
            }
            if(pHier is IVsHierarchy == false) {
                throw new ArgumentException(nameof(pHier));
            }
            hierarchy = (IVsHierarchy)pHier;
            this.itemid = (uint)itemid;
            this.pDocData = pDocData;
            serviceProvider = new VsServiceProvider((Microsoft.VisualStudio.OLE.Interop.IServiceProvider)pSp);
            outputWindowLog = new OutputWindowLogHelper(log, serviceProvider);
            ProjectItem projectItem = GetProjectItem(hierarchy, this.itemid);
            Project project = projectItem?.ContainingProject;
            IVsShell shell = serviceProvider.GetService(typeof(SVsShell)) as IVsShell;
            externalProcessHelper = new ExternalProcessHelper(designerId, project, shell, () => LoaderHost, LogMessage);

            AdviseRunningDocTableEvents(serviceProvider);
        }

        /// <summary>
        /// Undo is disabled so that removing components during unload is not recorded.
        /// </summary>
        protected override void OnBeginUnload() {
            base.OnBeginUnload();
            EnableUndoEngine(false);
        }

        /// <summary>
        /// Clean builds are ignored, and the external helper is notified only for other build
        /// actions.
        /// </summary>
        void OnBuildBegin(vsBuildScope Scope, vsBuildAction Action) {
            if(Action == vsBuildAction.vsBuildActionClean)
                return;
            externalProcessHelper?.OnBuildBegin();
        }

        void OnBuildDone(vsBuildScope Scope, vsBuildAction Action) {
            if (Action == vsBuildAction.vsBuildActionClean) return;
            // Forces a reload when the helper reports that the finished build requires one.
            if (externalProcessHelper?.OnBuildDone() ?? false)
                Reload(ReloadOptions.Force);
        }

        /// <summary>
        /// Does nothing until IVSMDDesignerLoader.Initialize has created the output window log.
        /// </summary>
        void LogMessage(LogMessageType messageType, string msg) {
            outputWindowLog?.LogMessage(messageType, msg);
        }

        /// <summary>
        /// Among the running document table callbacks, only OnAfterAttributeChangeEx acts; the
        /// others just return S_OK.
        /// </summary>
        int IVsRunningDocTableEvents.OnAfterSave(uint docCookie) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents.OnAfterFirstDocumentLock(uint docCookie, uint dwRDTLockType, uint dwReadLocksRemaining, uint dwEditLocksRemaining) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents.OnBeforeLastDocumentUnlock(uint docCookie, uint dwRDTLockType, uint dwReadLocksRemaining, uint dwEditLocksRemaining) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents.OnAfterAttributeChange(uint docCookie, uint grfAttribs) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents.OnBeforeDocumentWindowShow(uint docCookie, int fFirstShow, IVsWindowFrame pFrame) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents.OnAfterDocumentWindowHide(uint docCookie, IVsWindowFrame pFrame) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnAfterAttributeChange(uint docCookie, uint attribs) {
            return VSConstants.S_OK;
        }

        /// <summary>
        /// Follows renames and moves. The item id and the hierarchy are replaced only when their
        /// old values match this loader's. When the new moniker equals the document name, pending
        /// changes are flushed, the adapter is dropped so it is rebuilt, and a forced reload
        /// follows.
        /// </summary>
        int IVsRunningDocTableEvents2.OnAfterAttributeChangeEx(uint docCookie, uint attribs, IVsHierarchy pHierOld, uint itemidOld, string pszMkDocumentOld, IVsHierarchy pHierNew, uint itemidNew, string pszMkDocumentNew) {
            if((attribs & (uint)__VSRDTATTRIB.RDTA_ItemID) != 0 && itemidOld == itemid)
                itemid = itemidNew;
            if((attribs & (uint)__VSRDTATTRIB.RDTA_MkDocument) != 0 && pszMkDocumentNew.Equals(docData.Name)) {
                Flush();
                if(codeDomDocData != null) {
                    codeDomDocData.Dispose();
                    codeDomDocData = null;
                }
                if((attribs & (uint)__VSRDTATTRIB.RDTA_ItemID) != 0)
                    itemid = itemidNew;
                Reload(ReloadOptions.Force);
            }
            if((attribs & (uint)__VSRDTATTRIB.RDTA_Hierarchy) != 0)
                if(hierarchy == pHierOld)
                    hierarchy = pHierNew;
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnAfterDocumentWindowHide(uint docCookie, IVsWindowFrame pFrame) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnAfterFirstDocumentLock(uint docCookie, uint lockType, uint readLocksRemaining, uint editLocksRemaining) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnAfterSave(uint docCookie) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnBeforeDocumentWindowShow(uint docCookie, int firstShow, IVsWindowFrame pFrame) {
            return VSConstants.S_OK;
        }
        int IVsRunningDocTableEvents2.OnBeforeLastDocumentUnlock(uint docCookie, uint lockType, uint readLocksRemaining, uint editLocksRemaining) {
            return VSConstants.S_OK;
        }
        /// <summary>
        /// Returns the cached document for a culture when one exists. Otherwise it derives the file
        /// name: for document Report1.cs, culture de-DE gives Report1.de-DE.resx and the invariant
        /// culture gives Report1.resx.
        /// </summary>
        DocData GetResourceDocData(CultureInfo info, FileAccess access) {
            if(info == null) {
                throw new ArgumentNullException(nameof(info));
            }
            DocData data = null;
            resourceDocDatas?.TryGetValue(info, out data);
            if(data == null) {
                string str = string.Empty;
                if(!ReferenceEquals(info, CultureInfo.InvariantCulture)) {
                    str += string.Format(".{0}", info.Name);
                }
                str += ".resx";

                string file = Path.GetFileName(docData.Name);
                file = Path.ChangeExtension(file, str);
                // A write request for a missing child creates it from an empty .resx file written
                // to a temporary path. The temporary file is deleted afterwards; if creation
                // fails, it is deleted and the error is rethrown.
                if((access & FileAccess.Write) == FileAccess.Write && !designerDocDataService.HasChild(file)) {
                    // we need to create 
                    string tempFile = Path.GetTempFileName();
                    try {
                        StreamWriter writer = new StreamWriter(tempFile, false, Encoding.UTF8);
                        ResXResourceWriter resX = new ResXResourceWriter(writer);
                        resX.Close();
                        writer.Close();
                        data = designerDocDataService.GetChildDocData(file, access, tempFile);
                    } catch {
                        try {
                            File.Delete(tempFile);
                        } catch {
                        }
                        throw;
                    }
                    try {
                        File.Delete(tempFile);
                    } catch(Exception ex) {
                        if(IsCriticalException(ex))
                            throw;
                    }
                } else {
                    data = designerDocDataService.GetChildDocData(file, access, null);
                }
                // Only documents that were found are cached and subscribed, so external changes to
                // a resource file trigger a NoFlush reload.
                if(data != null) {
                    if(resourceDocDatas == null) {
                        resourceDocDatas = new Dictionary<CultureInfo, DocData>();
                    }
                    resourceDocDatas[info] = data;
                    data.DataChanged += OnExternalDocDataChange;
                }
            }
            return data;
        }
        /// <summary>
        /// Returns null when no resource document exists. BasePath is set so that file references
        /// inside the .resx resolve against the document's folder.
        /// </summary>
        IResourceReader IResourceService.GetResourceReader(CultureInfo info) {
            ResXResourceReader reader = null;
            DocData resourceDocData = GetResourceDocData(info, FileAccess.Read);
            if(resourceDocData != null) {
                DocDataTextReader resxData = new DocDataTextReader(resourceDocData);
                ITypeResolutionService tr = GetTypeResolutionService();
                reader = new ResXResourceReader(resxData, tr);
                if(!string.IsNullOrEmpty(resourceDocData.Name)) {
                    reader.BasePath = Path.GetDirectoryName(resourceDocData.Name);
                }
            }
            return reader;
        }
        /// <summary>
        /// Requests write access, so a missing .resx child is created first.
        /// </summary>
        IResourceWriter IResourceService.GetResourceWriter(CultureInfo info) {
            DocData resourceDocData = GetResourceDocData(info, FileAccess.Write);
            var writer = new DocDataTextWriter(resourceDocData);
            return new ResXResourceWriter(writer);
        }
        static bool IsCriticalException(Exception ex) {
            return ex is NullReferenceException || ex is StackOverflowException || ex is OutOfMemoryException || ex is ThreadAbortException;
        }
        /// <summary>
        /// For a reference type, this returns null when the service is absent.
        /// </summary>
        T GetService<T>() {
            return (T)GetService(typeof(T));
        }

        /// <summary>
        /// Turns the buffer's load-completed callback into a Task. The subscription is made through
        /// reflection on Advise(Type, object), and Create returns null when the doc data has no
        /// such method.
        /// </summary>
        class DeferredLoader : Microsoft.VisualStudio.TextManager.Interop.IVsTextBufferDataEvents {
            object pDocData;
            TaskCompletionSource<bool> taskCompletionSource;
            public static DeferredLoader Create(object pDocData) {
                var advise = pDocData.GetType().GetMethod("Advise", new[] { typeof(Type), typeof(object) });
                if(advise == null)
                    return null;
                var result = new DeferredLoader(pDocData);
                advise.Invoke(pDocData, new object[] { typeof(IVsTextBufferDataEvents), result });
                return result;
            }

            DeferredLoader(object pDocData) {
                this.pDocData = pDocData;
                this.taskCompletionSource = new TaskCompletionSource<bool>();
            }

            public Task Task => taskCompletionSource.Task;

            void IVsTextBufferDataEvents.OnFileChanged(uint grfChange, uint dwFileAttrs) {
            }

            /// <summary>
            /// Unsubscribes before completing the task, so the completion source is set only once.
            /// </summary>
            int IVsTextBufferDataEvents.OnLoadCompleted(int fReload) {
                Unadvise();
                this.taskCompletionSource.SetResult(true);
                return VSConstants.S_OK;
            }

            private void Unadvise() {
                var unadvise = pDocData.GetType().GetMethod("Unadvise", new[] { typeof(Type), typeof(object) });
                unadvise?.Invoke(pDocData, new object[] { typeof(IVsTextBufferDataEvents), this });
            }
        }

        /// <summary>
        /// For a report instance created while the container is still empty, which means the root
        /// component, the designer attribute is attached. A provider from ObjectStubHelper takes
        /// precedence when there is one.
        /// </summary>
        class CRTypeDescriptionProviderService : TypeDescriptionProviderService {
            IDesignerHost host;
            CRCodeDesignerLoader loader;

            public CRTypeDescriptionProviderService(IDesignerHost host, CRCodeDesignerLoader loader) {
                this.host = host;
                this.loader = loader;
            }
            public override TypeDescriptionProvider GetProvider(object instance) {
                // A null instance is handled as a request for the provider of object.
                if(instance == null) {
                    return GetProvider(typeof(object));
                }

                var descriptionProvider =
                    (instance is XtraReport && host.Container.Components.Count == 0)
                        ? loader.AddDesingerAttribute(instance)
                        : null;
                return ObjectStubHelper.GetProvider(instance) ?? descriptionProvider;
            }

            public override TypeDescriptionProvider GetProvider(Type type) {
                // A null type is treated as object before the lookup.
                if(type == null) {
                    type = typeof(object);
                }

                return ObjectStubHelper.GetProvider(type) ?? TypeDescriptor.GetProvider(type);
            }
        }
    }
}
