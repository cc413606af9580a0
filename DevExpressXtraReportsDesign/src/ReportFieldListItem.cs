/*
 * Adds the field list tool window. Its FieldListUserControl is the only hosted control among these
 * items that receives the service provider when it is created.
 */
using System;
using System.Windows.Forms;
using DevExpress.Design.VSIntegration;

namespace DevExpress.XtraReports.Design {
    public class ReportFieldListItem : ReportToolWindowItemBase {
        #region Static members
        /// <summary>
        /// Shared by all ReportFieldListItem instances, so the field list control is built once per
        /// container.
        /// </summary>
        static StaticContainer container = new StaticContainer();
        #endregion
        protected override StaticContainer Container { get { return container; } }
        public ReportFieldListItem(IServiceProvider serviceProvider, string caption) : 
            base(serviceProvider, caption, "Images.XRDesignFieldList", ReportToolItemKindHelper.FieldList, new Guid("5E929736-0E81-4d52-A78E-546A1649FACA")) { } 
        
        protected override Control CreateControl(IServiceProvider serviceProvider) {
            return new FieldListUserControl(serviceProvider);
        }
    }
}
