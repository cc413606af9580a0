/*
 * Describes a type by its full name, split into a short name and a namespace, with optional
 * assembly details that Clone carries over.
 */
namespace DevExpress.XtraReports.Design.Wizard {
	public class TypeInfo {
		public TypeInfo(string fullName) {
			FullName = fullName;
			// The name is split at the last dot. For example, "A.B.Report1" gives Name "Report1"
			// and NameSpace "A.B"; a name without dots stays whole with an empty NameSpace.
			int nsLength = fullName.LastIndexOf(".");
			Name = nsLength >= 0 ? fullName.Substring(nsLength + 1) : fullName;
			NameSpace = nsLength >= 0 ? fullName.Substring(0, nsLength) : string.Empty;
		}
		public string FullName { get; private set; }
		public string Name { get; private set; }
		public string NameSpace { get; private set; }
		public string AssemblyName { get; set; }
		public string AssemblyLocation { get; set; }
		public System.Reflection.Assembly Assembly { get; set; }
		public TypeInfo Clone() {
			return new TypeInfo(FullName) { AssemblyName = AssemblyName, AssemblyLocation = AssemblyLocation, Assembly = Assembly };
		}
	}
}
