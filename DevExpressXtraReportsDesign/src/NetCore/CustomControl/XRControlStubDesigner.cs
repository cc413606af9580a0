/*
 * Defines two designer stubs, one based on XRControl and one on XRLabel, that stand in for report
 * controls. Each creates an XRControlStubSpecific in its constructor. It reports ControlType as
 * the assembly-qualified name of its TypeProxy, renders as an ImageBrick, and hands brick state
 * and serialization properties to the Specific object. Each nested designer calls its base first,
 * then forwards Initialize, property filtering, load completion, disposal and selection rules to a
 * ControlStubDesignerHelper.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms.Design;
using DevExpress.Utils;
using DevExpress.Utils.Extensions;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    /// <summary>
    /// The serialization context and the designer are both attached here, so saving and design-time
    /// behaviour come from those types rather than from XRControl's defaults.
    /// </summary>
    [SerializationContext(typeof(DevExpress.XtraReports.Design.VSCore.CustomControl.XRControlStubSerializationContext))]
    [Designer(typeof(XRControlStub.XRControlStubDesigner))]
    class XRControlStub : XRControl, IXRControlStub, DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub, ISupportGetSerializationProperties {

        public XRControlStub() {
            // Specific is read-only and set only here, so PutStateToBrick and GetProperties can
            // rely on it being present.
            Specific = new XRControlStubSpecific(this);
        }

        #region IXRControlStub implementation
        /// <summary>
        /// Assigned from outside; ControlType dereferences it, so it must be set before ControlType
        /// is read.
        /// </summary>
        DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.StubTypeProxy DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub.TypeProxy { get; set; }
        public override string ControlType { get { return ((DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub)this).TypeProxy.AssemblyQualifiedName; } }
        [Browsable(false)]
        public XRControlStubSpecific Specific { get; }
        #endregion

        #region PutStateToBrick
        /// <summary>
        /// The children bricks are ignored; the stub draws as one ImageBrick owned by this control.
        /// </summary>
        protected override XtraPrinting.VisualBrick CreateBrick(XtraPrinting.VisualBrick[] childrenBricks) {
            return new XtraPrinting.ImageBrick(this, null);
        }
        protected override void PutStateToBrick(XtraPrinting.VisualBrick brick, XtraPrinting.PrintingSystemBase ps) {
            // The base runs first to fill the brick's common state, and Specific then adds its
            // own.
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        #endregion
        #region ISupportGetSerializationProperties implementation
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            // The whole property list comes from Specific and the store; obj is not consulted.
            return Specific.GetSerializationProperties(store);
        }
        #endregion

        class XRControlStubDesigner : _XRControlDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;

            public XRControlStubDesigner() {
                helper = new ControlStubDesignerHelper(this);
            }
            public override void Initialize(IComponent component) {
                base.Initialize(component);
                // Runs after base.Initialize so the component is already attached when the helper
                // starts.
                helper.OnInitialize();
            }
            protected override void PreFilterProperties(IDictionary properties) {
                base.PreFilterProperties(properties);
                // The helper sees the dictionary after the base designer has already filtered it.
                helper.OnPreFilterProperties(properties);
            }
            protected override void OnLoadComplete(EventArgs e) {
                base.OnLoadComplete(e);
                helper.OnLoadComplete();
            }
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                // The base releases first; the helper is disposed only on explicit disposal, not
                // on a finalizer path.
                if (disposing) helper.Dispose();
            }
            protected override SelectionRules GetSelectionRulesCore() {
                // The base rules are passed as a callback, so the helper computes them only if it
                // needs them.
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Has the same members as XRControlStub but inherits XRLabel, which gives it label behaviour
    /// and the label designer base.
    /// </summary>
    [SerializationContext(typeof(DevExpress.XtraReports.Design.VSCore.CustomControl.XRControlStubSerializationContext))]
    [Designer(typeof(XRLabelStub.XRLabelStubDesigner))]
    class XRLabelStub : XRLabel, IXRControlStub, DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub, ISupportGetSerializationProperties {

        public XRLabelStub() {
            Specific = new XRControlStubSpecific(this);
        }

        #region IXRControlStub implementation
        DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.StubTypeProxy DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub.TypeProxy { get; set; }
        public override string ControlType { get { return ((DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery.IObjectStub)this).TypeProxy.AssemblyQualifiedName; } }
        [Browsable(false)]
        public XRControlStubSpecific Specific { get; }
        #endregion

        #region PutStateToBrick
        protected override XtraPrinting.VisualBrick CreateBrick(XtraPrinting.VisualBrick[] childrenBricks) {
            return new XtraPrinting.ImageBrick(this, null);
        }
        protected override void PutStateToBrick(XtraPrinting.VisualBrick brick, XtraPrinting.PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        #endregion
        #region ISupportGetSerializationProperties implementation
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        #endregion

        /// <summary>
        /// Forwards to the helper in the same order as XRControlStubDesigner, but on top of
        /// _XRLabelDesigner.
        /// </summary>
        class XRLabelStubDesigner : _XRLabelDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;

            public XRLabelStubDesigner() {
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
                if (disposing) helper.Dispose();
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
}
