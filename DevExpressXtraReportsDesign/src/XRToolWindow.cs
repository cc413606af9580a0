/*
 * Defines the tool window type used for report tool windows. It takes resources through ResFinder
 * and uses a fixed registry key for window visibility.
 */
using System;
using DevExpress.Design.VSIntegration;
using DevExpress.LookAndFeel;

namespace DevExpress.XtraReports.Design {
    public class XRToolWindow : VSToolWindowBase {
        Type resFinderType;
        protected override Type ResFinderType { get { return resFinderType; } }
        protected override string RegistryKey { get { return registryKey; } }

        /// <summary>
        /// Every XRToolWindow returns this same constant through RegistryKey.
        /// </summary>
        const string registryKey = @"Software\DorreNex\XtraReports\ToolWindowsVisibility";
        /// <summary>
        /// The resource finder type is set after the base constructor has run. ResFinderType
        /// returns null until this line assigns it.
        /// </summary>
        public XRToolWindow(IServiceProvider servProvider, string caption, Guid toolWindowGuid, string bitmapResourceName) : base(servProvider, caption, toolWindowGuid, bitmapResourceName) {
            resFinderType = typeof(ResFinder);
        }
    }
}
