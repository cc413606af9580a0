// Stand-in for Microsoft.VisualStudio.TemplateWizard (Visual Studio's template wizard interface).
using System;
using System.Collections.Generic;
using EnvDTE;

namespace Microsoft.VisualStudio.TemplateWizard {
    public enum WizardRunKind { AsNewItem = 1, AsNewProject = 2, AsMultiProject = 3 }
    public interface IWizard {
        void RunStarted(object automationObject, Dictionary<string, string> replacementsDictionary, WizardRunKind runKind, object[] customParams);
        void ProjectFinishedGenerating(Project project);
        void ProjectItemFinishedGenerating(ProjectItem projectItem);
        bool ShouldAddProjectItem(string filePath);
        void BeforeOpeningFile(ProjectItem projectItem);
        void RunFinished();
    }
    public class WizardCancelledException : Exception {
        public WizardCancelledException() { }
        public WizardCancelledException(string message) : base(message) { }
    }
}
