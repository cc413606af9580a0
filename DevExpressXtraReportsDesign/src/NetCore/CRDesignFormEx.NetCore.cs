/*
 * Hosts the report designer as a modal dialog, wiring extra designer services into each designer
 * host the panel loads. The constructor subscribes to the design panel's loading and loaded
 * events, takes its look-and-feel from the supplied service provider when there is one, and hides
 * the new, open, save-all, save-as and exit commands. While a host loads, the form registers
 * connection-string, wizard-settings, property-filter and connection-storage services. Once it has
 * loaded, the form removes the rich text toolbox item, loads the project's types and adds a wizard
 * customization service and an Import verb. ShowDialogWithMessageFilter shows the form with an
 * idle-emulating message filter installed until the dialog closes.
 */
namespace DevExpress.XtraReports.Design.NetCore {
	using System;
	using System.Linq;
	using System.Windows.Forms;
	using System.Windows.Forms.Design;
	using DevExpress.XtraReports.Native;
	using System.Drawing.Design;
	using DevExpress.XtraReports.Wizards;
	using DevExpress.XtraReports.Soap.Native;
	using DevExpress.XtraReports.UserDesigner;
	using DevExpress.Security.Resources;
	using DevExpress.LookAndFeel;
	using DevExpress.LookAndFeel.DesignService;
	using DevExpress.DataAccess.UI.Sql;
	using DevExpress.DataAccess.UI.Wizard;
	using DevExpress.XtraReports.Design.Services;
	using DevExpress.XtraReports.Wizards.Native;
	using DevExpress.XtraReports.Design.NetCore.Services;
	using DevExpress.DataAccess.Wizard.Services;
	using DevExpress.Utils.Design.NetCore;
	using System.ComponentModel.Design;
	using DevExpress.Design.UI.SmartTags;
	using DevExpress.XtraReports.Design.NetCore.Wizard;
	using DevExpress.XtraPrinting.Native;
	using DevExpress.DataAccess.Wizard.Utility;
	using DevExpress.DataAccess.Wizard.Model;
	using DevExpress.DataAccess.Bindings;
	using DevExpress.XtraReports.Design.NetCore.Localization;
	using DevExpress.Entity.ProjectModel;
	using DevExpress.Design.Entity;
	using DevExpress.Utils.Design;
	using DevExpress.DataAccess.Sql.Design;
	using DevExpress.DataAccess.Wizard;
	using DevExpress.Data.Utils;

	class CRDesignFormEx : XRDesignFormEx {
		/// <summary>
		/// Service provider from the hosting environment, used for look-and-feel, the dialog owner
		/// window, connection strings, connection storage and wizard customization.
		/// </summary>
		readonly IServiceProvider serviceProvider;

		public CRDesignFormEx(IServiceProvider serviceProvider) {
			this.serviceProvider = serviceProvider;
			// Subscribed here and removed in Dispose, so both handlers run for every designer host
			// the panel loads during the form's lifetime.
			DesignPanel.DesignerHostLoading += DesignPanel_DesignerHostLoading;
			DesignPanel.DesignerHostLoaded += DesignPanel_DesignerHostLoaded;
			// Without a provider the form keeps its default look-and-feel.
			if (serviceProvider != null) {
				ILookAndFeelService lookAndFeelService = new VSReportLookAndFeelService(serviceProvider);
				lookAndFeelService.InitializeRootLookAndFeel(LookAndFeel);
			}

			HideReportCommands();
			ShowInTaskbar = false;
		}
		/// <summary>
		/// The owner window comes from IUIService; when that service is absent the owner is null.
		/// The filter is added just before ShowDialog and removed after it returns, and the using
		/// block then disposes the filter's timer.
		/// </summary>
		public void ShowDialogWithMessageFilter() {
			IUIService uiService = serviceProvider.GetService<IUIService>();
			IWin32Window parentWindow = uiService?.GetDialogOwnerWindow();
			using(IdleEmulatorMessageFilter filter = new IdleEmulatorMessageFilter(this)) {
				Application.AddMessageFilter(filter);
				base.ShowDialog(parentWindow);
				Application.RemoveMessageFilter(filter);
			}
		}
		protected override void Dispose(bool disposing) {
			if(disposing) {
				DesignPanel.DesignerHostLoading -= DesignPanel_DesignerHostLoading;
				DesignPanel.DesignerHostLoaded -= DesignPanel_DesignerHostLoaded;
			}
			base.Dispose(disposing);
		}

