/*
 * Handles a double-click on a subreport control by looking up its ReportSourceTypeName property
 * descriptor and, when that yields a value, opening the designer for that report source type
 * through the designer host.
 */
using System.ComponentModel;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Design.MouseTargets;
using DevExpress.XtraReports.UI;
using System;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
    class CRCustomSubreportMouseTarget :
        SubreportMouseTarget {
        public CRCustomSubreportMouseTarget(XRControl xrControl, IServiceProvider servProvider)
            : base(xrControl, servProvider) {
        }
        public override void HandleDoubleClick(object sender, BandMouseEventArgs e) {
            if (XRControl == null)
                return;
            PropertyDescriptor reportSourceTypeNameProperty =
            Accessor.GetPropertyDescriptor(XRControl, "ReportSourceTypeName");
            // A missing descriptor or a null value makes the double-click do nothing; a non-null
            // value is cast to string.
            object name = reportSourceTypeNameProperty == null ? null : reportSourceTypeNameProperty.GetValue(XRControl);
            if (name != null) {
                CRSubreportDesignerHelper.ShowReportSourceDesigner((string)name, Host);
            }
        }
    }
}
