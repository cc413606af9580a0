using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Utils.IoC;
using DevExpress.XtraReports.Design.Wizard;
using DevExpress.XtraReports.Wizards;
using EnvDTE;
using EnvDTE80;
using Microsoft.VisualStudio.TemplateWizard;

namespace DevExpress.XtraReports.Design {
    public abstract class ReportTemplateWizardBase : IWizard {
        public const string DXVersion = "23.2.3.0";
        public const string WrongDXVersionReferenceFormat = "The project references DevExpress libraries of a different version. The report requires version {0}, the project references version {1}.";
        public const string WrongDXVersionReferenceHelpUrlCaption = "How to upgrade the project";
        public const string WrongDXVersionReferenceHelpUrl = "http://docs.example/reports/project-converter";
        public const string WrongTargetFramework = "A report class cannot be added because the current project's target framework is not supported.";
        protected IParameterService parameterService;
        protected abstract string WindowVSViewKind { get; }
        protected Project Project { get; private set; }
        protected ProjectItem ProjectItem { get; private set; }
        protected ServiceContainer ServiceProvider { get; private set; }
        protected VSXtraReportModel Model { get; private set; }
        protected virtual void BeforeRunStarted(Dictionary<string, string> replacementsDictionary) { }
        protected virtual void ValidateBeforeRunStarted(Dictionary<string, string> replacementsDictionary) { }
        protected virtual void CheckNewProjectItemName(ProjectItem projectItem) { }
        protected virtual void OnHostActivated(IDesignerHost host) { }
        protected virtual VSXtraReportWizardClient CreateClient() {
            return new VSXtraReportWizardClient(ServiceProvider.GetService(typeof(IConnectionStorageService)) as IConnectionStorageService, null, null, parameterService, ServiceProvider);
        }
        protected virtual void OnCustomize(IWizardCustomization<VSXtraReportModel> customization) { }
        protected virtual void InitWizardModel() {
            Model = new VSXtraReportModel();
            var container = new IntegrityContainer();
            using(var client = CreateClient()) {
                client.RegisterDependencies(container);
                OnCustomize(new WizardCustomization<VSXtraReportModel>(Model, container));
            }
        }
        protected virtual void OnEndOfWizard() { }
        protected virtual Task RunFinishedCoreAsync() {
            var host = ProjectItem?.Open(WindowVSViewKind)?.Object as IDesignerHost;
            if(host != null)
                OnHostActivated(host);
            return Task.FromResult(true);
        }
        protected static ReportWizardSettings GetReportWizardSettings(bool enableInheritedReport) {
            return new ReportWizardSettings { EnableInheritedReportWizard = enableInheritedReport };
        }
        protected void ShowMessage(string message, MessageBoxIcon icon) {
            MessageBox.Show(message, "Report Wizard", MessageBoxButtons.OK, icon);
        }
        protected void ShowMessage(string message, MessageBoxIcon icon, string helpCaption, string helpUrl) {
            MessageBox.Show(message + Environment.NewLine + helpCaption + ": " + helpUrl, "Report Wizard", MessageBoxButtons.OK, icon);
        }
        public void RunStarted(object automationObject, Dictionary<string, string> replacementsDictionary, WizardRunKind runKind, object[] customParams) {
            var dte = automationObject as DTE2;
            var oleProvider = automationObject as Microsoft.VisualStudio.OLE.Interop.IServiceProvider;
            ServiceProvider = new ServiceContainer(oleProvider != null ? new Microsoft.VisualStudio.Shell.ServiceProvider(oleProvider) : null);
            Project = dte != null ? ReportProjectHelper.GetActiveProject(dte) : null;
            if(Project != null)
                ServiceProvider.AddService(typeof(Project), Project);
            parameterService = ServiceProvider.GetService(typeof(IParameterService)) as IParameterService;
            BeforeRunStarted(replacementsDictionary);
            ValidateBeforeRunStarted(replacementsDictionary);
        }
        public void ProjectFinishedGenerating(Project project) { }
        public void ProjectItemFinishedGenerating(ProjectItem projectItem) {
            ProjectItem = projectItem;
            ServiceProvider?.AddService(typeof(ProjectItem), projectItem);
            CheckNewProjectItemName(projectItem);
        }
        public bool ShouldAddProjectItem(string filePath) { return true; }
        public void BeforeOpeningFile(ProjectItem projectItem) { }
        public virtual void RunFinished() {
            try {
                InitWizardModel();
                Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(RunFinishedCoreAsync);
            } finally {
                OnEndOfWizard();
            }
        }
    }
}
