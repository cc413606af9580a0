using System;
using System.Diagnostics;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.XtraReports.Wizards;

namespace DevExpress.XtraReports.Design.Wizard {
    static class WizardCustomizationServiceExtensions {
        public static void CustomizeReportWizardSafely<T>(this IWizardCustomizationService<T> service, IWizardCustomization<T> customization) where T : XtraReportModel {
            try {
                service.CustomizeReportWizard(customization);
            } catch(Exception e) {
                Trace.TraceError("CustomizeReportWizard: {0}", e);
            }
        }
    }
}
