/*
 * Wizard page view that lists types. AddItems supplies them, SelectedItem returns the chosen one
 * and SelectedItemChanged signals a new choice, while ServiceProvider and CanSelectAssembly are
 * settable.
 */
using DevExpress.DataAccess.Wizard.Views;
using System;
using System.Collections.Generic;

namespace DevExpress.XtraReports.Design.Wizard {
    interface IInheritedReportPageView : IWizardPageView {
        event EventHandler SelectedItemChanged;
        TypeInfo SelectedItem { get; }
        IServiceProvider ServiceProvider { get; set; }
        bool CanSelectAssembly { get; set; }
        void AddItems(IList<TypeInfo> typeInfos);
    }
}
