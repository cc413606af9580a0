/*
 * Object data source serializer whose SaveDataSource override is empty, so it writes nothing of
 * the data source into the given XML element; all other behaviour comes from
 * ObjectDataSourceSerializerBase.
 */
using DevExpress.DataAccess.Native.ObjectBinding;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.XtraReports.Native;
using System.Xml.Linq;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRObjectDataSourceSerializer : ObjectDataSourceSerializerBase {
        public CRObjectDataSourceSerializer() {
        }
        protected override void SaveDataSource(ObjectDataSource data, XElement rootEl, IExtensionsProvider extensionsProvider) {
        }
    }
}
