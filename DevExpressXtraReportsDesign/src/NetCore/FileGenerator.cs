/*
 * Generates the user-code and designer-code source files that go with a .repx report, in C# or
 * Visual Basic. The static factory picks the subclass from the helper's language. The base class
 * writes to the helper's paths and asks the subclass for three things: the namespace, the embedded
 * resource name and the default user-code template. Designer code comes from
 * CRReportCodeGenerator. Its class name and namespace come from an IRootClassNameProvider service
 * when one is registered, and otherwise from the repx path.
 */
using DevExpress.VisualStudioInterop.Base;
using DevExpress.VisualStudioInterop.Base.Helpers;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UI.PivotGrid;
using EnvDTE;
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.IO;
using System.Linq;
namespace DevExpress.XtraReports.Design.NetCore {
	internal abstract class FileGenerator {
		private FileGeneratorHelper helper;
		private IServiceProvider serviceProvider;
		public static FileGenerator CreateInstance(Project project, IServiceProvider serviceProvider, string repxFilePath) {
			return CreateInstance(project, serviceProvider, new FileGeneratorHelper(project, repxFilePath));
		}
		public static FileGenerator CreateInstance(Project project, IServiceProvider serviceProvider, FileGeneratorHelper helper) {
			// Any language other than CSharp gets the Visual Basic generator.
			if(helper.Language != ScriptLanguage.CSharp)
				return new FileGeneratorVB(project, serviceProvider, helper);
			return new FileGeneratorCS(project, serviceProvider, helper);
		}
		protected Project Project {
			get;
			private set;
		}
		string RepxFilePath {
			get { return helper?.RepxPath; }
		}
		protected FileGenerator(Project project, IServiceProvider serviceProvider, FileGeneratorHelper helper) {
			Project = project;
			this.serviceProvider = serviceProvider;
			this.helper = helper;
		}
		public void CreateUserCodeFile() {
			// File.CreateText overwrites any existing file at UserCodePath.
			using(StreamWriter writer = File.CreateText(helper.UserCodePath)) {
				GenerateDefaultUserCode(writer);
				writer.Flush();
			}
		}
		public void GenerateDefaultUserCode(TextWriter writer) {
			GenerateDefaultUserCodeFile(writer, GenerateNamespace(RepxFilePath), helper.ReportClassName);
		}
		public void CreateDesignerCodeFile(ProjectItem projectItem, System.ComponentModel.ComponentCollection components) {
			// The source is generated before the file is opened, so an exception during generation
			// leaves an existing designer file as it was.
			string designerCode = GenerateDesignerCode(projectItem, components);
			using(StreamWriter writer = File.CreateText(helper.DesignerCodePath)) {
				writer.Write(designerCode);
				writer.Flush();
			}
		}
		public string GenerateDesignerCode(ProjectItem projectItem, System.ComponentModel.ComponentCollection components) {
			var resourceName = GenerateRepxResourceName(RepxFilePath);
			var rootClassNameProvider = serviceProvider?.GetService(typeof(IRootClassNameProvider)) as IRootClassNameProvider;
			// Namespace and class name fall back separately, each one used when the provider is
			// absent or returns null for it.
			var projectNamespace = rootClassNameProvider?.Namespace ?? GenerateNamespace(RepxFilePath);
			var className = rootClassNameProvider?.ClassName ?? helper.ReportClassName;
			return GenerateDesignerCodeFile(components, className, projectNamespace, resourceName);
		}
		string GenerateDesignerCodeFile(System.ComponentModel.ComponentCollection components, string className, string projectNamespace, string resourceName) {
			var codeGenerator = new CRReportCodeGenerator(components, className, projectNamespace, resourceName, helper.Language);
			return codeGenerator.GenerateSource();
		}
		protected static string CombineTypeNames(string left, string right) {
			// The dot is added only when both sides are non-empty, so ("App", "Reports") gives
			// "App.Reports" and ("", "Reports") gives "Reports".
			var delimiter = !string.IsNullOrEmpty(left) && !string.IsNullOrEmpty(right) ? "." : string.Empty;
			return left + delimiter + right;
		}
		protected abstract string GenerateNamespace(string repxFilePath);
		protected abstract string GenerateRepxResourceName(string repxFilePath);
		protected abstract void GenerateDefaultUserCodeFile(TextWriter writer, string @namespace, string className);
	}
	internal class FileGeneratorCS : FileGenerator {
		public FileGeneratorCS(Project project, IServiceProvider serviceProvider, FileGeneratorHelper helper) : base(project, serviceProvider, helper) { }
		protected override string GenerateNamespace(string repxFilePath) {
			IProject project = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project);
			var defaultNamespace = ProjectHelper.GetDefaultNamespace(project);
			var fullProjectPath = (string)ProjectHelper.GetPropertyValue(project, "FullPath");
			var dir = Path.GetDirectoryName(repxFilePath);
			// Appending the separator means a report in the project folder itself leaves only a
			// separator, which splits to nothing. For example, with FullPath "C:\App\" and repx
			// "C:\App\Reports\R1.repx", this yields "Reports\" and the namespace becomes
			// "App.Reports".
			string relativePath = (dir + Path.DirectorySeparatorChar).Substring(string.IsNullOrWhiteSpace(fullProjectPath) ? 0 : fullProjectPath.Length);
			var result = CombineTypeNames(defaultNamespace, PathToNamespace(relativePath, true));
			return result;
		}
		protected override string GenerateRepxResourceName(string repxFilePath) {
			IProject project = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project);
			var defaultNamespace = ProjectHelper.GetDefaultNamespace(project);
			var fullProjectPath = (string)ProjectHelper.GetPropertyValue(project, "FullPath");
			// Keeps the file name and extension, and folder names are not passed through
			// FixClassNamePart. So "C:\App\Reports\R1.repx" becomes "App.Reports.R1.repx".
			var relativeFilePath = repxFilePath.Substring(string.IsNullOrWhiteSpace(fullProjectPath) ? 0 : fullProjectPath.Length);
			var result = CombineTypeNames(defaultNamespace, PathToNamespace(relativeFilePath, false));
			return result;
		}
		string PathToNamespace(string relativePath, bool fixClassName) {
			// RemoveEmptyEntries drops the empty pieces left by leading or trailing separators.
			var splitPath = relativePath.Split(new[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
			if(fixClassName) {
				splitPath = splitPath.Select(FileGeneratorHelper.FixClassNamePart).ToArray();
			}
			return string.Join(".", splitPath);
		}
		protected override void GenerateDefaultUserCodeFile(TextWriter writer, string @namespace, string className) {
			// {0} is the namespace and {1} the class name; doubled braces are written as literal
			// braces by the composite format.
			writer.Write(@"using System;
using DevExpress.XtraReports.UI;

namespace {0}
{{
    public partial class {1}
    {{
        public {1}()
        {{
            InitializeComponent();
        }}
    }}
}}
", @namespace, className);
		}
	}
	internal class FileGeneratorVB : FileGenerator {
		public FileGeneratorVB(Project project, IServiceProvider serviceProvider, FileGeneratorHelper helper) : base(project, serviceProvider, helper) { }
		protected override string GenerateNamespace(string repxFilePath) {
			// No namespace is generated for Visual Basic, and the template below does not use one.
			return string.Empty;
		}
		protected override string GenerateRepxResourceName(string repxFilePath) {
			var defaultNamespace = ProjectHelper.GetDefaultNamespace(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(Project));
			// Folders are ignored here, so "Reports\R1.repx" in a project with default namespace
			// "App" gives "App.R1.repx".
			var reportName = Path.GetFileName(repxFilePath);
			return CombineTypeNames(defaultNamespace, reportName);
		}
		protected override void GenerateDefaultUserCodeFile(TextWriter writer, string @namespace, string className) {
			// Only {1} appears in this template; the namespace argument is ignored.
			writer.Write(@"Imports System
Imports DevExpress.XtraReports.UI

Public Class {1}
    public Sub New()
        InitializeComponent()
    End Sub
End Class
", @namespace, className);
		}
	}
}
