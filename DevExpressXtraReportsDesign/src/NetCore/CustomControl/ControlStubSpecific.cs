/*
 * Gives stub report controls designer-side properties that come from PropertyDescriptorInfo
 * records rather than from real CLR members. ControlStubDesignerHelper, called by the stub
 * designers, adds or hides these properties during property filtering, caches selection rules
 * until the stub's Specific flags a state update, and listens for component and zoom changes once
 * loading completes. XRControlStubPropertyDescriptor reads and writes values through
 * IXRControlStubPropertyValueStore by each info's Path, so one descriptor works on a stub (through
 * its Specific) or on a nested XRControlStubPropertyValueStore. Nested stores forward to their
 * parent's Specific, so all values of one control end up in one place.
 */
using System;
using System.CodeDom;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Windows.Forms.Design;
using DevExpress.Data.Access;
using DevExpress.Utils;
using DevExpress.Utils.Extensions;
using DevExpress.Utils.Serializing;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
	/// <summary>
	/// Value store for a nested, read-only non-primitive property; it keeps no values itself and
	/// forwards every read and write to the owning control's Specific by path, so nested values
	/// live beside the top-level ones.
	/// </summary>
	class XRControlStubPropertyValueStore : CustomTypeDescriptorBase, IXRControlStubPropertyValueStore, ISupportGetSerializationProperties {
		readonly XRControlStubSpecific specific;
		readonly IEnumerable<PropertyDescriptorInfo> properties;
		/// <summary>
		/// Built on the first GetProperties call and reused afterwards, whatever attributes are
		/// passed.
		/// </summary>
		PropertyDescriptorCollection PropertyCollection;
		public XRControlStubPropertyValueStore(XRControlStubSpecific specific, IEnumerable<PropertyDescriptorInfo> properties) {
			this.specific = specific;
			this.properties = properties;
		}
		/// <summary>
		/// Child store for a deeper nesting level; it shares the same Specific as its parent.
		/// </summary>
		public XRControlStubPropertyValueStore(XRControlStubPropertyValueStore store, IEnumerable<PropertyDescriptorInfo> properties)
			: this(store.specific, properties) {
		}
		public object RestorePropertyValue(string path) { return specific.RestorePropertyValue(path); }
		public void StorePropertyValue(string path, object value) { specific.StorePropertyValue(path, value); }
		public override PropertyDescriptorCollection GetProperties(Attribute[] attributes) {
			// The Select below is lazy and runs only when ToArray materializes it, so the
			// per-property default initialization happens once, on this first call.
			if(PropertyCollection == null) {
				var typeResolutionService = specific.GetService<ITypeResolutionService>();
				var array = properties.Select(info => {
					// Nested properties get no Nullable wrapping, unlike top-level ones in
					// CreateCustomProperty.
					var propertyType = typeResolutionService.GetType(info.TypeName);
					var descriptor = XRControlStubPropertyDescriptor.Create(info, propertyType, typeof(XRControlStubPropertyValueStore));
					// Seeds a default or a child store when the Specific has no value yet at this
					// property's path.
					ControlStubDesignerHelper.InitializeNewPropertyValueIfNeeded(this, info, propertyType);
					return descriptor;
				});
				PropertyCollection = new PropertyDescriptorCollection(array.ToArray());
			}
			return PropertyCollection;
		}
		IXRControlStub IXRControlStubPropertyValueStore.GetComponent() { return specific.GetComponent(); }
		IServiceProvider IXRControlStubPropertyValueStore.GetServiceProvider() { return specific.GetService<IServiceProvider>(); }
		IXRControlStubPropertyValueStore IXRControlStubPropertyValueStore.CreateValueStub(IEnumerable<PropertyDescriptorInfo> innerProperties) {
			return new XRControlStubPropertyValueStore(this, innerProperties);
		}
		PropertyDescriptorCollection ISupportGetSerializationProperties.GetProperties(object obj, IXtraPropertyCollection store) {
			// Serialization sees the same descriptor set as the property grid, wrapped by
			// DataListDescriptor.GetFastProperties.
			return DataListDescriptor.GetFastProperties(this.GetProperties(null));
		}
	}
	class XRControlStubCodeDomSerializer : XRControlCodeDomSerializer {
	}
	/// <summary>
	/// Shared logic for the stub designers, which forward Initialize, PreFilterProperties,
	/// OnLoadComplete, GetSelectionRulesCore and Dispose here; the component's Specific must exist
	/// before Initialize.
	/// </summary>
	class ControlStubDesignerHelper : IDisposable {
		readonly IXRControlStubDesigner designer;
		IComponentChangeService changeService;
		ZoomService zoomService;
		/// <summary>
		/// Null until first computed; GetSelectionRules recomputes it whenever
		/// Specific.ForceUpdateState is set.
		/// </summary>
		SelectionRules? selectionRules;
		IXRControlStub Stub { get { return (IXRControlStub)designer.Component; } }
		XRControl ControlStub { get { return (XRControl)Stub; } }
		XRControlStubSpecific Specific { get { return Stub.Specific; } }
		public ControlStubDesignerHelper(IXRControlStubDesigner designer) {
			this.designer = designer;
		}
		/// <summary>
		/// Adds a descriptor for each described property the base designer did not expose, and
		/// hides each one that exists but is marked not browsable; existing browsable ones stay as
		/// they are. Entries are written under the name from GetStylePropertyName, while the
		/// existence check uses the plain name. Does nothing when Specific has no property info.
		/// </summary>
		public void OnPreFilterProperties(IDictionary properties) {
			if(Specific.PropertiesInfo == null)
				return;
			foreach(var info in Specific.PropertiesInfo) {
				string stylePropertyName = XRComponentDesigner.GetStylePropertyName(info.Name);
				if(properties.Contains(info.Name) && !info.Browsable) {
					properties[stylePropertyName] = CreateHiddenProperty((PropertyDescriptor)properties[stylePropertyName]);
				} else if(!properties.Contains(info.Name)) {
					properties[stylePropertyName] = CreateCustomProperty(info);
				}
			}
		}
		void InitializeServices() {
			// A service found earlier is reused; the handlers attached here are detached in
			// Unsubscribe, which Dispose calls.
			changeService = changeService ?? ((IServiceProvider)Stub.Site).GetService<IComponentChangeService>();
			if(changeService != null)
				changeService.ComponentChanged += OnComponentChanged;
			zoomService = zoomService ?? ((IServiceProvider)Stub.Site).GetService<ZoomService>();
			if(zoomService != null)
				zoomService.ZoomChanged += OnZoomChanged;
		}
		void OnComponentChanged(object sender, ComponentChangedEventArgs e) {
			// A stub that is gone ends the subscriptions so the handler stops running.
			if(ControlStub == null) {
				Unsubscribe();
				return;
			}
			// A change to the stub or any nested control marks the state stale, which makes the
			// next GetSelectionRules call query again.
			var components = new[] { ControlStub }.Concat(ControlStub.AllControls());
			if(components.Any(x => e.Component == x)) {
				Specific.ForceUpdateState = true;
			}
			// Only changes to the stub itself refresh the state at once; nested changes wait for
			// the next query.
			if(e.Component == ControlStub) {
				Specific.UpdateState();
			}
		}
		void OnZoomChanged(object sender, EventArgs e) {
			// A zoom change marks the state stale so cached selection rules are recomputed on the
			// next request.
			Specific.ForceUpdateState = true;
		}
		/// <summary>
		/// Copy of the existing descriptor that is hidden from the grid and excluded from both Xtra
		/// and CodeDOM serialization.
		/// </summary>
		PropertyDescriptor CreateHiddenProperty(PropertyDescriptor oldProperty) {
			Attribute[] attributes = {
							BrowsableAttribute.No,
							new XtraSerializableProperty(XtraSerializationVisibility.Hidden),
							new DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden),
						};
			return TypeDescriptor.CreateProperty(Stub.GetType(), oldProperty, attributes);
		}
		PropertyDescriptor CreateCustomProperty(PropertyDescriptorInfo info) {
			var typeResolutionService = GetService<ITypeResolutionService>();
			// Lookup is case-sensitive and does not throw when the type is not found.
			var propertyType = typeResolutionService.GetType(info.TypeName, false, false);
			if(info.IsNullable) {
				// Nullable properties get Nullable<T>; enums are also wrapped in
				// NullableEnumTypeStub, so a nullable enum E becomes a stub around Nullable<E>.
				propertyType = propertyType.IsEnum ? new NullableEnumTypeStub(typeof(Nullable<>).MakeGenericType(propertyType)) : typeof(Nullable<>).MakeGenericType(propertyType);
			}
			var descriptor = XRControlStubPropertyDescriptor.Create(info, propertyType, Stub.GetType());
			InitializeNewPropertyValueIfNeeded(Specific, info, propertyType);
			return descriptor;
		}
		/// <summary>
		/// Ensures a value exists at info.Path: an existing non-null value is kept; a read-only
		/// non-primitive property gets a child value store built from its inner properties; a
		/// primitive property gets its converted default; a writable non-primitive property is left
		/// null.
		/// </summary>
		internal static void InitializeNewPropertyValueIfNeeded(IXRControlStubPropertyValueStore parentValueStore, PropertyDescriptorInfo info, Type propertyType) {
			bool isPrimitive = CustomControlHelper.IsPrimitiveType(propertyType);
			object value = parentValueStore.RestorePropertyValue(info.Path);
			if(value != null) return;
			if(info.Readonly && !isPrimitive) {
				parentValueStore.StorePropertyValue(info.Path, parentValueStore.CreateValueStub(info.InnerProperties));
				return;
			}
			if(isPrimitive) {
				parentValueStore.StorePropertyValue(info.Path, GetDefaultPropertyValue(info, propertyType));
			}
		}
		internal static object GetDefaultPropertyValue(PropertyDescriptorInfo info, Type propertyType) {
			try {
				object res;
				// Converts the declared default with the invariant culture; if conversion fails,
				// the type's default is used, and if it throws, the raw declared value is
				// returned. For example, a declared default of "10" for an Int32 property yields
				// 10 when the conversion accepts it.
				return ParameterHelper.TryConvertValue(info.DefaultValue, out res, propertyType, CultureInfo.InvariantCulture) ? res : ParameterHelper.GetDefaultValue(propertyType);
			} catch {
				return info.DefaultValue;
			}
		}
		T GetService<T>() where T : class {
			// Returns null when the site lacks the service or it is of another type.
			return designer.Component.Site.GetService(typeof(T)) as T;
		}
		public void Dispose() {
			Unsubscribe();
		}
		void Unsubscribe() {
			if(changeService != null)
				changeService.ComponentChanged -= OnComponentChanged;
			if(zoomService != null)
				zoomService.ZoomChanged -= OnZoomChanged;
		}
		/// <summary>
		/// The caller passes the base designer's rules as a fallback. Results are cached; a new
		/// query runs on the first call or when ForceUpdateState is set.
		/// </summary>
		public SelectionRules GetSelectionRules(Func<SelectionRules> getDefaultRules) {
			if(Specific.ForceUpdateState || selectionRules == null) {
				var externalDesignerToolLauncher = GetService<ExternalDesignerToolLauncher>();
				ICustomControlService externalDesignerToolWrapper = externalDesignerToolLauncher?.ExternalDesignerToolWrapper;
				// Without an external designer tool the base rules are used.
				if(externalDesignerToolWrapper == null) {
					selectionRules = getDefaultRules();
				} else {
					var state = Specific.GetState();
					var result = externalDesignerToolWrapper.GetSelectionRules(state);
					// The tool reports -1 when it has no rules for this state; any other value is
					// cast to SelectionRules flags.
					selectionRules = result == -1? getDefaultRules() : (SelectionRules)result;
				}
			}
			return selectionRules.Value;
		}
		/// <summary>
		/// State is refreshed before services are subscribed, so change events raised during
		/// loading are not handled.
		/// </summary>
		public void OnLoadComplete() {
			Specific.UpdateState();
			InitializeServices();
		}
		public void OnInitialize() {
			Specific.SetInitialState();
		}
	}
	/// <summary>
	/// Descriptor for a described stub property; values go through GetStore to the value store at
	/// Info.Path, with no reflection on the component.
	/// </summary>
	class XRControlStubPropertyDescriptor : PropertyDescriptor {
		public static PropertyDescriptor Create(PropertyDescriptorInfo info, Type type, Type componentType) {
			// Descriptors are cached per PropertyDescriptorInfo in a static dictionary shared by
			// all stubs, so an equal info returns the first descriptor created for it.
			return cache.GetOrAdd(info, x => new XRControlStubPropertyDescriptor(info, type, componentType));
		}
		readonly static Dictionary<PropertyDescriptorInfo, PropertyDescriptor> cache = new Dictionary<PropertyDescriptorInfo, PropertyDescriptor>();
		readonly static object noValue = new object();
		object DefaultValue {
			get {
				var attribute = Attributes[typeof(DefaultValueAttribute)] as DefaultValueAttribute;
				return attribute?.Value;
			}
		}
		public PropertyDescriptorInfo Info { get; }
		public override Type ComponentType { get; }
		public override string DisplayName { get { return Info.DisplayName; } }
		public override string Description { get { return Info.Description; } }
		public override string Category { get { return Info.Category; } }
		public override bool IsBrowsable { get { return Info.Browsable; } }
		public override bool IsReadOnly { get { return Info.Readonly; } }
		public override Type PropertyType { get; }
		/// <summary>
		/// Attributes are computed once here, from info and propertyType.
		/// </summary>
		XRControlStubPropertyDescriptor(PropertyDescriptorInfo info, Type propertyType, Type componentType) : base(info.Name, GetAttributes(info, propertyType)) {
			Info = info;
			PropertyType = propertyType;
			ComponentType = componentType;
		}
		public override bool ShouldSerializeValue(object component) {
			// Read-only properties hold nested value stores; they are serialized only when their
			// visibility is Content, so that their inner values are written.
			if(IsReadOnly) {
				return Attributes.Contains(DesignerSerializationVisibilityAttribute.Content);
			}
			// A writable value is serialized when it differs from the DefaultValueAttribute value
			// computed in GetAttributes.
			return DefaultValue == noValue || !object.Equals(DefaultValue, GetValue(component));
		}
		public override bool CanResetValue(object component) {
			if(IsReadOnly) {
				return false;
			}
			return DefaultValue == noValue || !object.Equals(GetValue(component), DefaultValue);
		}
		public override void ResetValue(object component) {
			// Writes the computed default back through SetValue, which ignores read-only
			// properties.
			SetValue(component, DefaultValue);
		}
		public override void SetValue(object component, object value) {
			if(IsReadOnly) {
				return;
			}
			GetStore(component).StorePropertyValue(Info.Path, value);
		}
		public override object GetValue(object component) {
			return GetStore(component).RestorePropertyValue(Info.Path);
		}
		static IXRControlStubPropertyValueStore GetStore(object component) {
			// Nested descriptors receive a value store; top-level ones receive the stub, whose
			// Specific serves as its store.
			var store = component as IXRControlStubPropertyValueStore;
			if(store != null)
				return store;
			var stub = component as IXRControlStub;
			if(stub == null)
				throw new InvalidOperationException("The 'component' object must implement the IXRControlStub interface.");
			return stub.Specific;
		}
		static Attribute[] GetAttributes(PropertyDescriptorInfo info, Type propertyType) {
			var attributes = new List<Attribute>();
			attributes.Add(new DesignerSerializationVisibilityAttribute(info.SerializationVisibility));
			// Only non-primitive expandable types get the expandable converter, so the grid can
			// open their inner properties.
			if(!CustomControlHelper.IsPrimitiveType(propertyType) && info.Expandable)
				attributes.Add(new TypeConverterAttribute(typeof(XRControlStubExpandableObjectConverter)));
			object defaultValue = ControlStubDesignerHelper.GetDefaultPropertyValue(info, propertyType);
			attributes.Add(new DefaultValueAttribute(defaultValue));
			// Repaint makes the property grid redraw after a change.
			attributes.Add(new RefreshPropertiesAttribute(RefreshProperties.Repaint));
			if(info.XtraSerializableInfo != null) {
				attributes.Add(CreateXtraSerializablePropertyAttrbute(info.XtraSerializableInfo));
			}
			return attributes.ToArray();
		}
		static XtraSerializableProperty CreateXtraSerializablePropertyAttrbute(XtraSerializableInfo info) {
			return new XtraSerializableProperty(info.Visibility, info.UseCreateItem, info.UseFindItem, info.ClearCollection, info.MergeCollection, info.Order, info.Flags);
		}
		public override string ToString() { return string.Format("{0}: {1}", Name, PropertyType); }
	}
}
