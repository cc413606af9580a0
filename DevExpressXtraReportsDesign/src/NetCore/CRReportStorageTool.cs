/*
 * Reads and writes report layouts by URL, where a URL is either a file path or a resource-style
 * name such as those built by CRReportStorageServiceInteractive. GetData reads an existing file
 * directly and otherwise maps the resource name back onto a file under the project directory. Only
 * existing file paths count as valid or writable. Resource lookups go through IFileProxy, which
 * FileProxy implements by combining directory and name and using File.
 */
using System;
using System.IO;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.UI;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore {
    public class CRReportStorageTool : IReportStorageTool {
        readonly string defaultNamespacePrefix;
        readonly string projectPath;
        readonly IFileProxy fileProxy;
        public static CRReportStorageTool CreateFromProject(Project project) {
            return new CRReportStorageTool(
                CRReportStorageServiceInteractive.GetProjectPropertyValue(project, "DefaultNamespace"),
                CRReportStorageServiceInteractive.GetProjectPropertyValue(project, "FullPath"),
                new FileProxy()
            );
        }
        public CRReportStorageTool(string defaultNamespace, string projectPath, IFileProxy fileProxy) {
            defaultNamespacePrefix = defaultNamespace + ".";
            this.projectPath = projectPath;
            this.fileProxy = fileProxy;
        }
        /// <summary>
        /// A resource-style name is not an existing file, so it is neither valid nor writable here,
        /// even though GetData can read it.
        /// </summary>
        public bool CanSetData(string url) {
            return File.Exists(url);
        }
        public byte[] GetData(string url) {
            if(File.Exists(url)) {
                return File.ReadAllBytes(url);
            }
            return GetDataFromProjectResourceFile(url);
        }
        public bool IsValidUrl(string url) {
            return File.Exists(url);
        }
        public void SetData(XtraReport report, string url) {
            report.SaveLayoutToXml(url);
        }
        public void SetData(XtraReport report, Stream stream) {
            report.SaveLayoutToXml(stream);
        }
        byte[] GetDataFromProjectResourceFile(string url) {
            // Only names with the namespace prefix and a .repx suffix are mapped. Any other URL
            // yields null.
            if(!url.StartsWith(defaultNamespacePrefix, StringComparison.Ordinal) || !url.EndsWith(".repx", StringComparison.OrdinalIgnoreCase)) {
                return null;
            }
            string projectItemDirectory = this.projectPath;
            string relativeResourcePath = url.Substring(defaultNamespacePrefix.Length);
            char[] dot = new char[] { '.' };
            // Dots are ambiguous between folder separators and dots in file names. So the whole
            // remainder is first tried as a file name, and then its first segment is peeled off
            // into a subfolder. Example: App.Reports.Sales.repx leaves Reports.Sales.repx. That
            // file is not found, so the lookup moves into the Reports folder and then finds
            // Sales.repx.
            while(!fileProxy.FileExists(projectItemDirectory, relativeResourcePath)) {
                string[] parts = relativeResourcePath.Split(dot, 2);
                // Stop when no dot is left, or when peeling would leave only the bare extension.
                // Either way no file name remains to try.
                if((parts.Length == 1) || string.Equals(parts[1], "repx", StringComparison.OrdinalIgnoreCase)) {
                    return null;
                }
                projectItemDirectory = Path.Combine(projectItemDirectory, parts[0]);
                relativeResourcePath = parts[1];
            }
            return fileProxy.GetContent(projectItemDirectory, relativeResourcePath);
        }
    }
    class FileProxy : IFileProxy {
        public bool FileExists(string directory, string fileName) {
            string fileFullPath = Path.Combine(directory, fileName);
            return File.Exists(fileFullPath);
        }
        public byte[] GetContent(string directory, string fileName) {
            string fileFullPath = Path.Combine(directory, fileName);
            return File.ReadAllBytes(fileFullPath);
        }
    }
}
