/*
 * Adds a file to a Visual Studio project and nests it under a parent item. AddFileToProject checks
 * membership via the shell open-document service, adds the file through the parent's EnvDTE items
 * when absent, then sets DependentUpon through the hierarchy. That hierarchy falls back to the
 * service provider's IVsHierarchy when none is passed.
 */
using DevExpress.XtraPrinting;
using System;
using System.IO;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;
using DevExpress.XtraPrinting.Native;

namespace DevExpress.XtraReports.Design.NetCore.Helpers {
	internal class CRProjectHelper {
		IVsHierarchy hierarchy;
		IServiceProvider serviceProvider;
		public CRProjectHelper(IServiceProvider serviceProvider, IVsHierarchy hierarchy) {
			this.serviceProvider = serviceProvider;
			this.hierarchy = hierarchy ?? serviceProvider?.GetService(typeof(IVsHierarchy)) as IVsHierarchy;
		}
		/// <summary>
		/// Returns 1 on any failure, 0 when DependentUpon is already set, otherwise the
		/// SetItemAttribute result, or null if the hierarchy lacks build property storage.
		/// </summary>
		public int? AddFileToProject(string path, EnvDTE.ProjectItem parentItem) {
			if(parentItem == null)
				return 1;
			uint fileId;
			if(!IsFileInProject(path, out fileId)) {
				AddFileToProject(parentItem, path);
				// Checks again after adding, since the add swallows errors and the new item id is
				// needed below.
				if(!IsFileInProject(path, out fileId))
					return 1;
			}
			string parenFileName = GetProjectItemFullPath(parentItem);
			if(string.IsNullOrWhiteSpace(parenFileName)) {
				return 1;
			}
			string dependentParenFileName = string.Empty;
			var buildStorage = hierarchy as IVsBuildPropertyStorage;
			if(buildStorage != null) {
				buildStorage.GetItemAttribute(fileId, "DependentUpon", out dependentParenFileName);
			}
			if(string.IsNullOrEmpty(dependentParenFileName)) {
				// Uses the bare file name, so C:\Proj\Report1.cs becomes Report1.cs.
				string baseName = Path.GetFileName(parenFileName);
				return buildStorage?.SetItemAttribute(fileId, "DependentUpon", baseName);
			}
			return 0;
		}
		static void AddFileToProject(EnvDTE.ProjectItem parentItem, string file) {
			try {
				parentItem.ProjectItems?.AddFromFile(file);
			}
			catch(Exception ex) {
				Tracer.TraceError("DXperience.Reporting", ex);
			}
		}
		bool IsFileInProject(string fileName, out uint fileId) {
			IVsUIShellOpenDocument oDoc = serviceProvider.GetService<IVsUIShellOpenDocument>();
			if(oDoc != null) {
				int result = oDoc.IsDocumentInAProject(fileName, out _, out fileId, out _, out _);
				return result == VSConstants.S_OK && fileId != VSConstants.VSITEMID_NIL;
			} else {
				fileId = VSConstants.VSITEMID_NIL;
				return false;
			}
		}
		public static string GetProjectItemFullPath(EnvDTE.ProjectItem item) {
			try {
				return item?.Document?.FullName ?? (string)(GetPropertyValue(item, "FullPath"));
			}
			catch {
				return null;
			}
		}
		static object GetPropertyValue(EnvDTE.ProjectItem item, string propertyName) {
			try {
				// EnvDTE property collections are 1-based; names match case-insensitively, and any
				// failure yields null.
				for(int i = 1; i <= item.Properties.Count; i++)
					if(string.Equals(item.Properties.Item(i).Name, propertyName, StringComparison.InvariantCultureIgnoreCase))
						return item.Properties.Item(i).Value;
				return null;
			}
			catch {
				return null;
			}
		}
	}
}
