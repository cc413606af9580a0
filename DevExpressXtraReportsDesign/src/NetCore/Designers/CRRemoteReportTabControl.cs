/*
 * Hosts a report designer's preview tabs and builds the preview document out of process, through
 * an external designer tool, rather than in the designer. The control gives the remote printing
 * system a nested client whose calls go to the tool's server and whose completion events come back
 * to the control. Before a build, the report layout is saved to XML and paired with the report
 * type name to form the identity the server builds from. While the report is cloned, subreports
 * with no source temporarily get their source type name as their URL. A build that begins while
 * the preview document is still being created disposes the preview, and disposing the preview
 * detaches the client from the server.
 */
using EnvDTE80;
using DevExpress.UI.Native;
using DevExpress.UI.ReportDocument;
using DevExpress.XtraPrinting;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DevExpress.Data.Extensions;
using DevExpress.Data.Utils.ServiceModel;
using DevExpress.DocumentServices.ServiceModel.Client;
using DevExpress.DocumentServices.ServiceModel.DataContracts;
using DevExpress.ReportServer.Printing;
using DevExpress.Utils.Extensions;
using DevExpress.XtraReports.Design.Communication;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.Services;
using DevExpress.XtraReports.Diagnostics;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;
using DevExpress.DocumentServices.ServiceModel.DataContracts.Native;
using System.Runtime.CompilerServices;
using DevExpress.XtraReports.Design.Native;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
	class CRRemoteReportTabControl : RemoteReportTabControlBase {
		/// <summary>
		/// Resolved through the ProjectItem service on every access; null when there is no project
		/// item, in which case build events are not subscribed and Dispose skips unsubscribing.
		/// </summary>
		EnvDTE.Project Project { get { return GetService<EnvDTE.ProjectItem>()?.ContainingProject; } }
		ExternalDesignerToolLauncher ExternalToolLauncher { get { return GetService<ExternalDesignerToolLauncher>(); } }
		public CRRemoteReportTabControl(ReportDesignerBase reportDesigner) : base(reportDesigner) {
			if(Project != null) {
				DTE2 dte = Project.DTE as DTE2;
				// Lets a build cancel a preview that is still being created; Dispose removes this
				// handler.
				InteropEventHelper.SubscribeOnBuildBegin(dte.Events.BuildEvents, OnBuildBegin);
			}
			// Pages[1] is the tab that OnBuildBegin treats as the preview; it is hidden when no
			// external tool process is ready, because that tool serves the previews.
			if(ExternalToolLauncher == null || !ExternalToolLauncher.ExternalProcessReady)
				Pages[1].Visible = false;
		}
		protected override void BeforeCreateDocument() {
			base.BeforeCreateDocument();
			((RemotePrintingSystem)PrintingSystem).DeferredPageRequestDelay = 20;
		}
		CRReportServiceClient previewClient;
		/// <summary>
		/// A new client is made on every demand and replaces the stored one; scalar results are
		/// marshalled to the control's thread through BeginInvoke, and GetServerFunc reads the
		/// launcher's current tool on each call.
		/// </summary>
		protected override void OnReportServiceClientDemanded(object sender, ReportServiceClientDemandedEventArgs e) {
			this.previewClient = new CRReportServiceClient(action => {
				BeginInvoke(action);
			}, GetService<ILog>()) {
				GetServerFunc = () => ExternalToolLauncher.ExternalDesignerTool,
			};
			e.Client = this.previewClient;
		}
		protected override IReport CloneReport() {
			List<XRSubreport> modifiedSubReports = new List<XRSubreport>();
			try {
				// Subreports with neither ReportSource nor a non-blank ReportSourceUrl take
				// ReportSourceTypeName as their URL, read through a property descriptor that may
				// yield null, so the clone carries a reference to their source; each changed
				// subreport is recorded.
				this.report.AllControls<XRSubreport>().ForEach(subreport => {
					if(subreport.ReportSource == null && string.IsNullOrWhiteSpace(subreport.ReportSourceUrl)) {
						var reportSourceTypeName = DevExpress.XtraPrinting.Accessor.GetPropertyDescriptor(subreport, "ReportSourceTypeName")?.GetValue(subreport) as string;
						subreport.ReportSourceUrl = reportSourceTypeName;
						modifiedSubReports.Add(subreport);
					}
				});
				return base.CloneReport();
			}
			finally {
				// Runs even if cloning throws, so the recorded subreports go back to a null URL on
				// the designer's own report.
				modifiedSubReports.ForEach(x => x.ReportSourceUrl = null);
			}
		}
		protected override void HandleSelectedTabIndexChanged() {
			base.HandleSelectedTabIndexChanged();
			// Only the fourth tab shows the rich text notice: SelectedIndex 3 gives 3 + 1 == 4.
			if (SelectedIndex + 1 == 4) {
				host.GetService<IXRDNotificationService>()?.ShowXRDMessage(XRDType.RichTextPreview);
			}
		}
		protected override InstanceIdentity CreateReportIdentity() {
			var assemblyQualifiedReportTypeName = CRReportDesignerBase.GetAssebmlyQualifiedReportTypeName(host);
			// Falls back to the base XtraReport type name when the designer resolves no type name.
			if(string.IsNullOrEmpty(assemblyQualifiedReportTypeName))
				assemblyQualifiedReportTypeName = typeof(XtraReport).AssemblyQualifiedName;
			using(var layoutStream = new MemoryStream()) {
				var eventProvider = new DesignEventProvider(host.GetService<System.ComponentModel.Design.IEventBindingService>());
				try {
					// The event provider, built on the host's event binding service, is available
					// to the printing system only while the layout is saved; the finally removes
					// it even if saving fails.
					report.PrintingSystem.AddService(typeof(IDesignEventProvider), eventProvider);
					report.SaveLayoutToXml(layoutStream);
				}
				finally {
					report.PrintingSystem.RemoveService(typeof(IDesignEventProvider));
				}
				// The server receives the type name and the full saved XML bytes as one layout
				// identity.
				return new ReportLayoutIdentity(assemblyQualifiedReportTypeName, layoutStream.ToArray());
			}
		}
		internal override void ValidateScripts(IErrorContainer errorContainer) {
			report.ValidateScripts(new string[0], errorContainer);
		}
		/// <summary>
		/// Returns early when there is no preview report, so the client is left untouched.
		/// </summary>
		protected override void DisposePreviewReport() {
			if(PreviewReport == null)
				return;
			base.DisposePreviewReport();
			if(previewClient != null)
				previewClient.GetServerFunc = null;
			this.previewClient = null;
		}
		void OnBuildBegin(EnvDTE.vsBuildScope Scope, EnvDTE.vsBuildAction Action) {
			// Disposes the preview only when the preview tab is selected and its document is still
			// being created.
			if(SelectedIndex == 1 && PrintingSystem.Document.IsCreating)
				DisposePreviewReport();
		}
		protected override void Dispose(bool disposing) {
			if(disposing && Project != null) {
				DTE2 dte = Project.DTE as DTE2;
				if(dte != null)
					InteropEventHelper.UnsubscribeOnBuildBegin(dte.Events.BuildEvents, OnBuildBegin);
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Adapts IReportServiceClient to the external tool's server: each supported call maps to a
		/// server method that returns a Task, and its result is reported through the matching
		/// Completed event.
		/// </summary>
		class CRReportServiceClient : IReportServiceClient {
			readonly Action<Action> invoke;
			readonly ILog log;
			public CRReportServiceClient(Action<Action> invoke, ILog log) {
				this.invoke = invoke;
				this.log = log;
			}
			public event EventHandler<ScalarOperationCompletedEventArgs<ReportParameterContainer>> GetReportParametersCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<ParameterLookUpValues[]>> GetLookUpValuesCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<DocumentId>> StartBuildCompleted;
			public event EventHandler<AsyncCompletedEventArgs> StopBuildCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<BuildStatus>> GetBuildStatusCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> GetPagesCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<DocumentData>> GetDocumentDataCompleted;
			public event EventHandler<AsyncCompletedEventArgs> ClearDocumentCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<ExportId>> StartExportCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<ExportStatus>> GetExportStatusCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> GetExportedDocumentCompleted;
			public event EventHandler<ScalarOperationCompletedEventArgs<DrillThroughDetailReportIdentityData>> GetDrillThroughDetailReportCompleted;
			/// <summary>
			/// Read on every call instead of being cached, so clearing it cuts the client off at
			/// once.
			/// </summary>
			public Func<IDesignerServer> GetServerFunc { get; set; }
			IDesignerServer Server { get { return GetServerFunc?.Invoke(); } }
			public void StartBuildAsync(InstanceIdentity identity, ReportBuildArgs buildArgs, object asyncState) {
				// The identity must be a ReportLayoutIdentity, as CreateReportIdentity produces;
				// any other type throws InvalidCastException here.
				DoAsync(Server?.StartBuildByReportLayout((ReportLayoutIdentity)identity, buildArgs), StartBuildCompleted, asyncState);
			}
			public void GetBuildStatusAsync(DocumentId documentId, object asyncState) {
				DoAsync(Server?.GetBuildStatus(documentId), GetBuildStatusCompleted, asyncState);
			}
			public void StopBuildAsync(DocumentId documentId, object asyncState) {
				DoAsync(Server?.StopBuild(documentId), StopBuildCompleted, asyncState);
			}
			public void GetDocumentDataAsync(DocumentId documentId, object asyncState) {
				DoAsync(Server?.GetDocumentData(documentId), GetDocumentDataCompleted, asyncState);
			}
			public void GetReportParametersAsync(InstanceIdentity identity, object asyncState) {
				DoAsync(Server?.GetReportParametersByReportLayout((ReportLayoutIdentity)identity), GetReportParametersCompleted, asyncState);
			}
			public void GetLookUpValuesAsync(InstanceIdentity identity, ReportParameter[] parameterValues, string[] requiredParameterPaths, object asyncState) {
				DoAsync(Server?.GetLookUpValuesByReportLayout((ReportLayoutIdentity)identity, parameterValues, requiredParameterPaths), GetLookUpValuesCompleted, asyncState);
			}
			public void GetPagesAsync(DocumentId documentId, int[] pageIndexes, PageCompatibility compatibility, object asyncState) {
				DoAsync(Server?.GetPages(documentId, pageIndexes, compatibility), GetPagesCompleted, asyncState);
			}
			public void ClearDocumentAsync(DocumentId documentId, object asyncState) {
				DoAsync(Server?.ClearDocument(documentId), ClearDocumentCompleted, asyncState);
			}
			public void StartExportAsync(DocumentId documentId, DocumentExportArgs exportArgs, object asyncState) {
				DoAsync(Server?.StartExport(documentId, exportArgs), StartExportCompleted, asyncState);
			}
			public void GetExportStatusAsync(ExportId exportId, object asyncState) {
				DoAsync(Server?.GetExportStatus(exportId), GetExportStatusCompleted, asyncState);
			}
			public void GetExportedDocumentAsync(ExportId exportId, object asyncState) {
				DoAsync(Server?.GetExportedDocumentAsBytes(exportId), GetExportedDocumentCompleted, asyncState);
			}
			public void GetDrillThroughDetailReportAsync(InstanceIdentity identity, string data, object asyncState) {
				// Unlike the other identity calls, drill-through passes the identity to the server
				// without a cast.
				DoAsync(Server?.GetDrillThroughDetailReport(identity, data), GetDrillThroughDetailReportCompleted, asyncState);
			}
			/// <summary>
			/// A null task, meaning there is no server, is dropped silently. Otherwise the work
			/// runs fire-and-forget, and CallerMemberName supplies the public method's name for the
			/// log, e.g. "On GetPagesAsync.".
			/// </summary>
			void DoAsync<T>(Task<T> task, EventHandler<ScalarOperationCompletedEventArgs<T>> onCompleteEvent, object asyncState, [CallerMemberName] string callerName = null) {
				if(task == null)
					return;
				var _ = DoAsyncCore(task, onCompleteEvent, asyncState, callerName);
			}
			async Task DoAsyncCore<T>(Task<T> task, EventHandler<ScalarOperationCompletedEventArgs<T>> onCompleteEvent, object asyncState, string callerName) {
				T result = default(T);
				Exception exception = null;
				try {
					log.Info($"On {callerName}.");
					result = await task;
				}
				catch(Exception e) {
					log.Error($"{callerName}. Exception: {e}");
					// On failure the result stays default(T), and the unwrapped exception travels
					// in the event args.
					exception = RemoteExceptionHelper.UnwrapRemoteException(e);
				}
				finally {
					// Raised in finally through invoke, so subscribers get the event on the
					// control's thread on both success and failure, never marked as cancelled.
					invoke(() => { onCompleteEvent?.Invoke(this, new ScalarOperationCompletedEventArgs<T>(result, exception, false, asyncState)); });
				}
			}

			/// <summary>
			/// Overload for calls with no result, such as StopBuild and ClearDocument.
			/// </summary>
			void DoAsync(Task task, EventHandler<AsyncCompletedEventArgs> onCompleteEvent, object asyncState, [CallerMemberName] string callerName = null) {
				if(task == null)
					return;
				var _ = DoAsyncCore(task, onCompleteEvent, asyncState, callerName);
			}
			async Task DoAsyncCore(Task task, EventHandler<AsyncCompletedEventArgs> onCompleteEvent, object asyncState, string callerName) {
				Exception exception = null;
				try {
					log.Info($"On {callerName}.");
					await task;
				}
				catch(Exception e) {
					log.Error($"{callerName}. Exception: {e}");
					exception = RemoteExceptionHelper.UnwrapRemoteException(e);
				}
				finally {
					// Unlike the scalar path, this event is raised directly on whatever thread the
					// await resumes on, not through invoke.
					onCompleteEvent?.Invoke(this, new AsyncCompletedEventArgs(exception, false, asyncState));
				}
			}
			/// <summary>
			/// Abort, CloseAsync and SetSynchronizationContext do nothing; thread marshalling is
			/// done by the invoke delegate instead.
			/// </summary>
			void IServiceClientBase.Abort() {
			}
			void IServiceClientBase.CloseAsync() {
			}
			void IServiceClientBase.SetSynchronizationContext(SynchronizationContext syncContext) {
			}
			/// <summary>
			/// No printing operation is supported: each call throws NotSupportedException.
			/// </summary>
			void IReportServiceClient.GetPrintDocumentAsync(PrintId printId, object asyncState) {
				throw new NotSupportedException();
			}
			void IReportServiceClient.GetPrintStatusAsync(PrintId printId, object asyncState) {
				throw new NotSupportedException();
			}
			void IReportServiceClient.StopPrintAsync(PrintId printId, object asyncState) {
				throw new NotSupportedException();
			}
			void IReportServiceClient.StartPrintAsync(DocumentId documentId, PageCompatibility compatibility, object asyncState) {
				throw new NotSupportedException();
			}
			/// <summary>
			/// The printing events throw NotSupportedException from both add and remove, so even
			/// subscribing to them fails.
			/// </summary>
			event EventHandler<ScalarOperationCompletedEventArgs<PrintId>> IReportServiceClient.StartPrintCompleted {
				add {
					throw new NotSupportedException();
				}
				remove {
					throw new NotSupportedException();
				}
			}
			event EventHandler<AsyncCompletedEventArgs> IReportServiceClient.StopPrintCompleted {
				add {
					throw new NotSupportedException();
				}
				remove {
					throw new NotSupportedException();
				}
			}
			event EventHandler<ScalarOperationCompletedEventArgs<PrintStatus>> IReportServiceClient.GetPrintStatusCompleted {
				add {
					throw new NotSupportedException();
				}
				remove {
					throw new NotSupportedException();
				}
			}
			event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> IReportServiceClient.GetPrintDocumentCompleted {
				add {
					throw new NotSupportedException();
				}
				remove {
					throw new NotSupportedException();
				}
			}
		}
	}
}
