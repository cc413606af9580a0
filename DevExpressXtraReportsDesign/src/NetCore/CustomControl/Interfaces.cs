/*
 * Declares a designer contract that exposes its component, and a store that saves and restores
 * property values by path. CreateValueStub returns another store of the same type, built from a
 * set of inner property descriptors.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.Proxies;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {

    interface IXRControlStubDesigner {
        IComponent Component { get; }
    }

    interface IXRControlStubPropertyValueStore {
        object RestorePropertyValue(string path);
        void StorePropertyValue(string path, object value);
        IXRControlStubPropertyValueStore CreateValueStub(IEnumerable<PropertyDescriptorInfo> innerProperties);
        IServiceProvider GetServiceProvider();
        IXRControlStub GetComponent();
    }
}
