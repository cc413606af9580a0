/*
 * Default toolbox extension that adds no extra items and allows no item for any project item.
 */
using System.Drawing.Design;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore {
	public abstract class CRToolboxManagerExtensionBase {
		public virtual ToolboxItem[] GetExtraItems() {
			return new ToolboxItem[0];
		}
		public virtual bool IsAllowed(ToolboxItem toolbox, ProjectItem projectItem) {
			return false;
		}
	}
}
