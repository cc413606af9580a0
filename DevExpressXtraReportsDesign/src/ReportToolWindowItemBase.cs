/*
 * Base class for report designer tool windows. Each subclass returns its own static
 * StaticContainer, so all of its instances share one panel, hosted control, tool window and usage
 * counter. InitTool creates the panel and control on first use, counts one more user, creates the
 * window if the current one is invalid, registers a menu item and hosts the panel. Dispose removes
 * that user, and the last one tears down the shared UI.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;
using DevExpress.Utils.UI;
using DevExpress.Utils;
using DevExpress.LookAndFeel;
using DevExpress.Data.Utils;
using DevExpress.Design.VSIntegration;
using DevExpress.XtraReports.Design.Tools;
using DevExpress.XtraEditors;
using DevExpress.LookAndFeel.DesignService;
using System.Runtime.CompilerServices;

namespace DevExpress.XtraReports.Design {
    public abstract class ReportToolWindowItemBase : IReportToolItem {
        #region Nested Types
        /// <summary>
        /// Holds the UI that all instances of one subclass share. The tool window starts as a dummy
        /// until InitTool replaces an invalid window.
        /// </summary>
        protected class StaticContainer {
            public System.Windows.Forms.Panel panel;
            public System.Windows.Forms.Control control;
            /// <summary>
            /// Raised on each CreateHostedControl call and lowered on each first Dispose. At zero
            /// or below, the shared UI is released.
            /// </summary>
            public int usageCounter;
            public IVSToolWindow toolWindow = new VSDummyToolWindow();
        }
        #endregion

        protected IServiceProvider serviceProvider;
        protected IVSToolWindowService toolWindowService;
        string caption;
        string resourceName;
        Guid kind;
        Guid toolWindowGuid;
        bool isDisposed;
        #region Abstract
        protected abstract StaticContainer Container { get; }
        System.Windows.Forms.Panel Panel { get { return Container.panel; } set { Container.panel = value; } }
        protected Control Control { get { return Container.control; } private set { Container.control = value; } }
        int UsageCounter { get { return Container.usageCounter; } set { Container.usageCounter = value; } }
        protected abstract Control CreateControl(IServiceProvider serviceProvider);
        #endregion
        #region IReportExplorerToolWindowItem Members
        public Guid Kind { get { return kind; } }
        Guid ToolWindowGuid { get { return toolWindowGuid; } }
        /// <summary>
        /// Adds an extension to the resource name. For example, Images.XRDesignFieldList becomes
        /// Images.XRDesignFieldList.bmp.
        /// </summary>
        string BitmapResourceName { get { return resourceName + ".bmp"; } }
        string SvgResourceName { get { return resourceName + ".svg"; } }
        #endregion
        #region Protected
        /// <summary>
        /// The hosted control is the shared panel. The setter casts to Panel, so any other control
        /// type throws.
        /// </summary>
        protected Control HostedControl { get { return Panel; } set { Panel = (System.Windows.Forms.Panel)value; } }
        /// <summary>
        /// Prefers the tool window service. Without it, an XRToolWindow is built from the bitmap
        /// resource.
        /// </summary>
        protected virtual IVSToolWindow CreateToolWindow(string caption, Guid toolWindowGuid, string bitmapResourceName) {
            if (toolWindowService != null)
                return toolWindowService.Create(serviceProvider, caption, ToolWindowGuid);
            return new XRToolWindow(serviceProvider, caption, toolWindowGuid, bitmapResourceName);
        }
        #endregion

        public ReportToolWindowItemBase(IServiceProvider serviceProvider, string caption, string resourceName, Guid kind, Guid toolWindowGuid) {
            this.caption = caption;
            this.serviceProvider = serviceProvider;
            this.resourceName = resourceName;
            this.toolWindowService = serviceProvider.GetService<IVSToolWindowService>();
            this.kind = kind;
            this.toolWindowGuid = toolWindowGuid;
        }

        /// <summary>
        /// The panel and control are created and counted before the window is created or reused.
        /// After that a menu item is registered, which only happens for VSToolWindowBase windows
        /// when a VSMenuService exists, and finally the panel is placed in the window.
        /// </summary>
        public void InitTool() {
            CreateHostedControl();
            if(ToolWindow != null && !ToolWindow.IsValid)
                ToolWindow = CreateToolWindow(caption, ToolWindowGuid, BitmapResourceName);
            VSMenuService menuService = serviceProvider.GetService<VSMenuService>();
            if(ToolWindow is VSToolWindowBase && menuService != null) {
                ToolWindowMenuItem wMenuItem = new ToolWindowMenuItem(caption, BitmapResourceName, SvgResourceName, ToolWindow as VSToolWindowBase);
                menuService.RegisterMenuItem(wMenuItem);
            }
            ToolWindow.HostControl(HostedControl);
        }

        /// <summary>
        /// Held per instance rather than in the shared container, and created only when the hosted
        /// control implements ISupportController.
        /// </summary>
        private TreeListController controller;
        private TreeListController Controller { 
            get {
                if (controller == null && Control is ISupportController)
                    controller = ((ISupportController)Control).CreateController(serviceProvider);
                return controller;
            }
        }
        #region Private
        /// <summary>
        /// The setter ignores null, so the container keeps its previous window.
        /// </summary>
        private IVSToolWindow ToolWindow { get { return Container.toolWindow; } set {
            if(value != null)
                Container.toolWindow = value;
        } }
        /// <summary>
        /// The panel is built only once per container. The control is reused unless it is null or
        /// disposed. The usage count rises on every call, even when the panel already exists.
        /// </summary>
        void CreateHostedControl() {
            if(Panel == null) {
                Panel = new System.Windows.Forms.Panel();
                if(Control == null  || Control.IsDisposed)
                    Control = CreateControl(serviceProvider);
                Panel.Controls.Add(Control);
                Control.Dock=DockStyle.Fill;
            }
            ++UsageCounter;
            UpdateLookAndFeel();
            UpdateView();
        }
        #endregion
        /// <summary>
        /// Assumes the hosted control implements ISupportLookAndFeel. Subclasses with other
        /// controls override this.
        /// </summary>
        protected virtual void UpdateLookAndFeel() {
            DesignLookAndFeelHelper.SetParentLookAndFeel((ISupportLookAndFeel)Control, serviceProvider);
        }
        /// <summary>
        /// Does nothing when the control has no controller. Otherwise it attaches the controller to
        /// the control's tree list and refreshes it.
        /// </summary>
        public virtual void UpdateView() {
            if (Controller != null) {
                Controller.CaptureTreeList(Control);
                Controller.UpdateTreeList();
            }
        }
        #region IDisposable Members
        /// <summary>
        /// isDisposed makes repeated calls harmless, so each instance lowers the count only once.
        /// For example, two initialized instances give a count of 2: the first Dispose leaves 1,
        /// and the second reaches 0 and disposes the shared UI.
        /// </summary>
        public void Dispose() {
            if(!isDisposed) {
                DisposeLocal();
                if(--UsageCounter <= 0)
                    DisposeGlobal();
                isDisposed = true;
                GC.SuppressFinalize(this);
            }
        }
        /// <summary>
        /// Releases only this instance's controller. The shared control stays alive for other
        /// instances.
        /// </summary>
        protected virtual void DisposeLocal() {
            if(controller != null)
                controller.Dispose();
        }
        /// <summary>
        /// Disposes the shared control and sets it to null, so the next CreateHostedControl builds
        /// a new one. It then closes the window if a panel still exists.
        /// </summary>
        protected virtual void DisposeGlobal() {
            if(Control != null) {
                Control.Dispose();
                Control = null;
            }
            if(Panel != null) {
                Close();
            }
        }
        #endregion
        #region IReportExplorerToolWindowItem Members
        public void Hide() {
            ToolWindow.Hide(serviceProvider);
        }
        /// <summary>
        /// Clears the panel's children before disposing it, because disposing a WinForms panel also
        /// disposes its child controls. This lets a direct Close keep the control for reuse.
        /// </summary>
        public virtual void Close() {
            ToolWindow.CloseFrame(serviceProvider);
            if(HostedControl != null) {
                HostedControl.Controls.Clear();
                HostedControl.PerformLayout();
                HostedControl.Dispose();
                HostedControl = null;
            }
        }
        public void ShowNoActivate() {
            ToolWindow.ShowNoActivate(serviceProvider);
        }
        /// <summary>
        /// Only VSToolWindowBase windows can be shown persistently. For other windows this does
        /// nothing.
        /// </summary>
        public void ShowActivate() {
            if(ToolWindow is VSToolWindowBase)
                ((VSToolWindowBase)ToolWindow).ShowPersistently();
        }
        /// <summary>
        /// Clears the active controller's tree list before disabling, so a disabled panel shows no
        /// stale items.
        /// </summary>
        public void Disable() {
            if (Control is ISupportController)
                (Control as ISupportController).ActiveController?.ClearTreeList();
            if (Panel != null)
                Panel.Enabled = false;
            if (Control != null)
                Control.Enabled = false;
        }
        /// <summary>
        /// Only re-enables the panel and control. The tree content cleared in Disable is not
        /// refilled here.
        /// </summary>
        public void Enable() {
            if (Panel != null)
                Panel.Enabled = true;
            if (Control != null)
                Control.Enabled = true;
        }
        #endregion
    }
}
