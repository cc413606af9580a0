/*
 * Gives the JSON data source designer a connection storage service created from the data source's
 * own site, with null as the second argument.
 */
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.XtraReports.Design.NetCore.Wizard.Services;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
	public class CRJsonDataSourceDesigner : VSJsonDataSourceDesigner {
		protected override IJsonConnectionStorageService GetJsonConnectionStorageService() {
			return new VSJsonConnectionStorageService(DataSource.Site, null);
		}
	}
}
