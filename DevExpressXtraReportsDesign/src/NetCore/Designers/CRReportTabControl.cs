/*
 * Lets a report designer resolve subreports whose source is given as a report type name rather
 * than a report object. Each tab control takes a numeric id and registers its designer host with
 * one shared storage tool, which is registered once with ReportStorageService. When a report is
 * cloned, subreport URLs are built from the type names as paths to .repx or .vsrepx files and
 * prefixed with the id. The storage tool strips that prefix before delegating to the standard
 * ReportStorageTool, and after a load it uses the id to find the host that resolves nested
 * subreports the same way. The subreport designer and its action list expose the type name as an
 * editable property shown under the ReportSource name, and the helper finds or opens the matching
 * project item.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Threading;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Services;
using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting.Native;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
	public class CRReportTabControl : ReportTabControl {
		/// <summary>
		/// Counts constructed instances; Interlocked keeps ids unique across threads, and an id is
		/// not reused after its control is disposed.
		/// </summary>
		static int instanceCount = 0;

		#region static
		/// <summary>
		/// A single tool is shared by every tab control and maps instance ids to designer hosts.
		/// </summary>
		static readonly CRReportStorageTool storageTool;
		/// <summary>
		/// Runs once for the type, so the tool is registered with ReportStorageService only once,
		/// however many tab controls are created.
		/// </summary>
		static CRReportTabControl() {
			storageTool = new CRReportStorageTool();
			ReportStorageService.RegisterTool(storageTool);
		}
		#endregion

		readonly int instanceId;
		public CRReportTabControl(ReportDesignerBase reportDesigner) : base(reportDesigner) {
			// Increment returns the new count, so the first instance gets id 0, the second gets 1,
			// and so on.
			instanceId = Interlocked.Increment(ref instanceCount) - 1;
			// The host later resolves type names to project files; the id links the URLs this
			// control creates back to it.
			storageTool.RegisterHost(instanceId, reportDesigner.Component.Site.GetService<System.ComponentModel.Design.IDesignerHost>());
		}

		protected override void AddScriptsPage() {
			if(CRReportDesignerBase.IsScriptingEnabled(host)) {
				base.AddScriptsPage();
			}
		}

		protected override IReport CloneReport() {
			var clone = (XtraReport)base.CloneReport();
			// Without the source report or a service provider there is nothing to map, so the
			// plain clone is returned.
			if(report == null || serviceProvider == null) return clone;
			var subreports = clone.AllControls<XRSubreport>().ToArray();
			var pairs = new System.Collections.Generic.List<SubreportInfo>(subreports.Length);
			// Iterates the original report, because the type name is read from its subreports;
			// each matching subreport is then located in the clone by name.
			foreach(var subreport in report.AllControls<XRSubreport>()) {
				string reportSourceType = string.Empty;
				// ReportSourceTypeName is a designer property read through a property descriptor;
				// an ArgumentException leaves the value empty, and blank values are skipped.
				try { reportSourceType = DevExpress.XtraPrinting.Accessor.GetPropertyDescriptor(subreport, nameof(CRSubreportDesigner.ReportSourceTypeName))?.GetValue(subreport) as string; }
				catch(ArgumentException) { }
				if(string.IsNullOrWhiteSpace(reportSourceType)) continue;
				// Names are compared ignoring case under the current culture; the first match
				// wins, and a subreport with no counterpart in the clone gets no pair.
				var clonedSubreport = subreports.FirstOrDefault(candidate => string.Equals(candidate.Name, subreport.Name, StringComparison.CurrentCultureIgnoreCase));
				if(clonedSubreport != null)
					pairs.Add(new SubreportInfo {
						Subreport = clonedSubreport,
						ReportSourceTypeName = reportSourceType
					});
			}
			// Each resulting URL carries this control's id as its prefix.
			CRReportStorageTool.AssignReportSourceUrls(instanceId, serviceProvider, pairs);
			clone.AddService<IReportProvider>(new CRReportProvider());
			return clone;
		}
		protected override void Dispose(bool disposing) {
			base.Dispose(disposing);
			// Removing the host means a later URL with this id finds no host, so AfterGetData
			// returns early.
			storageTool.ReleaseHost(instanceId);
		}
	}

	/// <summary>
	/// Wraps the stock ReportStorageTool and accepts URLs of the form "id|path".
	/// </summary>
	class CRReportStorageTool : IReportStorageTool, IReportStorageTool2 {
		readonly IReportStorageTool tool;
		/// <summary>
		/// RegisterHost and ReleaseHost lock on this dictionary while writing.
		/// </summary>
		System.Collections.Generic.Dictionary<int, IServiceProvider> hosts = new System.Collections.Generic.Dictionary<int, IServiceProvider>();
		public CRReportStorageTool() {
			tool = new ReportStorageTool();
		}
		public static string CreateUrl(int id, string url) {
			// Example: id 3 and "C:\Reports\Sub.repx" give "3|C:\Reports\Sub.repx"; a null or
			// empty path gives null, leaving the subreport without a URL.
			return string.IsNullOrEmpty(url) ? null : id + "|" + url;
		}
		public void RegisterHost(int id, IServiceProvider serviceProvider) {
			lock(hosts) hosts[id] = serviceProvider;
		}
		public void ReleaseHost(int id) {
			// Unknown ids are ignored, so releasing the same id twice does nothing.
			lock(hosts) if(hosts.ContainsKey(id)) hosts.Remove(id);
		}

		/// <summary>
		/// Runs after a subreport layout is loaded from a URL and gives the nested subreports in
		/// that layout their own prefixed URLs, so resolution repeats at every nesting level.
		/// </summary>
		void IReportStorageTool2.AfterGetData(string url, XtraReport report) {
			int id = GetId(url);
			string rawUrl = GetRawUrl(url);
			// Skips unprefixed URLs (id -1), empty paths, null reports and ids whose host has been
			// released.
			if(id < 0 || string.IsNullOrEmpty(rawUrl) || report == null || !hosts.TryGetValue(id, out IServiceProvider provider))
				return;
			var subreports = report.AllControls<XRSubreport>().ToArray();
			if(subreports.Length == 0) return;
			// Reads variable declarations from the design file at the raw path within the host's
			// containing project; a null mapping means there is nothing to assign.
			var mapping = CRDesignFileHelper.GetVariablesDeclarations(ReportProjectHelper.GetContainingProject(provider), rawUrl);
			if(mapping == null) return;
			AssignReportSourceUrls(id, provider, CRSubreportHelper.SubreportWithReportSourceType(mapping, subreports));
		}
		internal static void AssignReportSourceUrls(int id, IServiceProvider serviceProvider, System.Collections.Generic.IEnumerable<SubreportInfo> pairs) {
			foreach(var pair in pairs) {
				var reportSourceUrl = CRSubreportDesignerHelper.GetRepxPath(pair.ReportSourceTypeName, serviceProvider);
				var subreport = pair.Subreport;
				// An existing ReportSource or a non-blank URL is left as it is, so values already
				// set are not overwritten.
				if(subreport.ReportSource == null && string.IsNullOrWhiteSpace(subreport.ReportSourceUrl))
					subreport.ReportSourceUrl = CreateUrl(id, reportSourceUrl);
			}
		}

		/// <summary>
		/// These interface members delegate to the wrapped tool with the id prefix removed; the
		/// stream overload of SetData needs no URL handling.
		/// </summary>
		bool IReportStorageTool.CanSetData(string url) {
			return tool.CanSetData(GetRawUrl(url));
		}
		byte[] IReportStorageTool.GetData(string url) {
			return tool.GetData(GetRawUrl(url));
		}
		bool IReportStorageTool.IsValidUrl(string url) {
			return tool.IsValidUrl(GetRawUrl(url));
		}
		void IReportStorageTool.SetData(XtraReport report, string url) {
			tool.SetData(report, GetRawUrl(url));
		}
		void IReportStorageTool.SetData(XtraReport report, Stream stream) {
			tool.SetData(report, stream);
		}
		string GetRawUrl(string url) {
			// Splits at the first '|', so "3|C:\a.repx" gives "C:\a.repx", and a URL without '|'
			// passes through unchanged.
			int index = url.IndexOf('|');
			if(index < 0) return url;
			return url.Substring(index + 1);
		}
		int GetId(string url) {
			int index = url.IndexOf('|');
			if(index < 0) return -1;
			// The prefix must be an integer; int.Parse throws FormatException for input such as
			// "abc|x".
			return int.Parse(url.Substring(0, index));
		}
	}

	/// <summary>
	/// Designer for subreports that edits the source as a type name instead of a report instance.
	/// </summary>
	[MouseTarget(typeof(CRCustomSubreportMouseTarget))]
	public class CRSubreportDesigner : _XRSubreportDesigner {
		protected override void GetFilteredProperties(System.Collections.Generic.List<string> names) {
			base.GetFilteredProperties(names);
			// Adds ReportSource to the names handed on by the base filtering; ReportSourceTypeName
			// below takes over its display name.
			names.Add(nameof(XRSubreport.ReportSource));
		}

		[Editor(typeof(ReportSourceTypeNameEditor), typeof(System.Drawing.Design.UITypeEditor)), DisplayName(nameof(XRSubreport.ReportSource))]
		public string ReportSourceTypeName { get; set; }

		/// <summary>
		/// ReportSource is cleared on initialization, so the source comes only from the type name.
		/// </summary>
		public override void Initialize(System.ComponentModel.IComponent component) {
			base.Initialize(component);
			((SubreportBase)component).ReportSource = null;
		}
		protected override void PreFilterProperties(IDictionary properties) {
			base.PreFilterProperties(properties);
			// Creates a descriptor for ReportSourceTypeName in the Design category; when creation
			// returns null, the property is not added.
			var pr = PropInfoAccessor.CreateProperty(this, nameof(ReportSourceTypeName), System.ComponentModel.CategoryAttribute.Design);
			if(pr != null)
				properties[nameof(ReportSourceTypeName)] = pr;
		}
		/// <summary>
		/// Registers the type-name list first, then the formatting list and the second subreport
		/// list.
		/// </summary>
		protected override void RegisterActionLists(DesignerActionListCollection list) {
			list.Add(new CRSubReportDesignerActionList(this));
			list.Add(new XRFormattingControlDesignerActionList(this));
			list.Add(new XRSubReportDesignerActionList2(this));
		}
		/// <summary>
		/// Prefers the layout file: if the type name resolves to an existing path, the report is
		/// read from it. Otherwise the type is resolved through ITypeResolutionService and created
		/// with no arguments; the result is null when nothing resolves or the object is not an
		/// XtraReport.
		/// </summary>
		internal override XtraReport GetReportSourceInstance() {
			if(string.IsNullOrEmpty(ReportSourceTypeName)) return null;
			var path = CRSubreportDesignerHelper.GetRepxPath(ReportSourceTypeName, GetService<IDesignerHost>());
			if(!string.IsNullOrEmpty(path) && File.Exists(path)) {
				// Reading all bytes first means the file is not held open while the report loads.
				using(var stream = new MemoryStream(File.ReadAllBytes(path))) {
					return XtraReport.FromStreamInternal(stream, true, true);
				}
			}
			var service = DesignerHost?.GetService(typeof(ITypeResolutionService));
			var type = (service as ITypeResolutionService)?.GetType(ReportSourceTypeName);
			if(DesignerHost == null || type == null) return null;
			var obj = TypeDescriptor.CreateInstance(DesignerHost, type, new Type[0], new object[0]);
			return obj as XtraReport;
		}
	}

	public static class CRSubreportDesignerHelper {
		/// <summary>
		/// Opens the project item behind the type in the given view and makes its window visible;
		/// blank names do nothing, and open failures are logged instead of thrown.
		/// </summary>
		public static void ShowReportSourceDesigner(string reportSourceTypeName, IServiceProvider provider) {
			DevExpress.XtraReports.Design.Tool.Services.ILog log = provider?.GetService(typeof(DevExpress.XtraReports.Design.Tool.Services.ILog)) as DevExpress.XtraReports.Design.Tool.Services.ILog;
			if(!string.IsNullOrWhiteSpace(reportSourceTypeName)) {
				var projectitem = GetSubreportProjectItem(reportSourceTypeName, provider);
				EnvDTE.Window wnd = null;
				try { wnd = projectitem?.Open("{00000000-0000-0000-0000-000000000000}"); }
				catch(Exception ex) {
					log?.Error($"{nameof(ShowReportSourceDesigner)} - {ex}");
				}
				if(wnd != null)
					wnd.Visible = true;
			}
		}
		/// <summary>
		/// Returns the parent item when its extension is .vsrepx or .repx (ignoring case),
		/// otherwise the code file's own item; on an exception it logs and returns null.
		/// </summary>
		static EnvDTE.ProjectItem GetSubreportProjectItem(string reportSourceTypeName, IServiceProvider provider) {
			EnvDTE.ProjectItem projectitem = null;
			var designerSupportedExtensions = new System.Collections.Generic.List<string> { ".vsrepx", ".repx" };
			DevExpress.XtraReports.Design.Tool.Services.ILog log = provider?.GetService(typeof(DevExpress.XtraReports.Design.Tool.Services.ILog)) as DevExpress.XtraReports.Design.Tool.Services.ILog;
			try {
				var elem = SubreportDesignerHelper.GetCodeElement(reportSourceTypeName, provider);
				var projectItem = elem?.ProjectItem?.Collection?.Parent as EnvDTE.ProjectItem;
				if(projectItem != null) {
					var path = CRProjectHelper.GetProjectItemFullPath(projectItem);
					var ext = System.IO.Path.GetExtension(path);
					if(designerSupportedExtensions.Any(x => string.Equals(ext, x, StringComparison.InvariantCultureIgnoreCase)))
						return projectItem;
				}
				return elem?.ProjectItem;
			}
			catch(Exception ex) {
				log?.Error($"{nameof(GetSubreportProjectItem)} - {ex}");
			}
			return projectitem;
		}
		/// <summary>
		/// Returns null for a blank name; otherwise it starts from the path of the parent item of
		/// the type's code file.
		/// </summary>
		public static string GetRepxPath(string reportSourceTypeName, IServiceProvider provider) {
			if(string.IsNullOrWhiteSpace(reportSourceTypeName)) return null;
			var elem = SubreportDesignerHelper.GetCodeElement(reportSourceTypeName, provider);
			var projectPath = CRProjectHelper.GetProjectItemFullPath(elem?.ProjectItem?.Collection?.Parent as EnvDTE.ProjectItem);
			if(!File.Exists(projectPath) && elem?.ProjectItem != null) {
				// The pattern uses the last dot segment: "MyApp.Reports.Invoice" gives
				// "Invoice\.(repx|vsrepx)", matched ignoring case and unanchored, so
				// "SubInvoice.vsrepx" also matches.
				System.Text.RegularExpressions.Regex reportNameFilter = new System.Text.RegularExpressions.Regex(reportSourceTypeName.Split('.').LastOrDefault() + @"\.(repx|vsrepx)", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
				// EnvDTE collections are 1-based; when Collection is null the lifted comparison is
				// false and no sibling is scanned. The first match wins.
				for(int i = 1; i <= elem?.ProjectItem?.Collection?.Count; i++) {
					var itemPath = CRProjectHelper.GetProjectItemFullPath((elem?.ProjectItem?.Collection)?.Item(i));
					if(!string.IsNullOrWhiteSpace(itemPath)) {
						if(reportNameFilter.IsMatch(Path.GetFileName(itemPath))) {
							projectPath = itemPath;
							break;
						}
					}
				}
			}
			// The result can name a file that does not exist; GetReportSourceInstance checks
			// File.Exists before reading.
			return projectPath;
		}
	}
	/// <summary>
	/// Smart-tag list that exposes the designer's type name.
	/// </summary>
	public class CRSubReportDesignerActionList : XRControlBaseDesignerActionList {

		[Editor(typeof(ReportSourceTypeNameEditor), typeof(System.Drawing.Design.UITypeEditor))]
		public object ReportSourceTypeName {
			// Returns null when the designer is not a CRSubreportDesigner.
			get { return (ControlDesigner as CRSubreportDesigner)?.ReportSourceTypeName; }
			set {
				// Writes through SetPropertyValue to the designer property of the same name.
				if(ControlDesigner != null) SetPropertyValue(ControlDesigner, nameof(ReportSourceTypeName), value);
			}
		}
		public CRSubReportDesignerActionList(XRControlDesigner designer) : base(designer) { }

		protected override void FillActionItemCollection(DesignerActionItemCollection actionItems) {
			// Shows the property with its own name as the display text.
			AddPropertyItem(actionItems, nameof(ReportSourceTypeName), nameof(ReportSourceTypeName));
		}
	}
}
