/*
 * A wizard page that lets the user pick a base report type from the report classes found in a
 * Visual Studio project. Begin fills the view with TypeInfo entries, each pointing at the
 * project's first output path, and calls RaiseChanged whenever the selection changes. Finish is
 * enabled only while an item is selected, and Commit copies that selection into the model's
 * BaseReportType.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Data.WizardFramework;
using DevExpress.VisualStudioInterop.Base;
using EnvDTE;

namespace DevExpress.XtraReports.Design.Wizard {
	class InheritedReportPage<TModel> : WizardPageBase<IInheritedReportPageView, TModel> where TModel : VSXtraReportModel {
		Project project;
		string ProjectOutputLocation {
			get {
				// The value is cached once found, but the empty-string fallback for a project with
				// no outputs means the lookup runs again on every access.
				if(string.IsNullOrEmpty(projectOutputLocation)) {
					projectOutputLocation = DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.GetProjectOutputsSlow(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project)).FirstOrDefault() ?? string.Empty;
				}
				return projectOutputLocation;
			}
		}
		string projectOutputLocation;
		/// <summary>
		/// Forward navigation is disabled, so the page can only be left with Finish.
		/// </summary>
		public override bool MoveNextEnabled { get { return false; } }
		public override bool FinishEnabled { get { return View.SelectedItem != null; } }
		protected IServiceProvider ServiceProvider { get; set; }
		public InheritedReportPage(IInheritedReportPageView view, Project project, IServiceProvider serviceProvider2)
			: base(view) {
			this.project = project;
			this.ServiceProvider = serviceProvider2;
		}
		public override void Begin() {
			// Without a project, nothing is added to the view and no handler is attached.
			if(project == null) return;
			View.CanSelectAssembly = true;
			View.ServiceProvider = ServiceProvider;
			// Removing the handler before adding it keeps a single subscription when Begin runs
			// more than once.
			View.SelectedItemChanged -= View_SelectedItemChanged;
			View.SelectedItemChanged += View_SelectedItemChanged;
			View.AddItems(CreateTypeInfos());
		}
		protected virtual IList<TypeInfo> CreateTypeInfos() {
			var typeNames = ReportTypesProvider.GetTypeNames(project.ProjectItems);
			var items = new List<TypeInfo>(typeNames.Count);
			foreach(var item in typeNames) {
				items.Add(new TypeInfo(item) { AssemblyLocation = ProjectOutputLocation });
			}
			return items;
		}
		void View_SelectedItemChanged(object sender, System.EventArgs e) {
			RaiseChanged();
		}
		public override void Commit() {
			if(View.SelectedItem != null) {
				Model.BaseReportType = View.SelectedItem;
			}
		}
	}
}
