/*
 * Declares a customization service whose two methods receive wizard customization tools typed to
 * an XtraReportModel subtype. The file also declares a delegate that hands an IntegrityContainer
 * to subscribers.
 */
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.XtraReports.Wizards;
using DevExpress.Utils.IoC;

namespace DevExpress.XtraReports.Design.Wizard {
    public interface IWizardCustomizationService<T> : DevExpress.XtraReports.Wizards.IWizardCustomizationService where T : XtraReportModel {
        void CustomizeDataSourceWizard(IWizardCustomization<T> tool);
        void CustomizeReportWizard(IWizardCustomization<T> tool);
    }
    public delegate void IntegrityContainerDelegate(object sender, IntegrityContainer container);
}
