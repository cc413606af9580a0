/*
 * Serves as the deserialization root when restoring the state of a single control. Items of the
 * Controls collection resolve to the wrapped control. Items of ObjectStorage become empty
 * ObjectStorageInfo objects, unless they carry an ObjectType, which throws. PerformAsLoad ignores
 * its action. Localization is not serialized and no extensions are reported.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using DevExpress.Utils;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    class UpdateStateRootXmlObject : IRootXmlObject, IExtensionsProvider, IXtraSupportDeserializeCollectionItem {
        private readonly XRControl control;
        public UpdateStateRootXmlObject(XRControl control) { this.control = control; }
        void IRootXmlObject.PerformAsLoad(Action0 action) {
        }

        bool IRootXmlObject.ShouldSerializeLocalization { get { return false; } }
        /// <summary>
        /// With DeserializeCollectionItemBeforeCallSetIndex, CreateCollectionItem runs for an item
        /// before SetIndexCollectionItem.
        /// </summary>
        [XtraSerializableProperty(XtraSerializationVisibility.Collection, true, false, false, 0, XtraSerializationFlags.DeserializeCollectionItemBeforeCallSetIndex)]
        public IList<IComponent> Controls { get; }

        Collection<IObject> IRootXmlObject.ObjectStorage { get; }

        IDictionary<string, string> IExtensionsProvider.Extensions { get { return null; } }

        public void SetIndexCollectionItem(string propertyName, XtraSetItemIndexEventArgs e) {
            // Setting an index is rejected only for ObjectStorage; other collections are accepted
            // silently.
            if(propertyName == "ObjectStorage")
                throw new NotSupportedException();
        }

        public object CreateCollectionItem(string propertyName, XtraItemEventArgs e) {
            if(propertyName == "ObjectStorage") {
                string objectType;
                // Only untyped storage entries can be rebuilt here; an entry naming its type
                // aborts the load.
                if(e.Item.TryGetChildPropertyValue("ObjectType", out objectType))
                    throw new NotSupportedException();
                return new ObjectStorageInfo();
            }
            // Every Controls item maps to the same instance, so all their serialized properties
            // are written onto the wrapped control.
            if(propertyName == "Controls") return control;
            return null;
        }
    }
}
