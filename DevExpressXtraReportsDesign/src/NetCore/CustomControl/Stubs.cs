/*
 * Nine report controls are defined here, each derived from a built-in XtraReports control and
 * implementing IXRControlStub, so the designer can work with a control whose own type is known
 * only through a StubTypeProxy. Each control creates an XRControlStubSpecific in its constructor
 * and passes its stub-specific work to it: writing extra state to the printed brick and supplying
 * the serialization property set. ControlType returns the proxy's assembly-qualified name instead
 * of the stub class name, so the proxy must be assigned through IObjectStub before anything reads
 * ControlType. Each control has a nested designer that keeps the matching built-in designer's
 * behaviour and forwards lifecycle, property filtering and selection rules to a
 * ControlStubDesignerHelper, always after the base call.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    /// <summary>
    /// SerializationContext sends serialization of this control through
    /// XRControlStubSerializationContext, and Designer binds the nested XRCharacterCombStubDesigner
    /// instead of the designer inherited from XRCharacterComb.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRCharacterCombStubDesigner)) ]
    class XRCharacterCombStub : XRCharacterComb, IXRControlStub {
        /// <summary>
        /// Specific has only a getter, so the constructor is the only place it can be assigned. It
        /// receives this so the helper object can read the owning control.
        /// </summary>
        public XRCharacterCombStub() {
            Specific = new XRControlStubSpecific(this);
        }
        /// <summary>
        /// This is an explicit interface implementation, so it is reachable only through an
        /// IObjectStub cast. As an auto-property it starts as null until the code that creates the
        /// stub assigns it.
        /// </summary>
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        /// <summary>
        /// Reads the proxy without a null check, so calling this before TypeProxy is set throws
        /// NullReferenceException. Whoever builds the stub must assign the proxy before the control
        /// is saved or its type is queried.
        /// </summary>
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        /// <summary>
        /// Hidden from the property grid, so the helper object never appears as an editable
        /// property of the control.
        /// </summary>
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// childrenBricks is ignored and no character-comb brick is built. The control always
        /// renders as an ImageBrick bound to itself, whatever the proxied control would draw.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        /// <summary>
        /// The base state is written first, so anything Specific writes afterwards to the same
        /// brick takes precedence over the value set by the base.
        /// </summary>
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        /// <summary>
        /// The obj argument is ignored. The property set comes entirely from Specific based on
        /// store, not from the properties XRCharacterComb declares.
        /// </summary>
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Inherits _XRCharacterCombDesigner so the usual comb design-time behaviour remains, and
        /// adds IXRControlStubDesigner so stub-aware code can recognise it.
        /// </summary>
        class XRCharacterCombStubDesigner : _XRCharacterCombDesigner, IXRControlStubDesigner {
            /// <summary>
            /// There is one helper per designer instance, created with this in the constructor and
            /// released in Dispose.
            /// </summary>
            private readonly ControlStubDesignerHelper helper;
            public XRCharacterCombStubDesigner() {
                helper = new ControlStubDesignerHelper(this);
            }
            /// <summary>
            /// base.Initialize runs first so the designer is attached to its component before the
            /// helper's initialization reads it.
            /// </summary>
            public override void Initialize(IComponent component) {
                base.Initialize(component);
                helper.OnInitialize();
            }
            /// <summary>
            /// The helper receives the dictionary after the base has filtered it, so it can add,
            /// remove or replace the entries the base produced.
            /// </summary>
            protected override void PreFilterProperties(IDictionary properties) {
                base.PreFilterProperties(properties);
                helper.OnPreFilterProperties(properties);
            }
            /// <summary>
            /// The helper's load-complete step runs only after the base has finished its own load
            /// handling.
            /// </summary>
            protected override void OnLoadComplete(EventArgs e) {
                base.OnLoadComplete(e);
                helper.OnLoadComplete();
            }
            /// <summary>
            /// The helper is released only on an explicit Dispose. On the finalizer path (disposing
            /// false) it is left untouched, and it is released after the base designer.
            /// </summary>
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                if(disposing) {
                    helper.Dispose();
                }
            }
            /// <summary>
            /// The base computation is passed as a lambda, so the helper decides whether and when
            /// to call it. Because the lambda is written inside this class, the base call binds to
            /// _XRCharacterCombDesigner's rules.
            /// </summary>
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// This has the same structure as the character-comb stub, built on XRCheckBox with a designer
    /// derived from _XRCheckBoxDesigner.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRCheckBoxStubDesigner)) ]
    class XRCheckBoxStub : XRCheckBox, IXRControlStub {
        public XRCheckBoxStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        /// <summary>
        /// The same rule applies here: TypeProxy must be set first or this throws
        /// NullReferenceException.
        /// </summary>
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// A check box also prints as an ImageBrick here, not with its own check-box brick.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Only the base type differs from the other nested designers. Every override calls the
        /// base first and then the helper.
        /// </summary>
        class XRCheckBoxStubDesigner : _XRCheckBoxDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRCheckBoxStubDesigner() {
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
            /// <summary>
            /// The disposal order matches the other stubs: the base first, then the helper, and
            /// only when disposing is true.
            /// </summary>
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                if(disposing) {
                    helper.Dispose();
                }
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRRichText. Serialization still goes through XRControlStubSerializationContext, and
    /// the nested XRRichTextStubDesigner is bound here.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRRichTextStubDesigner)) ]
    class XRRichTextStub : XRRichText, IXRControlStub {
        public XRRichTextStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// No rich-text content is laid out into the brick. The control renders as an ImageBrick
        /// like every other stub in this namespace.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        /// <summary>
        /// Rich-text properties are not serialized from the base here; only what Specific returns
        /// for store is used.
        /// </summary>
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Derives from _XRRichTextDesigner so the rich-text design-time behaviour is kept, with
        /// the stub helper layered on top.
        /// </summary>
        class XRRichTextStubDesigner : _XRRichTextDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRRichTextStubDesigner() {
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
                    helper.Dispose();
                }
            }
            /// <summary>
            /// The selection rules come from the helper, which is handed the _XRRichTextDesigner
            /// computation to use as it chooses.
            /// </summary>
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// The picture-box stub pairs XRPictureBox with a designer derived from _XRPictureBoxDesigner.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRPictureBoxStubDesigner)) ]
    class XRPictureBoxStub : XRPictureBox, IXRControlStub {
        public XRPictureBoxStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// An ImageBrick is also what a picture box would use, but here it is created directly and
        /// children are ignored.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        /// <summary>
        /// Specific writes after the base picture-box state, so any shared brick fields end up with
        /// Specific's values.
        /// </summary>
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        class XRPictureBoxStubDesigner : _XRPictureBoxDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRPictureBoxStubDesigner() {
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
            /// <summary>
            /// disposing false skips the helper, which matches every other nested designer.
            /// </summary>
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                if(disposing) {
                    helper.Dispose();
                }
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRPanel, a container control. Its children's bricks are still passed in but are
    /// ignored by CreateBrick.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRPanelStubDesigner)) ]
    class XRPanelStub : XRPanel, IXRControlStub {
        public XRPanelStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// Contained controls do not become nested bricks here; the panel renders as a single
        /// ImageBrick.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Derives from _XRPanelDesigner, so the panel's container design-time behaviour comes from
        /// the base, with the helper applied afterwards.
        /// </summary>
        class XRPanelStubDesigner : _XRPanelDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRPanelStubDesigner() {
                helper = new ControlStubDesignerHelper(this);
            }
            public override void Initialize(IComponent component) {
                base.Initialize(component);
                helper.OnInitialize();
            }
            /// <summary>
            /// The helper filters the panel's properties after the base has filtered them.
            /// </summary>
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
                    helper.Dispose();
                }
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRTable, with the nested XRTableStubDesigner bound through the Designer attribute.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRTableStubDesigner)) ]
    class XRTableStub : XRTable, IXRControlStub {
        public XRTableStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// Row and cell bricks passed in childrenBricks are discarded, and the whole table prints
        /// as one ImageBrick.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Derives from _XRTableDesigner. Lifecycle calls are forwarded to the helper in the same
        /// base-then-helper order as the other designers.
        /// </summary>
        class XRTableStubDesigner : _XRTableDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRTableStubDesigner() {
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
                    helper.Dispose();
                }
            }
            /// <summary>
            /// The base table selection rules are passed in unevaluated, and the helper decides the
            /// final result.
            /// </summary>
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRLine, with a designer derived from _XRLineDesigner.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRLineStubDesigner)) ]
    class XRLineStub : XRLine, IXRControlStub {
        public XRLineStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// The line renders as an ImageBrick instead of its own line drawing.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Helper creation, initialization and filtering follow the same pattern as the other
        /// designers. Only the _XRLineDesigner base differs.
        /// </summary>
        class XRLineStubDesigner : _XRLineDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRLineStubDesigner() {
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
                    helper.Dispose();
                }
            }
            /// <summary>
            /// The selection rules returned for a line come from the helper, which may use or
            /// replace the base line rules.
            /// </summary>
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRShape, with the nested XRShapeStubDesigner.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRShapeStubDesigner)) ]
    class XRShapeStub : XRShape, IXRControlStub {
        public XRShapeStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// Shape geometry is not drawn into the brick; the result is always an ImageBrick bound to
        /// the control.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Derives from _XRShapeDesigner, so shape design-time behaviour is kept beneath the
        /// helper.
        /// </summary>
        class XRShapeStubDesigner : _XRShapeDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRShapeStubDesigner() {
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
            /// <summary>
            /// The helper is disposed after the shape designer, and only on the explicit disposal
            /// path.
            /// </summary>
            protected override void Dispose(bool disposing) {
                base.Dispose(disposing);
                if(disposing) {
                    helper.Dispose();
                }
            }
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
    /// <summary>
    /// Built on XRBarCode, the last of the nine controls, with the same serialization context and a
    /// designer derived from _XRBarCodeDesigner.
    /// </summary>
    [ SerializationContext(typeof(XRControlStubSerializationContext)) ]
    [ Designer(typeof(XRBarCodeStubDesigner)) ]
    class XRBarCodeStub : XRBarCode, IXRControlStub {
        public XRBarCodeStub() {
            Specific = new XRControlStubSpecific(this);
        }
        StubTypeProxy IObjectStub.TypeProxy { get; set; }
        /// <summary>
        /// As with the other stubs, the reported type is the proxy's assembly-qualified name, so a
        /// missing proxy throws NullReferenceException here.
        /// </summary>
        public override string ControlType => ((IObjectStub)this).TypeProxy.AssemblyQualifiedName;
        [Browsable(false)]
        public XRControlStubSpecific Specific { get;  }
        /// <summary>
        /// No bar code pattern is generated; the control renders as an ImageBrick.
        /// </summary>
        protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
            return new ImageBrick(this);
        }
        protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
            base.PutStateToBrick(brick, ps);
            Specific.PutStateToBrick(brick);
        }
        /// <summary>
        /// The serialization properties come from Specific for the given store, and the obj
        /// argument is unused.
        /// </summary>
        PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
            return Specific.GetSerializationProperties(store);
        }
        /// <summary>
        /// Derives from _XRBarCodeDesigner and forwards each lifecycle hook to the helper after the
        /// base call.
        /// </summary>
        class XRBarCodeStubDesigner : _XRBarCodeDesigner, IXRControlStubDesigner {
            private readonly ControlStubDesignerHelper helper;
            public XRBarCodeStubDesigner() {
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
                    helper.Dispose();
                }
            }
            /// <summary>
            /// As in every nested designer, the base rule computation is wrapped in a lambda so the
            /// helper controls when it runs.
            /// </summary>
            protected override SelectionRules GetSelectionRulesCore() {
                return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
            }
        }
    }
}
