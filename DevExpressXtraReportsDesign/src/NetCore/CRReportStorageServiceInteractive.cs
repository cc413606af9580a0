/*
 * Lists the embedded .repx reports of a Visual Studio project as resource-style names for a report
 * URL picker. The project's items are walked recursively, filtered by their Extension and ItemType
 * properties, and the report being edited is left out. Each remaining full path becomes the
 * default namespace followed by the path relative to the project, with backslashes turned into
 * dots. GetNewUrl and SetNewData return null, so no new URL or save target is offered.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.UI;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore {
    class CRReportStorageServiceInteractive : IReportStorageToolInteractive {
        readonly Project project;
        readonly string fullEditableRepxPath;
        public CRReportStorageServiceInteractive(Project project, string fullEditableRepxPath) {
            this.project = project;
            this.fullEditableRepxPath = fullEditableRepxPath;
        }
        public string GetNewUrl() {
            return null;
        }
        /// <summary>
        /// A property read that fails with TargetInvocationException gives null, so a missing or
        /// unreadable property drops the item in the filters below instead of throwing.
        /// </summary>
        static string GetProjectItemPropertyValue(ProjectItem projectItem, string name) {
            try {
                return projectItem.Properties.Item(name).Value as string;
            } catch (System.Reflection.TargetInvocationException) {
                return null;
            }
        }
        internal static string GetProjectPropertyValue(Project project, string name) {
            try {
                return project.Properties.Item(name).Value as string;
            } catch (System.Reflection.TargetInvocationException) {
                return null;
            }
        }
        public string[] GetStandardUrls(ITypeDescriptorContext context) {
            string projectPath = GetProjectPropertyValue(project, "FullPath");
            // The trailing backslash makes the Substring in GetReportUrl cut just past the
            // separator, so the relative path has no leading dot.
            if(!projectPath.EndsWith("\\")) {
                projectPath += "\\";
            }
            string defaultNamespace = GetProjectPropertyValue(project, "DefaultNamespace");
            string[] result = RecursiveEnumerateFilesProjectItems(project.ProjectItems)
                .Where(x => string.Equals(GetProjectItemPropertyValue(x, "Extension"), ".repx", StringComparison.OrdinalIgnoreCase))
                .Where(x => string.Equals(GetProjectItemPropertyValue(x, "ItemType"), "EmbeddedResource", StringComparison.Ordinal))
                .Select(x => GetProjectItemPropertyValue(x, "FullPath"))
                .Where(x => x != null && x != this.fullEditableRepxPath)
                .Select(x => GetReportUrl(x, projectPath.Length, defaultNamespace))
                .ToArray();
            return result;
        }
        static string GetReportUrl(string projectItemFullPath, int projectPathLength, string defaultNamespace) {
            // Example: project path C:\App\, item C:\App\Reports\Sales.repx, namespace App gives
            // Reports\Sales.repx, then Reports.Sales.repx, then App.Reports.Sales.repx.
            string relativeProjectItemPath = projectItemFullPath.Substring(projectPathLength).Replace('\\', '.');
            string resourcePath = defaultNamespace + "." + relativeProjectItemPath;
            return resourcePath;
        }
        /// <summary>
        /// Depth-first walk. An item whose Kind matches the GUID below has its nested items yielded
        /// first, and is then yielded itself like any other item.
        /// </summary>
        static IEnumerable<ProjectItem> RecursiveEnumerateFilesProjectItems(ProjectItems projectItems) {
            foreach(ProjectItem projectItem in projectItems) {
                if(string.Equals(projectItem.Kind, "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}", StringComparison.OrdinalIgnoreCase)) {
                    foreach(ProjectItem item in RecursiveEnumerateFilesProjectItems(projectItem.ProjectItems)) yield return item;
                }
                yield return projectItem;
            }
        }
        public bool GetStandardUrlsSupported(ITypeDescriptorContext context) {
            return true;
        }
        public string SetNewData(XtraReport report, string defaultUrl) {
            return null;
        }
    }
}
