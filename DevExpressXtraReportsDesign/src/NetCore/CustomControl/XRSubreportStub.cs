/*
 * An XRSubreport subclass that reports as ControlType the type its proxy names, prints as an image
 * brick, and hands brick state and serialization properties to an XRControlStubSpecific made in
 * the constructor. The nested designer extends the subreport designer, runs a
 * ControlStubDesignerHelper after each base step and wraps the base selection rules.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms.Design;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;
using System.ComponentModel.Design;
using System.Collections;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.Design.CodeCompletion;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.UI;
namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    [SerializationContext(typeof(XRControlStubSerializationContext))]
    [Designer(typeof(XRSubreportStub.XRSubreportStubDesigner))]
    class XRSubreportStub : XRSubreport, IXRControlStub, IObjectStub, ISupportGetSerializationProperties {
        public XRSubreportStub() {
            // Specific is get-only and set here, so it exists before any brick or serialization
            // call uses it.
            this.Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType {
            // TypeProxy must be set before this getter runs; while it is null, the read throws
            // NullReferenceException.
            get { return ((IObjectStub)this).TypeProxy.AssemblyQualifiedName; }
        }
        [Browsable(false)]
        public XRControlStubSpecific Specific { get; }
        protected override DevExpress.XtraPrinting.VisualBrick CreateBrick(DevExpress.XtraPrinting.VisualBrick[] childrenBricks) {
            // Child bricks are ignored: the subreport prints as one image brick, with the second
            // argument null.
            return new DevExpress.XtraPrinting.ImageBrick(this, null);
        }
        protected override void PutStateToBrick(DevExpress.XtraPrinting.VisualBrick brick, DevExpress.XtraPrinting.PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            // Specific writes to the brick after the base, so its values take effect last.
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            // The obj argument is unused; the descriptors come from Specific for the given store.
            return Specific.GetSerializationProperties(store);
        }
        class XRSubreportStubDesigner : _XRSubreportDesigner, IXRControlStubDesigner {
            readonly ControlStubDesignerHelper helper;
            public XRSubreportStubDesigner() {
                helper = new ControlStubDesignerHelper(this);
            }
            public override void Initialize(IComponent component) {
                base.Initialize(component);
                helper.OnInitialize();
            }
            protected override void PreFilterProperties(IDictionary properties) {
                base.PreFilterProperties(properties);
                helper.OnPreFilterProperties(properties);
            }
            protected override void OnLoadComplete(EventArgs e) {
                base.OnLoadComplete(e);
                helper.OnLoadComplete();
            }
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                if(disposing) {
                    // The helper is disposed only when disposing is true, after base cleanup.
                    helper.Dispose();
                }
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
}