		void DesignPanel_DesignerHostLoading(object sender, EventArgs e) {
			// The loading event's sender serves as a service provider to reach the designer host,
			// which doubles as the container for every registration below.
			IServiceContainer serviceContainer = ((IServiceProvider)sender).GetService<IDesignerHost>();
			serviceContainer.AddService(typeof(DevExpress.Data.Entity.IConnectionStringsProvider), new NetCoreConnectionStringsProvider(this.serviceProvider));
			// Both settings providers receive the factory method rather than a settings instance,
			// while DataSourceWizardSettings gets its own pair of instances built by the same
			// methods.
			serviceContainer.AddService(typeof(ISqlWizardSettingsProvider), new SqlWizardSettingsProvider(GetSqlWizardSettings));
			serviceContainer.AddService(typeof(IMongoDBWizardSettingsProvider), new MongoDBWizardSettingsProvider(GetMongoDBWizardSettings));
			serviceContainer.AddService(typeof(DataSourceWizardSettings), new DataSourceWizardSettings() {
				SqlWizardSettings = GetSqlWizardSettings(),
				MongoDBWizardSettings = GetMongoDBWizardSettings(),
			});
			serviceContainer.AddService(typeof(IPropertyFilterService), new CRPropertyFilterService(null, new Tuple<Type, string>(typeof(DevExpress.XtraReports.UI.XRSubreport), nameof(DevExpress.XtraReports.UI.XRSubreport.ReportSource))));
			
			serviceContainer.AddService(typeof(IConnectionStorageService), new CRConnectionStorageService(serviceProvider));
		}

		void DesignPanel_DesignerHostLoaded(object sender, DesignerLoadedEventArgs e) {
			var toolboxService = e.DesignerHost.GetService<IToolboxService>();
			if(toolboxService == null)
				return;
			// Matches by full type name against XRRichText. Only the first match is removed, and
			// nothing happens when the item is absent.
			var richToolboxItem = toolboxService.GetToolboxItems().Cast<ToolboxItem>().FirstOrDefault(item => item.TypeName == typeof(DevExpress.XtraReports.UI.XRRichText).FullName);
			if(richToolboxItem != null)
				toolboxService.RemoveToolboxItem(richToolboxItem);

			// Done before the wizard customization service is registered.
			ForceLoadActiveProjectAssemblyIntoAppDomain();
			var wizardCustomizationService = new DevExpress.XtraReports.Design.NetCore.Wizard.CRWizardCustomizationService(serviceProvider);
			e.DesignerHost.AddService<IWizardCustomizationService>(wizardCustomizationService);
			// Attaches an Import verb, bound to ReportCommand.VerbImport, to the designer of the
			// panel's current report.
			IDesigner designer = e.DesignerHost.GetDesigner(DesignPanel.Report);
			designer.Verbs.Add(new XRDesignerVerb(this.DesignPanel, DesignSR.Verb_Import, ReportCommand.VerbImport, true, true));
		}
		void HideReportCommands() {
			// Each of these six commands gets visibility None, so it does not appear anywhere in
			// the designer's UI.
			ReportCommand[] reportCommands = new ReportCommand[] { ReportCommand.NewReport, ReportCommand.NewReportWizard, ReportCommand.SaveAll, ReportCommand.SaveFileAs, ReportCommand.Exit, ReportCommand.OpenFile };
			foreach(ReportCommand reportCommand in reportCommands)
				DesignPanel.SetCommandVisibility(reportCommand, CommandVisibility.None);
		}

		/// <summary>
		/// Returns a fresh object on each call. It allows multi-query and custom SQL, and database
		/// credentials are never saved.
		/// </summary>
		static SqlWizardSettings GetSqlWizardSettings() {
			return new SqlWizardSettings() {
				MultiQueryWizard = true,
				EnableCustomSql = true,
				DatabaseCredentialsSavingBehavior = SensitiveInfoSavingBehavior.Never,
			};
		}

		/// <summary>
		/// Returns a fresh object on each call, set so MongoDB credentials are never saved.
		/// </summary>
		static MongoDBWizardSettings GetMongoDBWizardSettings() {
			return new MongoDBWizardSettings() {
				MongoDBCredentialsSavingBehavior = MongoDBSensitiveInfoSavingBehavior.Never,
			};
		}

		/// <summary>
		/// Any exception is swallowed, so a failure here does not interrupt the loaded handler.
		/// </summary>
		static void ForceLoadActiveProjectAssemblyIntoAppDomain() {
			try {
				// ToList forces full enumeration of the solution's types. The result is discarded
				// and only the loading side effect matters.
				new DTESolutionTypesProvider().GetTypes().ToList();
			} catch {
			}
		}
	}
}
