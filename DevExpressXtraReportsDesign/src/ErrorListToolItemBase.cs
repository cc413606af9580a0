/*
 * Mirrors the report designer's error container into the Visual Studio Error List. The abstract
 * base picks a concrete variant from the host's major version, subscribes to the container's
 * DataChanged event in its constructor and unsubscribes in Dispose. It lazily builds the
 * ErrorListProvider, hierarchy item and design window, and it counts the report-creator errors so
 * that such entries get their own line numbers. Through IToolItem it shows the list only when the
 * list has tasks. ErrorListToolItemBeforeVS2015 uses a nested ErrorDataSync to turn each error
 * into an XRErrorTask, whose Help, Navigate and Removed events lead back into the tool item.
 */
using System;
using System.Diagnostics;
using DevExpress.Data.Utils;
using DevExpress.Design.UI;
using DevExpress.Utils.Design;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.XtraReports.Design.ErrorList;
using DevExpress.XtraReports.Diagnostics;
using DevExpress.XtraReports.ErrorPanel.Native;
using DevExpress.XtraReports.Native;

using EnvDTE;

using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.TextManager.Interop;
using System.ComponentModel.Design;
using System.Collections;
using DevExpress.XtraReports.Design.ErrorPanel;
using EnvDTE80;

namespace DevExpress.XtraReports.Design {
    /// <summary>
    /// Keeps state that several members share: lazily created Visual Studio objects and a running
    /// count of report-creator errors. Subclasses must implement OnErrorDataChanged to push
    /// container changes into the list.
    /// </summary>
    public abstract class ErrorListToolItemBase : IToolItem {
        #region Fields
        /// <summary>
        /// Supplies every service lookup, including DTE, IErrorContainer and IDesignerHost.
        /// </summary>
        IServiceProvider serviceProvider;
        /// <summary>
        /// Created on first use of the ErrorListProvider property. Dispose disposes it and sets it
        /// back to null.
        /// </summary>
        ErrorListProvider errorListProvider;
        /// <summary>
        /// Holds the container subscribed to in the constructor.
        /// </summary>
        IErrorContainer errorContainer;
        /// <summary>
        /// The cached designer window, used to activate the report before navigating to an error.
        /// </summary>
        EnvDTE.Window designWindow;
        /// <summary>
        /// The cached project hierarchy, assigned to each task so the Error List can relate the
        /// entry to its project.
        /// </summary>
        IVsHierarchy hierarchyItem;
        /// <summary>
        /// Counts ReportCreator errors that are currently tracked. Removals never take it below
        /// zero, and OnErrorCleared resets it.
        /// </summary>
        int reportCreationErrorCount;
        #endregion
        #region Static
        /// <summary>
        /// Major version 14 or higher yields ErrorListToolItem. Any lower version, for example 12,
        /// yields ErrorListToolItemBeforeVS2015.
        /// </summary>
        public static IToolItem Create(IServiceProvider serviceProvider) {
            if(VSVersions.GetVersion(serviceProvider).Major >= 14)
                return new ErrorListToolItem(serviceProvider);
            return new ErrorListToolItemBeforeVS2015(serviceProvider);
        }
        #endregion
        #region Properties
        /// <summary>
        /// Returns the running count, so the line given to a report-creator entry depends on how
        /// many such errors were counted before SetLineAndColumn ran for it.
        /// </summary>
        int ReportCreationErrorLine {
            get { return reportCreationErrorCount; }
        }
        /// <summary>
        /// The base counts the provider's tasks. It is virtual so variants that keep entries
        /// elsewhere can report their own count.
        /// </summary>
        protected virtual int ErrorCount { get { return ErrorListProvider.Tasks.Count; } }
        /// <summary>
        /// ShowActivate, ShowNoActivate and UpdateView check this before showing the list.
        /// </summary>
        bool HasErrors { get { return ErrorCount > 0; } }
        /// <summary>
        /// If GetHierarchyItem returns null, nothing is cached and the lookup is tried again on the
        /// next read.
        /// </summary>
        protected IVsHierarchy HierarchyItem {
            get {
                if(hierarchyItem == null)
                    hierarchyItem = GetHierarchyItem();
                return hierarchyItem;
            }
        }
        /// <summary>
        /// Stays null, and is retried on the next read, when no ProjectItem service is available or
        /// it has no design window.
        /// </summary>
        protected EnvDTE.Window DesignWindow {
            get {
                if(designWindow == null)
                    designWindow = GetService<ProjectItem>()?.GetDesignWindow();
                return designWindow;
            }
        }
        /// <summary>
        /// Wraps the DTE, used as an OLE service provider, in a Shell ServiceProvider to build the
        /// provider. It stays null when the DTE service is missing, which is why callers check for
        /// null.
        /// </summary>
        protected ErrorListProvider ErrorListProvider {
            get {
                if(errorListProvider == null) {
                    Microsoft.VisualStudio.OLE.Interop.IServiceProvider dte = GetService<DTE>() as Microsoft.VisualStudio.OLE.Interop.IServiceProvider;
                    if(dte != null) {
                        ServiceProvider s = new ServiceProvider(dte);
                        errorListProvider = new ErrorListProvider(s);
                    }
                }
                return errorListProvider;
            }
        }
        /// <summary>
        /// True only when the Error List window can be found and is visible. A failed lookup counts
        /// as not visible.
        /// </summary>
        bool Visible {
            get {
                var item = GetErrorListWindow();
                return item != null && item.Visible;
            }
        }
        #endregion
        #region ctor
        /// <summary>
        /// The container is read once here. Without a later Dispose, the DataChanged handler keeps
        /// this object reachable from the container.
        /// </summary>
        public ErrorListToolItemBase(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
            this.errorContainer = GetService<IErrorContainer>();
            if(errorContainer != null)
                errorContainer.DataChanged += OnErrorDataChanged;
        }
        #endregion
        #region Protected
        /// <summary>
        /// Invoked for every change the error container raises. Implementations turn it into Error
        /// List updates.
        /// </summary>
        protected abstract void OnErrorDataChanged(object sender, ErrorCollectionChangedEventArgs e);
        /// <summary>
        /// If another designer is active, this report's design window is activated first so the
        /// navigator acts on this report.
        /// </summary>
        protected void NavigateTo(IErrorData data) {
            if(!IsDesignerActive())
                DesignWindow?.Activate();
            new ErrorNavigator(serviceProvider).Navigate(data);
        }
        protected T GetService<T>() {
            return serviceProvider.GetService<T>();
        }
        /// <summary>
        /// Only errors whose source is ReportCreator change the count. Other sources are ignored.
        /// </summary>
        protected void OnErrorAdded(IErrorData item) {
            if(item.ErrorSource == ErrorSource.ReportCreator)
                reportCreationErrorCount++;
        }
        /// <summary>
        /// Math.Max keeps the count at zero or above when removals outnumber additions.
        /// </summary>
        protected void OnErrorRemoved(IErrorData item) {
            if(item.ErrorSource == ErrorSource.ReportCreator)
                reportCreationErrorCount = Math.Max(0, reportCreationErrorCount - 1);
        }
        /// <summary>
        /// Clearing the whole collection resets the count in one step.
        /// </summary>
        protected void OnErrorCleared() {
            reportCreationErrorCount = 0;
        }
        /// <summary>
        /// Script errors take their script line and column. Report-creator errors take the running
        /// count as their line. Any other error keeps the entry's default position.
        /// </summary>
        protected void SetLineAndColumn(IErrorEntry entry, IErrorData item) {
            if(item.Data is IScriptData) {
                entry.Line = ((IScriptData)item.Data).Line;
                entry.Column = ((IScriptData)item.Data).Column;
            }
            else if(item.ErrorSource == ErrorSource.ReportCreator) {
                entry.Line = ReportCreationErrorLine;
            }
        }
        #endregion
        #region Private
        /// <summary>
        /// Returns null when no containing project is found. Otherwise it converts the DTE project
        /// to its interop hierarchy.
        /// </summary>
        IVsHierarchy GetHierarchyItem() {
            EnvDTE.Project project = ReportProjectHelper.GetContainingProject(serviceProvider);
            if(project == null)
                return null;
            IProject interopProject = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project);
            return DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetHierarchy(interopProject).As<IVsHierarchy>();
        }
        /// <summary>
        /// Uses the service provider itself when it is a designer host, otherwise the host it
        /// provides, and compares that with the active designer. When both are null the comparison
        /// yields true.
        /// </summary>
        bool IsDesignerActive() {
            var service = serviceProvider as IDesignerHost ?? serviceProvider.GetService<IDesignerHost>();
            var activeHost = serviceProvider.GetService<IDesignerEventService>()?.ActiveDesigner;
            return service == activeHost;
        }
        /// <summary>
        /// Looks up the window through DTE2 by a fixed window GUID. Any exception from the lookup,
        /// such as the window not being found, gives null.
        /// </summary>
        EnvDTE.Window GetErrorListWindow() {
            var dte = GetService<DTE>() as DTE2;
            try {
                return dte?.Windows.Item("{D78612C7-9962-4B83-95D9-268046DAD23A}");
            }
            catch { return null; }
        }
        #endregion
        #region IToolItem Members
        Guid IToolItem.Kind {
            get { return ReportToolItemKindHelper.ErrorList; }
        }
        void IToolItem.Close() { }
        void IToolItem.Hide() { }
        void IToolItem.InitTool() { }
        /// <summary>
        /// Shows the list and brings it to front, but only when the provider exists and has tasks.
        /// An empty list is not shown.
        /// </summary>
        void IToolItem.ShowActivate() {
            if(ErrorListProvider != null && HasErrors) {
                ErrorListProvider.Show();
                ErrorListProvider.BringToFront();
            }
        }
        /// <summary>
        /// Same checks as ShowActivate, but it skips an already visible list and does not bring it
        /// to front.
        /// </summary>
        void IToolItem.ShowNoActivate() {
            if(!Visible && ErrorListProvider != null && HasErrors)
                ErrorListProvider.Show();
        }
        /// <summary>
        /// Unlike ShowNoActivate, this does not first check ErrorListProvider for null.
        /// </summary>
        void IToolItem.UpdateView() {
            if(!Visible && HasErrors)
                ErrorListProvider.Show();
        }
        #endregion
        #region IDisposable Members
        void IDisposable.Dispose() { Dispose(); }
        /// <summary>
        /// Unsubscribes from the container now offered by the service provider, then disposes the
        /// provider. Setting the field to null lets a later read of ErrorListProvider build a new
        /// one.
        /// </summary>
        protected virtual void Dispose() {
            IErrorContainer errorContainer = GetService<IErrorContainer>();
            if(errorContainer != null)
                errorContainer.DataChanged -= OnErrorDataChanged;
            if(errorListProvider != null) {
                errorListProvider.Dispose();
                errorListProvider = null;
            }
        }
        #endregion
    }

    /// <summary>
    /// Stores each error as an XRErrorTask in the ErrorListProvider's own task list. ErrorCount and
    /// HasErrors therefore reflect these tasks directly.
    /// </summary>
    public sealed class ErrorListToolItemBeforeVS2015 : ErrorListToolItemBase {
        #region Nested Types
        /// <summary>
        /// Adapts the generic ErrorDataSync to the provider's task list: it creates tasks through
        /// the tool item and wraps each batch of changes in SuspendRefresh/ResumeRefresh.
        /// </summary>
        class ErrorTaskSync : ErrorDataSync<XRErrorTask>, IDisposable {
            ErrorListToolItemBeforeVS2015 toolItem;
            public ErrorTaskSync(IList list, ISyncInvoke syncInvoke, ErrorListToolItemBeforeVS2015 toolItem) :
                base(list, syncInvoke, new RecurrentInvoker(1000, syncInvoke)) {
                this.toolItem = toolItem;
            }

            protected override XRErrorTask CreateItem(IErrorData error) {
                XRErrorTask result = toolItem.CreateErrorTask(error);
                toolItem.OnErrorAdded(error);
                return result;
            }
            /// <summary>
            /// Lets the sync match an existing task back to the error it represents.
            /// </summary>
            protected override IErrorData GetError(XRErrorTask item) {
                return item.ErrorData;
            }
            /// <summary>
            /// Pauses Error List refreshing for the duration of a batch. EndUpdate resumes it.
            /// </summary>
            protected override void BeginUpdate(System.Collections.Specialized.NotifyCollectionChangedAction action) {
                toolItem.ErrorListProvider.SuspendRefresh();
            }
            protected override void EndUpdate(System.Collections.Specialized.NotifyCollectionChangedAction action) {
                toolItem.ErrorListProvider.ResumeRefresh();
            }
        }
        #endregion
        #region fields
        ErrorTaskSync sync;
        #endregion
        #region IToolItem Members
        /// <summary>
        /// Prefers the design window document's full path, then the root component's site name, and
        /// finally an empty string, so the result is never null.
        /// </summary>
        private string GetDocumentPath() {
            var path = DesignWindow?.Document?.FullName;
            path = path ?? GetService<IDesignerHost>()?.RootComponent?.Site?.Name ?? "";
            return path;
        }
        #endregion
        #region ctor
        /// <summary>
        /// The base constructor has already run, so ErrorListProvider is read here. Building the
        /// sync needs the DTE service to be available so that the provider exists.
        /// </summary>
        public ErrorListToolItemBeforeVS2015(IServiceProvider serviceProvider) : base(serviceProvider) {
            sync = new ErrorTaskSync(this.ErrorListProvider.Tasks, new SyncInvoke(), this);
        }
        #endregion
        #region methods
        /// <summary>
        /// Every container change goes through the sync, which adds or removes tasks to match.
        /// </summary>
        protected override void OnErrorDataChanged(object sender, ErrorCollectionChangedEventArgs e) {
            sync.BeginSync(e);
        }
        /// <summary>
        /// Detaches all three handlers that CreateErrorTask attached, then lowers the
        /// report-creator count for the removed error.
        /// </summary>
        void OnTaskRemoved(object sender, EventArgs e) {
            XRErrorTask task = (XRErrorTask)sender;
            task.Navigate -= OnTaskNavigate;
            task.Removed -= OnTaskRemoved;
            task.Help -= OnTaskHelp;
            OnErrorRemoved(task.ErrorData);
        }
        /// <summary>
        /// Does nothing when the task has no error data or the help link is null or empty.
        /// Otherwise it opens the link in a normally styled window.
        /// </summary>
        void OnTaskHelp(object sender, EventArgs e) {
            IErrorData item = (sender as XRErrorTask)?.ErrorData;
            string s = item?.GetHelpLink();
            if(string.IsNullOrEmpty(s))
                return;
            SafeProcess.Start(s, null, x => x.WindowStyle = ProcessWindowStyle.Normal);
        }
        /// <summary>
        /// Ignores senders that are not XRErrorTask or that carry no error data.
        /// </summary>
        void OnTaskNavigate(object sender, EventArgs e) {
            IErrorData item = (sender as XRErrorTask)?.ErrorData;
            if(item == null)
                return;
            NavigateTo(item);
        }
        /// <summary>
        /// Data that is not an Exception is wrapped in a new exception built from the message, and
        /// Text is set to the same message. Every task is deletable and falls under the
        /// build/compile category.
        /// </summary>
        private XRErrorTask CreateErrorTask(IErrorData item) {
            XRErrorTask task;
            if(!(item.Data is Exception))
                task = new XRErrorTask(item, new Exception(item.Message)) { Text = item.Message };
            else
                task = new XRErrorTask(item, (Exception)item.Data);
            task.Document = GetDocumentPath();
            task.Category = TaskCategory.BuildCompile;
            task.ErrorCategory = ToErrorCategory(item.ErrorType);
            task.CanDelete = true;
            task.HierarchyItem = HierarchyItem;
            SetLineAndColumn(task, item);
            task.Help += OnTaskHelp;
            task.Navigate += OnTaskNavigate;
            task.Removed += OnTaskRemoved;
            return task;
        }
        /// <summary>
        /// Information maps to Message and Warning maps to Warning. Every other type, including
        /// Error, maps to Error.
        /// </summary>
        static TaskErrorCategory ToErrorCategory(ErrorType errorType) {
            switch (errorType) {
                case ErrorType.Information:
                    return TaskErrorCategory.Message;
                case ErrorType.Warning:
                    return TaskErrorCategory.Warning;
                default:
                    return TaskErrorCategory.Error;
            }
        }
        /// <summary>
        /// The finally block resumes refreshing even if clearing throws, so the Error List is not
        /// left suspended.
        /// </summary>
        private void ClearErrors() {
            try {
                ErrorListProvider.SuspendRefresh();
                ErrorListProvider.Tasks.Clear();
            }
            finally {
                ErrorListProvider.ResumeRefresh();
            }
        }
        #endregion
        #region Dispose
        /// <summary>
        /// The sync is stopped before the tasks are cleared. base.Dispose must come last because it
        /// disposes the provider and sets it to null, and ClearErrors still uses that provider.
        /// </summary>
        protected override void Dispose() {
            sync?.Dispose();
            sync = null;

            ClearErrors();
            base.Dispose();
        }
        #endregion
    }
        
    /// <summary>
    /// An ErrorTask that also carries the IErrorData it came from. Navigation, help and removal
    /// handlers use that data.
    /// </summary>
    public class XRErrorTask : ErrorTask, IErrorEntry {
        public IErrorData ErrorData { get; private set; }

        /// <summary>
        /// Keeps the error data without the exception-based ErrorTask constructor.
        /// </summary>
        public XRErrorTask(IErrorData data) {
            this.ErrorData = data;
        }
        public XRErrorTask(IErrorData data, Exception exception) : base(exception) {
            this.ErrorData = data;
        }
        #region IErrorEntry Members

        /// <summary>
        /// Forwards IErrorEntry positions to ErrorTask's own Line and Column, so SetLineAndColumn
        /// sets what the Error List shows.
        /// </summary>
        int IErrorEntry.Line {
            get { return base.Line; }
            set { base.Line = value; }
        }
        int IErrorEntry.Column {
            get { return base.Column; }
            set { base.Column = value; }
        }
        #endregion
    }


    /// <summary>
    /// A stand-alone AddIn object. Every member throws NotSupportedException except ProgID, which
    /// returns a fixed string. Instance is one shared object.
    /// </summary>
    public class FakeAddIn : EnvDTE.AddIn {
        public static readonly EnvDTE.AddIn Instance = new FakeAddIn();
        EnvDTE.AddIns EnvDTE.AddIn.Collection => throw new NotSupportedException();
        bool EnvDTE.AddIn.Connected {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }
        EnvDTE.DTE EnvDTE.AddIn.DTE => throw new NotSupportedException();
        string EnvDTE.AddIn.Description {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }
        string EnvDTE.AddIn.Guid => throw new NotSupportedException();
        string EnvDTE.AddIn.Name => throw new NotSupportedException();
        object EnvDTE.AddIn.Object {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }
        string EnvDTE.AddIn.ProgID => "FakeProgId";
        void EnvDTE.AddIn.Remove() {
            throw new NotSupportedException();
        }
        string EnvDTE.AddIn.SatelliteDllPath => throw new NotSupportedException();
    }
}
