/*
 * Shows Report Designer warnings and errors as Visual Studio info bars in the document window,
 * with one builder chain per XRD code. Both public ShowXRDMessage overloads route to
 * ShowXRDMessageCore. It dispatches on the code and logs any exception through the ILog service.
 * It rethrows only the NotImplementedException raised for unhandled codes. The info bar service
 * and logger are fetched from the service provider on every use. XRD105 and XRD106 are shown under
 * fixed keys and return early when a bar with that key already exists, so repeated calls leave a
 * single bar; XRD101 to XRD104 are shown without a key.
 */
using System;
using DevExpress.XtraReports.Design.VSCore.Services;
using DevExpress.XtraReports.Design.Tool.Services;
using Microsoft.VisualStudio.Shell;
using DevExpress.XtraReports.Design.InfoBar;
using System.ComponentModel.Design;
using DevExpress.VisualStudioInterop.Base.Helpers;
using EnvDTE;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.UI;
using Task = System.Threading.Tasks.Task;
using System.IO;

namespace DevExpress.XtraReports.Design.NetCore.Services {
	public class XRDNotificationService : IXRDNotificationService, IDisposable {
		const string userNotificationMoreInfoUrl = "http://docs.example/reports/403089";
		const string XRD101userNotifyToBuildProject = "DevExpress Report Designer [XRD101]: Build your solution and reopen this window for the Report Designer to operate correctly.";
		const string XRD102userNotifyRestartVSAndReviewLogs = "DevExpress Report Designer [XRD102]: The Report Designer is not initialized properly. Restart Visual Studio and rebuild your solution.";
		const string XRD103userNotifyfailoverToLegacyMode = "DevExpress Report Designer [XRD103]: The Report Designer process failed to start. Please contact DevExpress support and send us log files: designer_trace.log, external_trace.log, and UnhandledErrors.log (it can be found in the Logs folder or in the parent folder).";
		const string XRD104userNotifyMessage = "DevExpress Report Designer [XRD104]: The Report Designer is unable to instantiate a user-defined class. Please contact DevExpress Support and send us log files with information about the problematic type. The designer_trace.log, external_trace.log, UnhandledErrors.log, and {guid}.log files are located in the Logs folder.";
		const string XRD105userNotifyMessage = "DevExpress Report Designer [XRD105]: The report contains scripts. The following NuGet package is required to run these scripts: Microsoft.CodeAnalysis. Do you want to install it?";
		/// <summary>
		/// Format string whose {0} receives the referenced version passed to showXRD106.
		/// </summary>
		string XRD106userNotifyMessageStringFormat = "DevExpress Report Designer [XRD106]: The version of DevExpress libraries (DLL assemblies or NuGet packages) referenced in the project ({0}) does not match the version of libraries installed on your machine (23.2.3.0).";
		IServiceProvider provider;
		/// <summary>
		/// Names the subfolder under the external designer log root that the "Open the Logs folder"
		/// button opens for XRD102 to XRD104.
		/// </summary>
		string designerId;
		/// <summary>
		/// Resolved on each access and null when the service is missing; the show methods call it
		/// directly, so a missing service throws inside the try in ShowXRDMessageCore and is
		/// logged.
		/// </summary>
		IVSInfoBarService VSInfoBarService { get { return provider?.GetService(typeof(IVSInfoBarService)) as IVSInfoBarService; } }
		ILog Logger { get { return provider?.GetService(typeof(ILog)) as ILog; } }
		public XRDNotificationService(IServiceProvider provider, string designerId) {
			this.provider = provider;
			this.designerId = designerId;
		}
		/// <summary>
		/// A call with only a type binds to the single-parameter overload; passing a version
		/// selects this one.
		/// </summary>
		public void ShowXRDMessage(XRDType type, string dxRefVersion = null) {
			ShowXRDMessageCore(type, dxRefVersion);
		}
		public void ShowXRDMessage(XRDType type) {
			ShowXRDMessageCore(type, null);
		}
		void ShowXRDMessageCore(XRDType type, string dxRefVersion = null) {
			try{
				switch(type) {
					case XRDType.XRD101:
						showXRD101();
						break;
					case XRDType.XRD102:
						showXRD102();
						break;
					case XRDType.XRD103:
						showXRD103();
						break;
					case XRDType.XRD104:
						showXRD104();
						break;
					case XRDType.XRD105:
						showXRD105();
						break;
					case XRDType.XRD106:
						showXRD106(dxRefVersion);
						break;
					default:
						throw new NotImplementedException();
				}
			} catch(Exception ex) {
				Logger?.Error($"XRDNotificationService.ShowXRDMessage({type.ToString()}): Exception: {ex}");
				// All other exceptions end here after logging, so a failed notification does not
				// reach the caller.
				if(ex is NotImplementedException) throw;
			}
		}
		void showXRD101() {
			InfoBarModel model = new XRInfoBarBuilder()
			   .SetImage("ReportWarning", provider)
			   .AddText(XRD101userNotifyToBuildProject, isBold: false, isHyperLink: false, addSpaceAfter: false)
			   .AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
			   .AddHyperLink("More info", userNotificationMoreInfoUrl)
			   .Build();
			VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document);
		}
		void showXRD102() {
			// Same layout as XRD101, plus a button that opens this designer's log subfolder.
			InfoBarModel model = new XRInfoBarBuilder()
				.SetImage("StatusError", provider)
				.AddText(XRD102userNotifyRestartVSAndReviewLogs, isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddHyperLink(text: "More info", url: userNotificationMoreInfoUrl)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddButtonLink("Open the Logs folder", Path.Combine(VSCore.ExternalDesignerToolHelper.GetLogRootDirectory(), designerId))
				.Build();
			VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document);
		}
		void showXRD103() {
			// Differs from XRD102 only in its message text.
			InfoBarModel model = new XRInfoBarBuilder()
				.SetImage("StatusError", provider)
				.AddText(XRD103userNotifyfailoverToLegacyMode, isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddHyperLink(text: "More info", url: userNotificationMoreInfoUrl)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddButtonLink("Open the Logs folder", Path.Combine(VSCore.ExternalDesignerToolHelper.GetLogRootDirectory(), designerId))
				.Build();
			VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document);
		}
		void showXRD104() {
			// Uses the XRD102 layout with the warning image instead of the error image.
			InfoBarModel model = new XRInfoBarBuilder()
				.SetImage("ReportWarning", provider)
				.AddText(XRD104userNotifyMessage, isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddHyperLink(text: "More info", url: userNotificationMoreInfoUrl)
				.AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
				.AddButtonLink("Open the Logs folder", Path.Combine(VSCore.ExternalDesignerToolHelper.GetLogRootDirectory(), designerId))
				.Build();
			VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document);
		}
		void showXRD105() {
			const string loadWarningsKey = "___showXRD105";
			// The root component is cast to XtraReport; if there is no host or the root is not a
			// report, the resulting exception is caught and logged by the dispatcher.
			IDesignerHost host = (provider.GetService(typeof(IDesignerHost)) as IDesignerHost);
			XtraReport report = host.RootComponent as XtraReport;
			// The package check runs only for reports that have script source.
			if(!string.IsNullOrEmpty(report.ScriptsSource)) {
				NugetPackagesHelper nugetHelper = new NugetPackagesHelper(ProjectHelper.GetActiveProject(host).Unwrap() as Project, host);
				string codeAnalysisPath = nugetHelper.GetPackagePath("Microsoft.CodeAnalysis");
				// An empty package path means the package was not found for the project, so the
				// install prompt is offered.
				if(string.IsNullOrEmpty(codeAnalysisPath)) {
					if(VSInfoBarService.HasInfoBar(loadWarningsKey)) return;
					InfoBarModel model = new XRInfoBarBuilder()
						.SetImage("ScriptWarning", host)
						.AddText(XRD105userNotifyMessage, isBold: false, isHyperLink: false, addSpaceAfter: false)
						.AddButtonAction("Install NuGet package", () => {
							// The bar closes only when installation reports success; otherwise it
							// stays so the user can try again.
							if(nugetHelper.InstallNugetPackage("Microsoft.CodeAnalysis", null, "nuget.org"))
								VSInfoBarService.CloseInfoBar(loadWarningsKey);
						})
						.Build();
					VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document, loadWarningsKey);
				}
			}
		}
		void showXRD106(string dxRefVersion) {
			const string loadWarningsKey = "___showXRD106";
			// An existing bar under this key suppresses a second one, even if the version would
			// differ.
			if(VSInfoBarService.HasInfoBar(loadWarningsKey)) return;
			InfoBarModel model = new XRInfoBarBuilder()
			   .SetImage("StatusError", provider)
			   .AddText(string.Format(XRD106userNotifyMessageStringFormat, dxRefVersion), isBold: false, isHyperLink: false, addSpaceAfter: false)
			   .AddText(" ", isBold: false, isHyperLink: false, addSpaceAfter: false)
			   .AddHyperLink("More info", userNotificationMoreInfoUrl)
			   .Build();
			VSInfoBarService.ShowInfoBar(model, InfoBarLocation.Document, loadWarningsKey);
		}
		/// <summary>
		/// Nothing is held that needs releasing; the service provider and id are only references.
		/// </summary>
		public void Dispose() {
		}
	}
}
