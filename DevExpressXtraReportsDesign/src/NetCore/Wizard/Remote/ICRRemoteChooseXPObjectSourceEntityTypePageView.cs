/*
 * Page view contract for choosing an entity type: Initialize receives the candidate types, and
 * EntityInfo gets or sets the choice.
 */
using DevExpress.Entity.ProjectModel;
using System.Collections.Generic;

namespace DevExpress.XtraReports.Design.NetCore.Wizard.Remote {
interface ICRRemoteChooseXPObjectSourceEntityTypePageView {
    void Initialize(IEnumerable<IDXTypeInfo> entityTypes);
    IDXTypeInfo EntityInfo { get; set; }
}
}
