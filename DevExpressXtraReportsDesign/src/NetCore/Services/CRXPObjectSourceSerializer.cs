/*
 * Serializes an XPObjectSource as its base class does, except the entity-type saving step is
 * overridden with an empty body that writes nothing.
 */
using System.Xml.Linq;
using DevExpress.Xpo;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRXPObjectSourceSerializer : XPObjectSourceSerializer {
        public CRXPObjectSourceSerializer(XPObjectSource source) 
            : base(source) {
        }

        protected override void SaveEntityType(XElement rootEl) {
        }
    }
}
