/*
 * Runs as the item-template wizard that adds a report class to a project. Before the run starts,
 * ValidateBeforeRunStarted checks the project in a fixed order; the first check that fails shows
 * its message and cancels by throwing WizardCancelledException, so later checks do not run. The
 * checks reject another referenced library version, a Web Site report outside App_Code, a Web
 * Application report inside App_Code, a Client Profile target, and any target other than
 * .NETFramework 4.5.2 or higher. Once the designer host activates, the report's script language is
 * set from the new file's code model. RunFinished then adds WinForms assembly references, but only
 * to WinExe projects.
 */
using DevExpress.VisualStudioInterop.Base;
using DevExpress.XtraReports.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Runtime.Versioning;
using Microsoft.VisualStudio.TemplateWizard;
using DevExpress.Utils.Design;
using VSLangProj;
using DevExpress.Utils.Controls;
using DevExpress.VisualStudioInterop.Base.Helpers;

namespace DevExpress.XtraReports.Design
{
    class ReportTemplateWizard : ReportTemplateWizardBase
    {
        /// <summary>
        /// Full strong names added one by one by AddWinReferences when the project builds a
        /// WinForms executable.
        /// </summary>
        static readonly string[] WinformsAssemblies = new[] {
            "DevExpress.Utils.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a",
            "DevExpress.Utils.v23.2.UI, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a",
            "DevExpress.XtraEditors.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a",
            "DevExpress.XtraPrinting.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a",
            "DevExpress.XtraReports.v23.2.Extensions, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a"
        };

        protected override string WindowVSViewKind { get { return "{7651A702-06E5-11D1-8EBD-00A0C90F26EA}"; } }

        protected override void ValidateBeforeRunStarted(Dictionary<string, string> replacementsDictionary) {
            base.ValidateBeforeRunStarted(replacementsDictionary);
            string customVersion = null;
            bool emptyOption = false;
            // Fills customVersion with the other version found, and the warning message shows it
            // beside DXVersion.
            if(DevExpress.Utils.Design.ProjectHelper.IsAnotherDxVersionReferenced(Project, ref customVersion, emptyOption)) {
                var formattedString = string.Format(ReportTemplateWizardBase.WrongDXVersionReferenceFormat, DXVersion, customVersion);
                this.ShowMessage(formattedString, MessageBoxIcon.Warning, ReportTemplateWizardBase.WrongDXVersionReferenceHelpUrlCaption, ReportTemplateWizardBase.WrongDXVersionReferenceHelpUrl);
                throw new WizardCancelledException();
            }
            var project = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project);
            // Also, through ValidateAppCode, writes the $appcode$ replacement that the later
            // template expansion reads.
            if(project.Tools.IsWebProject && !ValidateAppCode(replacementsDictionary)) {
                this.ShowMessage("Reports should be added to the 'App_Code' folder in Web Site project.", MessageBoxIcon.Error);
                throw new WizardCancelledException();
            }
            // Applies only to Web Application projects. It uses the root namespace to detect an
            // App_Code target, because there is no Web Site relative URL here.
            if(!project.Tools.IsWebProject && project.Tools.IsWebApplication && IsAppCodeTargetFolder(replacementsDictionary)) {
                this.ShowMessage("Cannot add the report to the 'App_Code' folder in the Web Application project.", MessageBoxIcon.Error);
                throw new WizardCancelledException();
            }
            if(DevExpress.Utils.Design.ProjectHelper.IsInClientProfile(Project)) {
                this.ShowMessage("Unable to create a report:\nThe Client Profile is specified as the target framework of the current assembly.", MessageBoxIcon.Error);
                throw new WizardCancelledException();
            }
            if(!IsTargetFrameworkSupported()) {
                this.ShowMessage(ReportTemplateWizardBase.WrongTargetFramework, MessageBoxIcon.Warning);
                throw new WizardCancelledException();
            }
            if(!IsTargetFrameworkVersionSupported()) {
                this.ShowMessage("A report class cannot be added because the current project's target framework should be v4.5.2 or greater.", MessageBoxIcon.Warning);
                throw new WizardCancelledException();
            }
        }
        /// <summary>
        /// A null framework, .NETStandard and .NETCoreApp all fail, so only other identifiers reach
        /// the version check that follows.
        /// </summary>
        bool IsTargetFrameworkSupported() {
            var frameworkName = ReportProjectHelper.GetTargetFramework(Project);
            return frameworkName != null &&
                frameworkName.Identifier != ReportProjectHelper.NETStandard &&
                frameworkName.Identifier != ReportProjectHelper.NETCoreApp;
        }
        /// <summary>
        /// For example, .NETFramework 4.5.1 fails and 4.8 passes. A target that is not
        /// .NETFramework also fails here.
        /// </summary>
        bool IsTargetFrameworkVersionSupported() {
            var frameworkName = ReportProjectHelper.GetTargetFramework(Project);
            return frameworkName != null && frameworkName.Identifier == ReportProjectHelper.NETFramework &&
                frameworkName.Version >= new Version(4, 5, 2);
        }
        /// <summary>
        /// An empty relative URL means the site root, so $appcode$ becomes the "App_Code\" prefix.
        /// A URL already starting with App_Code, in any case, gets an empty prefix. Any other
        /// folder returns false and leaves $appcode$ unset.
        /// </summary>
        static bool ValidateAppCode(Dictionary<string, string> replacementsDictionary) {
            string relativeFolderURL;
            replacementsDictionary.TryGetValue("$relurlnamespace$", out relativeFolderURL);
            if(string.IsNullOrEmpty(relativeFolderURL)) {
                replacementsDictionary["$appcode$"] = ("App_Code\\");
                return true;
            } else if(relativeFolderURL.StartsWith("App_Code", StringComparison.OrdinalIgnoreCase)) {
                replacementsDictionary["$appcode$"] = (string.Empty);
                return true;
            } else {
                return false;
            }
        }
        /// <summary>
        /// Looks only at the second dot-separated segment. For example, "Site.App_Code.Reports"
        /// gives true, while "Site.Reports", a single segment and a missing value give false.
        /// </summary>
        static bool IsAppCodeTargetFolder(Dictionary<string, string> replacementsDictionary) {
            string rootNamespace;
            replacementsDictionary.TryGetValue("$rootnamespace$", out rootNamespace);
            if(string.IsNullOrEmpty(rootNamespace))
                return false;
            if(rootNamespace.Split('.').Length > 1 && string.Equals(rootNamespace.Split('.')[1], "App_Code", StringComparison.OrdinalIgnoreCase))
                return true;
            return false;
        }

