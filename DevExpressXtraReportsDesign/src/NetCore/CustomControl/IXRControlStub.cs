/*
 * Combines the object-stub, serialization-property and component contracts into one type, and adds
 * stub-specific data through Specific.
 */
using System.ComponentModel;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Serialization;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    interface IXRControlStub : IObjectStub, ISupportGetSerializationProperties, IComponent {
        XRControlStubSpecific Specific { get; }
    }
}
