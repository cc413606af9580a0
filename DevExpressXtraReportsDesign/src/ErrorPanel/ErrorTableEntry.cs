/*
 * Adapts a report designer diagnostic to a row in the Visual Studio error list. TryGetValue maps
 * each standard table key to data from the wrapped error, to the shared document and project info,
 * or to a fixed value. It reports found as false for unknown keys and for empty optional text.
 * Every entry is reported as a build-compile error, with severity from ToErrorSeverity. A
 * non-empty Description lets the row expand to show details.
 */
namespace DevExpress.XtraReports.Design.ErrorPanel {
    using System;
    using DevExpress.Utils;
    using DevExpress.XtraReports.Diagnostics;
    using DevExpress.XtraReports.ErrorPanel.Native;
    using Microsoft.VisualStudio.Shell.Interop;
    
    internal class ErrorTableEntry : Microsoft.VisualStudio.Shell.TableControl.WpfTableEntryBase, IErrorEntry {
        /// <summary>
        /// Also serves as the entry's Identity.
        /// </summary>
        readonly IErrorData data;
        readonly ErrorTableEntryCommonInfo commonInfo;

        /// <summary>
        /// Line and Column are settable and default to zero until the caller sets them.
        /// </summary>
        public int Line { get; set; }
        public int Column { get; set; }

        public override object Identity => data;

        /// <summary>
        /// Drives the details expander, CanCreateDetailsContent and whether FullText is returned.
        /// </summary>
        bool IsExpandable => !string.IsNullOrEmpty(data.Description);

        public ErrorTableEntry(IErrorData errorData, ErrorTableEntryCommonInfo commonInfo) {
            // Only errorData is checked; commonInfo is read as given whenever a document or
            // project key is requested.
            Guard.ArgumentNotNull(errorData, "errorData");
            this.data = errorData;
            this.commonInfo = commonInfo;
        }

        public override bool CanCreateDetailsContent() { return IsExpandable; }

        public override bool TryGetValue(string keyName, out object content) {
            bool found = true;
            switch(keyName) {
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.Line:
                    content = Line;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.Column:
                    content = Column;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.DetailsExpander:
                    content = IsExpandable;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ErrorCode:
                    content = data.Code;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ErrorCategory:
                    content = ErrorPanelHelper.GetDisplayName(data.ErrorSource);
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.Text:
                    content = data.Message;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ErrorSource:
                    // Every entry reports Build as its source regardless of the error's own
                    // ErrorSource, which only sets the category text.
                    content = Microsoft.VisualStudio.Shell.TableManager.ErrorSource.Build;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ErrorSeverity:
                    content = ToErrorSeverity(data.ErrorType);
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.TaskCategory:
                    content = VSTASKCATEGORY.CAT_BUILDCOMPILE;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.FullText:
                    // FullText is found only when Description is non-empty; otherwise content is
                    // null and the key reports not found.
                    content = IsExpandable ? data.Description: null;
                    found = IsExpandable;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.DocumentName:
                    content = commonInfo.DocumentName;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ProjectGuid:
                    content = commonInfo.ProjectGuid;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ProjectName:
                    content = commonInfo.ProjectName;
                    break;
#pragma warning disable CS0612 // Type or member is obsolete
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.HelpLink:
#pragma warning restore CS0612 // Type or member is obsolete
                    // A null or empty help link is returned as not found.
                    content = data.GetHelpLink();
                    found = !string.IsNullOrEmpty((string)content);
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.HelpKeyword:
                    // The error code doubles as the help keyword.
                    content = data.Code;
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.ErrorCodeToolTip:
                    content = data.GetToolTip();
                    found = !string.IsNullOrEmpty((string)content);
                    break;
                case Microsoft.VisualStudio.Shell.TableManager.StandardTableKeyNames.BuildTool:
                    content = "XtraReport Designer";
                    break;
                // Unknown keys return null and not found.
                default:
                    content = null;
                    found = false;
                    break;
            }
            return found;
        }

        /// <summary>
        /// Maps the three known ErrorType values to Visual Studio error categories; any other value
        /// throws NotSupportedException, which escapes TryGetValue for the severity key.
        /// </summary>
        static __VSERRORCATEGORY ToErrorSeverity(ErrorType errorType) {
            switch (errorType) {
                case ErrorType.Warning: return __VSERRORCATEGORY.EC_WARNING;
                case ErrorType.Error: return __VSERRORCATEGORY.EC_ERROR;
                case ErrorType.Message: return __VSERRORCATEGORY.EC_MESSAGE;
                default: throw new NotSupportedException();
            }
        }
    }

    /// <summary>
    /// Document and project details with read-only properties, so one instance can be passed to
    /// many entries.
    /// </summary>
    class ErrorTableEntryCommonInfo {
        public string DocumentName { get; }
        public Guid ProjectGuid { get; }
        public string ProjectName { get; }
        public ErrorTableEntryCommonInfo(string documentName, Guid projectGuid, string projectName) {
            DocumentName = documentName;
            ProjectGuid = projectGuid;
            ProjectName = projectName;
        }
    }
}
