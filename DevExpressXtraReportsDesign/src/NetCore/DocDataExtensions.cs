/*
 * Extension helpers that read a running document's name, move text in and out of a designer
 * DocData buffer, or save that buffer as a copy. Each helper returns early with an empty string,
 * no action or S_FALSE when its target or service is null.
 */
using System;
using System.ComponentModel.Design.Serialization;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Design.Serialization;
using Microsoft.VisualStudio.Shell.Interop;
using Task = System.Threading.Tasks.Task;

namespace DevExpress.XtraReports.Design.NetCore {
	static class DocDataExtensions {
		public static string GetDocumentName(this IVsRunningDocumentTable vsRunningDocumentTable, uint docCookie) {
			if(vsRunningDocumentTable == null) {
				return "";
			}
			uint num; string documentName; IVsHierarchy hierarchyItem; IntPtr pUnkDocData;
			// The three unused uint outputs all go into one variable; only the document name is
			// kept.
			vsRunningDocumentTable.GetDocumentInfo(docCookie, out num, out num, out num, out documentName, out hierarchyItem, out num, out pUnkDocData);
			// The doc data comes back as a COM pointer, so it is released here to avoid leaking a
			// reference.
			if(pUnkDocData != IntPtr.Zero) {
				Marshal.Release(pUnkDocData);
			}
			return documentName;
		}
		public static void WriteToBuffer(this DocData docData, Action<TextWriter> callback) {
			if(docData == null) {
				return;
			}
			DocDataTextWriter writer = new DocDataTextWriter(docData);
			try {
				callback(writer);
			} finally {
				writer.Flush();
			}
		}
		public static string ReadFromBuffer(this DocData docData) {
			if(docData == null) {
				return "";
			}
			DocDataTextReader reader = new DocDataTextReader(docData);
			return reader.ReadToEnd();
		}
		public static int SaveToFile(this DocData docData, IServiceProvider serviceProvider) {
			IVsUIShell service = serviceProvider?.GetService(typeof(IVsUIShell)) as IVsUIShell;
			if(service == null || docData == null) {
				return VSConstants.S_FALSE;
			}
			string text; int pfCanceled;
			return service.SaveDocDataToFile(VSSAVEFLAGS.VSSAVE_SaveCopyAs, docData.Data, docData.Name, out text, out pfCanceled);
		}
	}
}
