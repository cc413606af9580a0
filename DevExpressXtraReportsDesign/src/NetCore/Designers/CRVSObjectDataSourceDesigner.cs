/*
 * Makes the object data source designer get its solution types from a CRSolutionTypesProvider,
 * built around the IDesignerHost returned by this designer's GetService, which may be null.
 */
using DevExpress.Entity.ProjectModel;
using DevExpress.DataAccess.UI.Design;
using DevExpress.XtraReports.Design.NetCore.Services;

namespace DevExpress.XtraReports.Design.NetCore.Designers
{
    public class CRVSObjectDataSourceDesigner : XRObjectDataSourceDesigner
    {
        protected override ISolutionTypesProvider CreateSolutionTypesProvider()
        {
            return new CRSolutionTypesProvider((System.ComponentModel.Design.IDesignerHost)GetService(typeof(System.ComponentModel.Design.IDesignerHost)));
        }
    }
}
