/*
 * Hosts report designers inside the IDE for .NET projects: an abstract base plus two concrete
 * designers that differ in the tab control they build, with the remote one also passing
 * directories and deps.json paths to an external designer tool after load. The base limits the
 * toolbox to a fixed list of report controls plus whatever its toolbox manager extension allows.
 * On activation it installs its own extension in the package's service container and resets
 * toolbox items when the project path changed. It also replaces data, schema, connection and
 * wizard services with project-aware ones, attaches specific designers to added components and
 * hides scripting properties unless the target framework qualifies.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Data;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data.Entity;
using DevExpress.Data.Utils;
using DevExpress.DataAccess;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Json;
using DevExpress.DataAccess.Native.Sql;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.DataAccess.Sql;
using DevExpress.DataAccess.UI.Sql;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Entity.ProjectModel;
using DevExpress.Utils;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.VisualStudioInterop.Base.Helpers;
using DevExpress.VisualStudioInterop.Base.Utility;
using DevExpress.XtraReports.Design.Commands;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.Design.NetCore.Wizard.Remote.SQL;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.Services;
using DevExpress.XtraReports.Design.Extensibility;
using DevExpress.XtraReports.Design.SchemaHandlers;
using DevExpress.XtraReports.Design.Toolbox;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.Wizards;
using DevExpress.XtraReports.Wizards.Native;
using DevExpress.Xpo;
using EnvDTE;
using EnvDTE80;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
	public abstract class CRReportDesignerBase : VSReportDesigner {
		/// <summary>
		/// Shared by every designer instance; each activation calls ProvideAttribute so ImageSource
		/// properties get ImageSourceEditor as their UI editor.
		/// </summary>
		static AttributeProvider<DevExpress.XtraPrinting.Drawing.ImageSource> provider = new AttributeProvider<DevExpress.XtraPrinting.Drawing.ImageSource>(new EditorAttribute(typeof(ImageSourceEditor), typeof(UITypeEditor)));
		/// <summary>
		/// Refreshed on each activation; while null, GetToolSupported accepts only types from
		/// TypeNames.
		/// </summary>
		CRToolboxManagerExtensionBase toolboxManagerExtension;
		ProjectItem projectItem;
		/// <summary>
		/// Filled once per instance by TypeNames and reused afterwards.
		/// </summary>
		string[] typeNames;

		protected abstract override ReportTabControlBase CreateReportTabControl();

		/// <summary>
		/// True only when the root class name provider is a CRDesignerLoader; this turns on
		/// embedded localization and the subreport designer swap.
		/// </summary>
		bool IsRepxDesigner {
			get {
				object provider = GetService(typeof(IRootClassNameProvider));
				return provider is CRDesignerLoader;
			}
		}
		
		protected CRReportDesignerBase() {
			DataConnectionHelper.RegisterProviders();
		}

		/// <summary>
		/// Reports loaded through CRDesignerLoader always use embedded localization; otherwise the
		/// base decides.
		/// </summary>
		protected override bool GetIsEmbeddedLocalizationMode(IDictionary properties = null) {
			return IsRepxDesigner || base.GetIsEmbeddedLocalizationMode(properties);
		}

		/// <summary>
		/// Base activation runs first, then attribute registration, then the extension and project
		/// item are refreshed so ToolboxExtensionAllowsItem sees current values.
		/// </summary>
		protected override void OnDesignerActivate(object sender, EventArgs e) {
			base.OnDesignerActivate(sender, e);
			provider.ProvideAttribute();
			toolboxManagerExtension = GetService<CRToolboxManagerExtensionBase>();
			projectItem = GetService<ProjectItem>();
			// The as cast yields null for other subclasses of the base extension, which makes the
			// update return at once.
			if(toolboxManagerExtension != null)
				UpdateToolboxOnDesignerActivated(toolboxManagerExtension as CRToolboxManagerExtension, projectItem);
		}

		/// <summary>
		/// Makes this designer's extension the one the package serves, so toolbox filtering follows
		/// the active project. The swap runs when the package's current extension reports a
		/// different project path, or when this extension has just been given its path. The old
		/// extension's WrappedService, or the old extension itself, is carried over, then toolbox
		/// items are reset. Any exception is logged and the method returns normally, so activation
		/// continues.
		/// </summary>
		void UpdateToolboxOnDesignerActivated(CRToolboxManagerExtension crToolboxManager, ProjectItem projectItem) {
			ILog log = GetService(typeof(ILog)) as ILog;
			try {
				bool updated = false;
				if(crToolboxManager == null)
					return;
				var project = projectItem?.ContainingProject;
				var projectFullName = project?.FullName;
				// A missing project name becomes the literal "NULL" so the comparison below still
				// has a value, and the extension's path stays unset.
				if(string.IsNullOrEmpty(projectFullName)) {
					projectFullName = "NULL";
					log?.Warn("UpdateToolboxOnDesignerActivated - project?.FullName is NULL");
				} else if(string.IsNullOrEmpty(crToolboxManager.ProjectPath)) {
					crToolboxManager.ProjectPath = projectFullName;
					updated = true;
				}
				var serviceContainer = GetVSPackage() as IServiceContainer;
				if(serviceContainer == null) {
					log?.Warn("UpdateToolboxOnDesignerActivated - GetVSPackage return NULL");
					return;
				}
				var curService = serviceContainer.GetService(typeof(CRToolboxManagerExtensionBase)) as CRToolboxManagerExtensionBase;
				// Example: the package's extension has ProjectPath C:\A\A.csproj and this project
				// is C:\B\B.csproj, so the paths differ and the swap runs; with equal paths and
				// updated false nothing changes and no reset happens.
				if(projectFullName != (curService as CRToolboxManagerExtension)?.ProjectPath || updated) {
					if(curService != null) {
						serviceContainer.RemoveService(typeof(CRToolboxManagerExtensionBase));
						// Taking the inner service of a CRToolboxManagerExtension keeps the chain
						// one level deep instead of wrapping a wrapper on each activation.
						var wrappedServise = (curService as CRToolboxManagerExtension)?.WrappedService ?? curService;
						crToolboxManager.WrappedService = wrappedServise;
					}
					serviceContainer.AddService(typeof(CRToolboxManagerExtensionBase), crToolboxManager);
					// If the container is not an IVsPackage the cast gives null and
					// ResetToolboxItems looks the package up itself.
					ResetToolboxItems(serviceContainer as IVsPackage);
				}
			} catch(Exception exception) {
				log?.Error($"UpdateToolboxOnDesignerActivated: {exception}");
			}
		}

		protected override void OnResetToolbox() {
			ResetToolboxItems();
		}

		/// <summary>
		/// Shows a wait cursor while the package resets its toolbox defaults and restores the
		/// previous cursor even if the reset throws; nothing happens when no package is found.
		/// </summary>
		void ResetToolboxItems(IVsPackage pkg = null) {
			var oldCursor = Cursor.Current;
			Cursor.Current = Cursors.WaitCursor;
			try {
				var package = pkg ?? GetVSPackage();
				if(package == null) return;
				package.ResetDefaults((uint)__VSPKGRESETFLAGS.PKGRF_TOOLBOXITEMS);
			} finally {
				Cursor.Current = oldCursor;
			}
		}
		IEnumerable<string> TypeNames {
			get {
				if(typeNames == null)
					typeNames = GetSupportedTypes().Select(x => x.FullName).ToArray();
				return typeNames;
			}
		}

		/// <summary>
		/// Report controls that are always offered; the array is rebuilt on each call, but
		/// TypeNames calls this only once per instance.
		/// </summary>
		static Type[] GetSupportedTypes() {
			return new Type[] { typeof(XRLabel), typeof(XRCharacterComb), typeof(XRCheckBox), typeof(XRRichText), typeof(XRPictureBox), typeof(XRPanel), typeof(XRTable), 
				typeof(XRLine), typeof(XRShape), typeof(XRBarCode), typeof(XRChart), typeof(XRCrossTab), typeof(XRPivotGrid), typeof(XRGauge), typeof(XRSparkline), 
				typeof(XRSubreport), typeof(XRTableOfContents), typeof(XRPageInfo), typeof(XRPageBreak), typeof(XRCrossBandLine), typeof(XRCrossBandBox),
				typeof(XRPdfContent), typeof(XRPdfSignature)
			};
		}
		/// <summary>
		/// A tool passes only if its TypeName is in the fixed list or the extension allows it for
		/// the current project item, and then the base designer has the final say; a null tool is
		/// rejected.
		/// </summary>
		public override bool GetToolSupported(ToolboxItem tool) {
			if(tool != null && (TypeNames.Contains(tool.TypeName) || ToolboxExtensionAllowsItem(tool)))
				return base.GetToolSupported(tool);
			return false;
		}

		bool ToolboxExtensionAllowsItem(ToolboxItem tool) {
			return toolboxManagerExtension?.IsAllowed(tool, projectItem) ?? false;
		}

		/// <summary>
		/// Returns the package only when the shell reports it as already loaded; this check does
		/// not load it, so null means not loaded yet or no shell service.
		/// </summary>
		IVsPackage GetVSPackage() {
			var Shell = GetService(typeof(IVsShell)) as IVsShell;
			Guid packageGuid = new Guid("88125B50-3359-46F5-89D4-76EAAFA1F7BF");
			if(Shell != null && Shell.IsPackageLoaded(ref packageGuid, out IVsPackage retval) == VSConstants.S_OK)
				return retval;
			return null;
		}

		/// <summary>
		/// Base filtering runs first, then the project filter service, when present, gets a second
		/// pass over the same dictionary for this component.
		/// </summary>
		protected override void PostFilterProperties(IDictionary properties) {
			base.PostFilterProperties(properties);

			IPropertyFilterService propertyFilterService = GetService(typeof(IPropertyFilterService)) as IPropertyFilterService;
			if(propertyFilterService != null)
				propertyFilterService.FilterProperties(properties, Component);
		}
		protected override void InitializeServiceHelper() {
			base.InitializeServiceHelper();

			// The toolbox item service uses the host's type resolution, the data source provider
			// wraps the host's existing one, and the toolbox extension reads DesignerHost through
			// a delegate each time it needs it.
			servHelper.ReplaceService(typeof(IToolboxItemService), new CRToolboxItemService(DesignerHost.GetService(typeof(ITypeResolutionService)) as ITypeResolutionService));
			servHelper.ReplaceService(typeof(DataSourceProviderService), new CRDataSourceProviderService(DesignerHost.GetService(typeof(DataSourceProviderService)) as DataSourceProviderService));
			servHelper.ReplaceService(typeof(CRToolboxManagerExtensionBase), new CRToolboxManagerExtension(() => DesignerHost));
		}
		protected override void InitializeWizardServices(IServiceHelper servHelper) {
			InitializeWizardServicesInternal(servHelper, DesignerHost);
		}
		/// <summary>
		/// Static so it can be called without a designer instance. Every registration is a factory
		/// taking the container and service type, so each service is built on demand with that
		/// container. Both schema provider interfaces get their own CRRemoteDBSchemaProviderEx,
		/// which resolves the external tool launcher only when it is called.
		/// </summary>
		internal static void InitializeWizardServicesInternal(IServiceHelper servHelper, IServiceProvider sp = null) {
			servHelper.ReplaceService(typeof(IMongoDBWizardSettingsProvider), (IServiceContainer serviceContainer, Type serviceType) => new MongoDBWizardSettingsProvider(GetMongoDBWizardSettings));
			servHelper.ReplaceService(typeof(ISqlWizardSettingsProvider), (IServiceContainer serviceContainer, Type serviceType) => new SqlWizardSettingsProvider(GetSqlWizardSettings));
			// Built from the same two settings methods, so the combined settings match the SQL and
			// MongoDB providers registered above.
			servHelper.ReplaceService(typeof(DataSourceWizardSettings), (IServiceContainer serviceContainer, Type serviceType) => new DataSourceWizardSettings { 
				SqlWizardSettings = GetSqlWizardSettings(), 
				MongoDBWizardSettings = GetMongoDBWizardSettings()
			});
			servHelper.ReplaceService(typeof(ISolutionTypesProvider), (IServiceContainer serviceContainer, Type serviceType) => new CRSolutionTypesProvider(serviceContainer));
			servHelper.ReplaceService(typeof(IConnectionStringsProvider), (IServiceContainer serviceContainer, Type serviceType) => new CRConnectionStringsProvider(serviceContainer));
			servHelper.ReplaceService(typeof(IConnectionStorageService), (IServiceContainer serviceContainer, Type serviceType) => new CRConnectionStorageService(serviceContainer));
			servHelper.ReplaceService(typeof(IConnectionProviderService), (IServiceContainer serviceContainer, Type serviceType) => new DevExpress.DataAccess.Design.VSConnectionProviderService(null, serviceContainer));
			servHelper.AddService(typeof(IWizardCustomizationService), (IServiceContainer serviceContainer, Type serviceType) => new DevExpress.XtraReports.Design.NetCore.Wizard.CRWizardCustomizationService(serviceContainer));
			servHelper.ReplaceService(typeof(IJsonConnectionStorageService), (IServiceContainer serviceContainer, Type serviceType) => new CRJsonConnectionStorageService(serviceContainer));
			servHelper.ReplaceService(typeof(IMongoDBConnectionStorageService), (IServiceContainer serviceContainer, Type serviceType) => new CRMongoDBConnectionStorageService(serviceContainer));
			servHelper.ReplaceService(typeof(IDBSchemaProviderEx), (IServiceContainer serviceContainer, Type serviceType) => new CRRemoteDBSchemaProviderEx(() => serviceContainer.GetService<ExternalDesignerToolLauncher>(), new DBSchemaProviderEx(), new DBSchemaProvider()));
			servHelper.ReplaceService(typeof(IDBSchemaProvider), (IServiceContainer serviceContainer, Type serviceType) => new CRRemoteDBSchemaProviderEx(() => serviceContainer.GetService<ExternalDesignerToolLauncher>(), new DBSchemaProviderEx(), new DBSchemaProvider()));
			servHelper.ReplaceService(typeof(IVSCustomFunctionsRegistrator), (IServiceContainer serviceContainer, Type serviceType) => new CRRemoteVSCustomFunctionsRegistrator(serviceContainer));
		}
		/// <summary>
		/// Resolves the active project from the provider and writes the message there; a null
		/// provider, no active project or any exception means the message is not written.
		/// </summary>
		public static void WriteOnVSReportOutput(IServiceProvider sp, string message) {
			try {
				if(sp == null) return;
				var project = ProjectHelper.GetActiveProject(sp).Unwrap() as Project;
				if(project == null) return;
				WriteOnVSReportOutput(project, message);
			}
			catch { }
		}
		public static void WriteOnVSReportOutput(Project project, string message) {
			try {
				if(project == null) return;
				var outputService = new VSOutputService(project.DTE as DTE2);
				// CRLF is appended so each message lands on its own line in the output pane.
				outputService.OutputString(message + "\r\n");
			}
			catch { }
		}
		/// <summary>
		/// Allows several queries and custom SQL in one wizard run, and saves credentials in both
		/// the XML and the config file.
		/// </summary>
		static SqlWizardSettings GetSqlWizardSettings() {
			return new SqlWizardSettings {
				MultiQueryWizard = true,
				EnableCustomSql = true,
				DatabaseCredentialsSavingBehavior = SensitiveInfoSavingBehavior.XmlAndConfigFile
			};
		}
		static MongoDBWizardSettings GetMongoDBWizardSettings() {
			return new MongoDBWizardSettings {
				MongoDBCredentialsSavingBehavior = MongoDBSensitiveInfoSavingBehavior.XmlAndConfigFile
			};
		}
		protected override void ActivateMenuCommands() {
			base.ActivateMenuCommands();
		}
		/// <summary>
		/// Lists XtraReport-derived types except the report being designed, which
		/// GetIgnoreClassNames removes.
		/// </summary>
		public override TypePickerBase CreateReportSourcePicker() {
			return new CRReportSourcePickerVS(typeof(XtraReport));
		}
		/// <summary>
		/// Designer attributes are added while the component is being added, so it already carries
		/// the matching designer type. The subreport designer applies only to reports loaded
		/// through CRDesignerLoader; the three data source designers apply in every case.
		/// </summary>
		protected override void OnComponentAdding(object source, ComponentEventArgs e) {
			base.OnComponentAdding(source, e);
			if(e.Component is XRSubreport && IsRepxDesigner)
				TypeDescriptor.AddAttributes(e.Component, new DesignerAttribute(typeof(CRSubreportDesigner)));
			if(e.Component is JsonDataSource)
				TypeDescriptor.AddAttributes(e.Component, new DesignerAttribute(typeof(CRJsonDataSourceDesigner)));
			if(e.Component is XPObjectSource)
				TypeDescriptor.AddAttributes(e.Component, new DesignerAttribute(typeof(CRXPObjectSourceDesigner)));
			if(e.Component is ObjectDataSource)
				TypeDescriptor.AddAttributes(e.Component, new DesignerAttribute(typeof(CRVSObjectDataSourceDesigner)));
		}

		/// <summary>
		/// Scripts, ScriptLanguage and ScriptReferences are listed only when scripting is off;
		/// ScriptSecurityPermissions is listed in every case. Example: a target with identifier
		/// NETCoreApp and version 3.1 gives a one-entry list, while any other identifier gives four
		/// entries.
		/// </summary>
		protected override IPropertyFilterService CreatePropertyFilterService() {
			var attributes = !IsScriptingEnabled()
				? new List<Tuple<Type, string>> {
					new Tuple<Type, string>(typeof(XRControl), "Scripts"),
					new Tuple<Type, string>(typeof(XtraReport), "ScriptLanguage"),
					new Tuple<Type, string>(typeof(XtraReport), "ScriptReferences")
				}
				: new List<Tuple<Type, string>>();
			attributes.Add(new Tuple<Type, string>(typeof(XtraReport), "ScriptSecurityPermissions"));
			return new CRPropertyFilterService(base.CreatePropertyFilterService(), attributes.ToArray());
		}

		/// <summary>
		/// The idle service is enabled and OnIdleDesignerActivate subscribed so activation runs
		/// again once the designer goes idle. A new IdleService is used when the host has none of
		/// that concrete type. The version notice is then requested.
		/// </summary>
		protected override void OnLoadComplete(object sender, EventArgs e) {
			base.OnLoadComplete(sender, e);
			var idleService = DesignerHost?.GetService<IIdleService>() as IdleService ?? new IdleService();
			idleService.SetEnabled(true);
			idleService.Idle += OnIdleDesignerActivate;
			DesignerHost.GetService<IXRDNotificationService>()?.ShowXRDMessage(XRDType.Version);
		}
		/// <summary>
		/// Unsubscribing in finally makes each subscription trigger activation once, even if
		/// activation throws.
		/// </summary>
		void OnIdleDesignerActivate(object sender, EventArgs e) {
			try {
				OnDesignerActivate(this, new EventArgs());
			} finally {
				(sender as IdleService).Idle -= OnIdleDesignerActivate;
			}
		}

		bool IsScriptingEnabled() {
			return IsScriptingEnabled(DesignerHost);
		}

		/// <summary>
		/// False with no containing project; otherwise true only for the NETStandard or NETCoreApp
		/// identifiers at version 2.0 or higher, so version 1.1 gives false and 2.0 gives true.
		/// </summary>
		internal static bool IsScriptingEnabled(IServiceProvider serviceProvider) {
			var project = ReportProjectHelper.GetContainingProject(serviceProvider);
			if(project == null) return false;
			var targetframework = ReportProjectHelper.GetTargetFramework(project);
			return (targetframework.Identifier == ReportProjectHelper.NETStandard || targetframework.Identifier == ReportProjectHelper.NETCoreApp) && targetframework.Version >= new Version(2, 0);
		}

		/// <summary>
		/// Builds Namespace.ClassName for the designed report, taking both parts from the root
		/// class name provider when it supplies them, else the project's default namespace and the
		/// file generator's class name. Returns null when the project item, containing project or
		/// item path is missing. Example: namespace Reports and class Invoice give Reports.Invoice.
		/// </summary>
		internal static string GetReportClassName(IDesignerHost host) {
			var projectItem = host?.GetService(typeof(ProjectItem)) as ProjectItem;
			var containingProject = projectItem?.ContainingProject;
			if(projectItem == null || containingProject is null) return null;
			var projectItemPath = Helpers.CRProjectHelper.GetProjectItemFullPath(projectItem);
			if(string.IsNullOrWhiteSpace(projectItemPath)) return null;
			var helper = new FileGeneratorHelper(containingProject, projectItemPath);
			var repxRootClassNameProvider = host.GetService(typeof(IRootClassNameProvider)) as IRootClassNameProvider;
			string projectNamespace = repxRootClassNameProvider?.Namespace ?? ProjectHelper.GetDefaultNamespace(containingProject.GetProject());
			string className = repxRootClassNameProvider?.ClassName ?? helper.ReportClassName;
			return projectNamespace + "." + className;
		}
		/// <summary>
		/// Appends the project's assembly name in assembly-qualified form, e.g. Reports.Invoice
		/// plus assembly MyApp gives "Reports.Invoice, MyApp".
		/// </summary>
		internal static string GetAssebmlyQualifiedReportTypeName(IDesignerHost host) {
			var reportClassName = GetReportClassName(host);
			var projectItem = host?.GetService(typeof(ProjectItem)) as ProjectItem;
			var containingProject = projectItem?.ContainingProject;
			var assemblyName = ProjectHelper.GetAssemblyName(containingProject.GetProject());
			return reportClassName + ", " + assemblyName;
		}

		/// <summary>
		/// Lists classes derived from rootType through CRDTEService, leaving out the report being
		/// designed so it cannot pick itself as its own source.
		/// </summary>
		class CRReportSourcePickerVS : ReportSourcePickerVS {
			Type rootType;
			public CRReportSourcePickerVS(Type rootType)
				: base(rootType) {
				this.rootType = rootType;
			}
			protected override string[] GetIgnoreClassNames(IDesignerHost host) {
				string className = GetReportClassName(host);
				if(string.IsNullOrEmpty(className))
					return new string[] { };
				return new string[] { className };
			}
			protected override string[] GetTypeNames() {
				var host = (IDesignerHost)context.GetService(typeof(IDesignerHost));
				var service = (CRDTEService)context.GetService(typeof(CRDTEService));
				if(service != null)
					return service.GetClassesInfo(rootType, GetIgnoreClassNames(host));
				// Without a CRDTEService in the context the picker offers an empty list.
				return new string[] { };
			}
		}
	}

	/// <summary>
	/// Concrete designer that differs from the base only in building a CRReportTabControl.
	/// </summary>
	[ToolboxItemFilter("DevExpress.XtraReports", ToolboxItemFilterType.Custom)]
	public class CRReportDesigner : CRReportDesignerBase {
		public CRReportDesigner()
			: base() {
		}

		protected sealed override ReportTabControlBase CreateReportTabControl() {
			return new CRReportTabControl(this);
		}
	}

	/// <summary>
	/// Remote variant: keeps its CRRemoteReportTabControl in ReportTabControl, uses its own
	/// inheritance helper and configures the external designer tool after load.
	/// </summary>
	[ToolboxItemFilter("DevExpress.XtraReports", ToolboxItemFilterType.Custom)]
	public class CRNet5ReportDesigner : CRReportDesignerBase {
		public CRNet5ReportDesigner()
			: base() {
		}

		protected sealed override ReportTabControlBase CreateReportTabControl() {
			ReportTabControl = new CRRemoteReportTabControl(this);
			return ReportTabControl;
		}

		protected override InheritanceHelperService GetInheritanceHelperService() {
			return new CRInheritanceHelperService(DesignerHost);
		}

		protected override void OnLoadComplete(object sender, EventArgs e) {
			// Launcher and connection string service are fetched before base.OnLoadComplete runs.
			var externalDesignerTool = GetService<ExternalDesignerToolLauncher>();
			var connectionStringService = GetService<IConnectionStringsService>();
			base.OnLoadComplete(sender, e);

			var projectFullName = GetService<ProjectItem>()?.ContainingProject?.FullName;
			// The base directory is the folder holding the project file, or null when the project
			// name is unknown.
			var baseDirectory = string.IsNullOrEmpty(projectFullName) ? null : Path.GetDirectoryName(projectFullName);

			ConfigureRemoteDesigerProcess(externalDesignerTool, connectionStringService, baseDirectory);
		}

		/// <summary>
		/// Sends the data directory, base directory and project deps.json paths to the external
		/// tool. Each call is skipped when no wrapper exists, and timeouts or cancellations are
		/// ignored so loading goes on.
		/// </summary>
		public static void ConfigureRemoteDesigerProcess(ExternalDesignerToolLauncher externalDesignerTool, IConnectionStringsService connectionStringService, string baseDirectory) {
			try {
				if(externalDesignerTool != null) {
					externalDesignerTool.ExternalDesignerToolWrapper?.SetDataDirectoryAsync(GetDataDirectory(connectionStringService));
					externalDesignerTool.ExternalDesignerToolWrapper?.SetBaseDirectoryAsync(baseDirectory);
					externalDesignerTool.ExternalDesignerToolWrapper?.SetProjectDepsJsonFilesAsync(externalDesignerTool.ProjectDepsJsonPaths);
				}
			} catch(TimeoutException) {
			} catch(OperationCanceledException) {
			}
		}
		/// <summary>
		/// Patches the app domain DataDirectory through the service, reads the patched value and
		/// restores it, so the caller gets that value without the patch staying in place. Returns
		/// null for a null service or any failure.
		/// </summary>
		public static string GetDataDirectory(IConnectionStringsService connectionStringService) {
			string result = null;
			try {
				if(connectionStringService == null) return result;
				connectionStringService.PatchDataDirectory();
				result = AppDomain.CurrentDomain.GetData("DataDirectory") as string;
				connectionStringService.RestoreDataDirectory();
			} catch { }
			return result;
		}
	}
}