        public override void RunFinished() {
            // References are added only after the base wizard has finished.
            base.RunFinished();
            AddWinReferences();
        }

        protected override void OnHostActivated(System.ComponentModel.Design.IDesignerHost host) {
            base.OnHostActivated(host);
            var report = host.RootComponent as XtraReport;
            if(report != null) {
                report.ScriptLanguage = ToScriptLanguage(ProjectItem);
            }
        }

        /// <summary>
        /// Returns VisualBasic only when the code model's language GUID matches this one, compared
        /// without regard to case. A missing project item or code model yields an empty string and
        /// therefore CSharp.
        /// </summary>
        static ScriptLanguage ToScriptLanguage(EnvDTE.ProjectItem projectItem) {
            string fileLanguageCode = projectItem != null && projectItem.FileCodeModel != null ? projectItem.FileCodeModel.Language : String.Empty;
            if(!fileLanguageCode.Equals("{B5E9BD33-6D3E-4B5D-925E-8A43B79820B4}", StringComparison.OrdinalIgnoreCase))
                return ScriptLanguage.CSharp;
            return ScriptLanguage.VisualBasic;
        }

        /// <summary>
        /// Returns without changes for a null project, a non-Win project, a WPF project, a missing
        /// OutputType or any output type other than WinExe, such as a class library.
        /// </summary>
        void AddWinReferences() {
            if(Project == null)
                return;
            var project = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project);
            if(!project.Tools.IsWinProject || project.Tools.IsWpfProject)
                return;
            var outputType = DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.GetPropertyValue(project, "OutputType");
            if(outputType == null)
                return;
            // OutputType is converted to a prjOutputType value before the comparison. Equals
            // compares the boxed enum values.
            if(!Equals(Enum.ToObject(typeof(prjOutputType), outputType), prjOutputType.prjOutputTypeWinExe))
                return;
            foreach(var assemblyName in WinformsAssemblies) {
                DevExpress.VisualStudioInterop.Base.Helpers.ProjectHelper.EnsureAssemblyReference(project, assemblyName, true);
            }
        }
    }
}
