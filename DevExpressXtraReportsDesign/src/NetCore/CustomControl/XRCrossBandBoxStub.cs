/*
 * Stands in for an XRCrossBandBox in the designer and reports the assembly-qualified name held by
 * its TypeProxy as its ControlType. Property values and state live in the XRControlStubSpecific
 * made in the constructor; the control prints as an ImageBrick that Specific fills from that
 * state, and Xtra serialization takes its property set from Specific. The nested designer hands
 * its lifecycle to ControlStubDesignerHelper: initial state on Initialize, described properties
 * during PreFilterProperties, state refresh and event subscriptions on load, cached selection
 * rules, and unsubscription on Dispose.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DevExpress.Data.Access;
using DevExpress.Utils.Extensions;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
	[SerializationContextAttribute(typeof(XRControlStubSerializationContext))]
	[Designer(typeof(XRCrossBandBoxStubDesigner))]
	class XRCrossBandBoxStub : XRCrossBandBox, IXRControlStub {
		public XRCrossBandBoxStub() {
			// Created here so the designer helper can reach Specific as soon as Initialize runs.
			Specific = new XRControlStubSpecific(this);
		}
		StubTypeProxy IObjectStub.TypeProxy { get; set; }
		/// <summary>
		/// TypeProxy has to be assigned before this is read, or the call throws.
		/// </summary>
		public override string ControlType { get { return ((IObjectStub)this).TypeProxy.AssemblyQualifiedName; } }
		[Browsable(false)]
		public XRControlStubSpecific Specific { get; }
		protected override VisualBrick CreateBrick(VisualBrick[] childrenBricks) {
			// The brick carries no image of its own; PutStateToBrick adds the stub's state after
			// the base class has filled in the common values.
			return new ImageBrick(this, null);
		}
		protected override void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) {
			base.PutStateToBrick(brick, ps);
			Specific.PutStateToBrick(brick);
		}
		PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
			return Specific.GetSerializationProperties(store);
		}
		class XRCrossBandBoxStubDesigner : _XRCrossBandBoxDesigner, IXRControlStubDesigner {
			readonly ControlStubDesignerHelper helper;
			public XRCrossBandBoxStubDesigner() {
				helper = new ControlStubDesignerHelper(this);
			}
			public override void Initialize(IComponent component) {
				base.Initialize(component);
				// Runs after base initialization, once designer.Component is set.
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
			protected override SelectionRules GetSelectionRulesCore() {
				// The base rules are passed as the fallback for when no external tool answers.
				return helper.GetSelectionRules(() => base.GetSelectionRulesCore());
			}
		}
	}
}
