/*
 * Adds the group-and-sort tool window, hosting a GroupSortUserControl through
 * ReportToolWindowItemBase with its own image resource, tool kind and window GUID.
 */
using System;
using System.Windows.Forms;
using DevExpress.Design.VSIntegration;
using DevExpress.XtraReports.Design.GroupSort;

namespace DevExpress.XtraReports.Design {
    public class GroupAndSortToolItem : ReportToolWindowItemBase {
        #region Static members
        /// <summary>
        /// Shared by every GroupAndSortToolItem, so all of them use one panel, control, tool window
        /// and usage count.
        /// </summary>
        static StaticContainer container = new StaticContainer();
        #endregion
        protected override StaticContainer Container { get { return container; } }
        public GroupAndSortToolItem(IServiceProvider serviceProvider, string caption)
            : base(serviceProvider, caption, "Images.XRDesignGroupAndSort", ReportToolItemKindHelper.GroupAndSort, new Guid("EC2C1C6C-CECC-4f7a-869E-9A8F55540944")) { }

        protected override Control CreateControl(IServiceProvider serviceProvider) {
            return new GroupSortUserControl();
        }
        /// <summary>
        /// Replaces the base ISupportLookAndFeel cast with the control's own SetLookAndFeel, which
        /// is given the service provider.
        /// </summary>
        protected override void UpdateLookAndFeel() {
            ((GroupSortUserControl)Control).SetLookAndFeel(serviceProvider);
        }
    }
}
