/*
 * Takes a repx path and a project kind and derives from them the script language, the paths of the
 * generated user and designer files, and a class name usable as an identifier.
 * Path.ChangeExtension replaces only the last extension, so "R1.repx" becomes "R1" plus the
 * language extension, or "R1.Designer" plus that extension.
 */
using DevExpress.XtraReports.Native;
using EnvDTE;
using System.IO;
namespace DevExpress.XtraReports.Design.NetCore {
	internal class FileGeneratorHelper {
		public string RepxPath {
			get;
			private set;
		}
		public string UserCodePath {
			get { return Path.ChangeExtension(RepxPath, Language.GetFileExtension()); }
		}
		public string DesignerCodePath {
			get { return Path.ChangeExtension(RepxPath, ".Designer" + Language.GetFileExtension()); }
		}
		public string ReportClassName {
			get { return FixClassNamePart(Path.GetFileNameWithoutExtension(RepxPath)); }
		}
		public ScriptLanguage Language {
			get;
			private set;
		}
		/// <summary>
		/// A null project passes an empty kind to GetLanguage.
		/// </summary>
		public FileGeneratorHelper(Project project, string path) : this(project != null ? project.Kind : "", path) {
		}
		public FileGeneratorHelper(string projectKind, string repxFilePath) {
			Language = ProjectTypeGuids.GetLanguage(projectKind);
			RepxPath = repxFilePath;
		}
		public static string FixClassNamePart(string part) {
			// Prefixes "_" when the first character is not a letter or underscore, then replaces
			// spaces only: "1 Report" becomes "_1_Report".
			string result = char.IsLetter(part, 0) || part[0] == '_' ? part : "_" + part;
			result = result.Replace(' ', '_');
			return result;
		}
	}
}
