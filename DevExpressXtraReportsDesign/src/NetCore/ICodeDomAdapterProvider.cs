/*
 * Exposes the CodeDom document-data adapter for user code.
 */
using Microsoft.VisualStudio.Shell.Design.Serialization.CodeDom;

namespace DevExpress.XtraReports.Design.NetCore {
    interface ICodeDomAdapterProvider {
        CodeDomDocDataAdapter UserCodeAdapter { get; }
    }
}
