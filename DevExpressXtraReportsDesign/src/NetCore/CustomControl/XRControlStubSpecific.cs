/*
 * Holds the property values and visual state of a designer stub that stands in for a custom report
 * control. During report loading, values are only recorded in a path-keyed dictionary. Later
 * changes are wrapped in component change notifications and sent to an external custom-control
 * service, which returns an updated state that is deserialized back into the stub. The same
 * service renders the stub's image from its serialized state, and that image is cached until
 * ForceUpdateState is set. Every service, including the external one, is reached through the
 * stub's Site.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using DevExpress.Data.Access;
using DevExpress.DataAccess.Native;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Drawing;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.CustomControl;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Serialization;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UserDesigner.Native;
using DevExpress.Utils.DPI;
using XRControl = DevExpress.XtraReports.UI.XRControl;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    class XRControlStubSpecific : IXRControlStubPropertyValueStore {
        /// <summary>
        /// Keyed by property path, where nested values use dot-separated paths.
        /// </summary>
        readonly Dictionary<string, object> storedValues = new Dictionary<string, object>();
        readonly IXRControlStub stub;
        PropertyDescriptorCollection xtraSerializableProperties;
        /// <summary>
        /// Held while a state round-trip runs, so property stores caused by deserializing the
        /// returned state do not start another round-trip.
        /// </summary>
        Locker updateStateLocker = new Locker();
        /// <summary>
        /// When set, the next GetImageSource call renders a fresh image and then clears the flag.
        /// </summary>
        public bool ForceUpdateState { get; set; }
        ImageSource ImageSource { get; set; }
        
        XRControl Control { 
            get { return stub as XRControl;  } 
        }
        public IEnumerable<PropertyDescriptorInfo> PropertiesInfo { 
            get { return ((XRControlTypeProxy)stub.TypeProxy).Properties; } 
        }
        byte[] InitialState { 
            get { return ((XRControlTypeProxy)stub.TypeProxy).InitialState; } 
        }
        ICustomControlService ControlService {
            get {
                return GetService<ExternalDesignerToolLauncher>()?.ExternalDesignerToolWrapper;
            }
        }
        DevExpress.XtraReports.Design.Tool.Services.ILog Log {
            get {
                return GetService<DevExpress.XtraReports.Design.Tool.Services.ILog>();
            }
        }
        IComponentChangeService ComponentChangeService {
            get {
                return GetService<IComponentChangeService>();
            }
        }

        public XRControlStubSpecific(IXRControlStub stub) {
            this.stub = stub;
        }

        public void StorePropertyValue(string path, object value) {
            // While the report is loading, values are recorded without change notifications or
            // state updates.
            if(Control.ReportIsLoading) {
                storedValues[path] = value;
            } else {
                StorePropertyValueCore(path, value);
            }
        }

        void StorePropertyValueCore(string path, object value) {
            object oldvalue = this.RestorePropertyValue(path);
            // Only a top-level path such as "Text" maps to a descriptor; a nested path such as
            // "Font.Size" raises the change events with a null member.
            PropertyDescriptor oldDescriptor = path.Split('.').Length == 1 ? TypeDescriptor.GetProperties(Control)[path] : null;
            // Changing is raised before the store, and Changed in a finally block, so the two
            // notifications stay paired even if the state update throws.
            ComponentChangeService?.OnComponentChanging(Control, oldDescriptor);

            storedValues[path] = value;
            try {
                UpdateState(path, value);
            } finally {
                ComponentChangeService?.OnComponentChanged(Control, oldDescriptor, oldvalue, value);
            }
        }

        void UpdateState(string changedProperty, object value) {
            if(Control.ReportIsLoading || updateStateLocker.IsLocked)
                return;
            this.UpdateStateInternal(changedProperty, value);
        }

        void UpdateStateInternal(string changedProperty, object value) {
            if(ControlService == null)
                return;
            if(!updateStateLocker.IsLocked) {
                updateStateLocker.Lock();
                try {
                    var originalState = GetState();
                    // The service receives the value as a string, with null passed through as
                    // null.
                    var newState = ControlService.GetUpdatedState(originalState, changedProperty, value != null ? value.ToString() : null);
                    SetState(newState);
                } finally {
                    updateStateLocker.Unlock();
                }
            }
        }

        /// <summary>
        /// A null property name asks the service for an updated state without naming any single
        /// change.
        /// </summary>
        public void UpdateState() {
            UpdateState(null, null);
        }

        public object RestorePropertyValue(string path) {
            // Paths that were never stored return null.
            return DevExpress.XtraPrinting.Native.Helper.GetValueOrDefault<string, object>(storedValues, path, null);
        }

        IServiceProvider IXRControlStubPropertyValueStore.GetServiceProvider() {
            return stub.Site;
        }

        IXRControlStubPropertyValueStore IXRControlStubPropertyValueStore.CreateValueStub(IEnumerable<PropertyDescriptorInfo> innerProperties) {
            return new XRControlStubPropertyValueStore(this, innerProperties);
        }

        /// <summary>
        /// Applies the initial state bytes carried by the type proxy to the control. Any exception
        /// during deserialization is swallowed, leaving whatever was applied before it.
        /// </summary>
        internal void SetInitialState() {
            if(InitialState == null)
                return;
            using(MemoryStream stream = new MemoryStream(InitialState)) {
                try {
                    IRootXmlObject rootXmlObject = new UpdateStateRootXmlObject(Control);
                    XRControlXmlSerializer xrXmlSerializer = new XRControlXmlSerializer(new XtraReportsSerializationContext() {
                        RootObject = rootXmlObject
                    });
                    xrXmlSerializer.DeserializeObject(rootXmlObject, stream, Control.ControlType);
                } catch {
                }
            }
        }

        /// <summary>
        /// The store argument is ignored; the collection is built on first use and cached for later
        /// calls.
        /// </summary>
        public PropertyDescriptorCollection GetSerializationProperties(IXtraPropertyCollection store) {
            if(xtraSerializableProperties == null)
                InitSerializableProperties();
            return xtraSerializableProperties;
        }

        /// <summary>
        /// Maps each stub property to a descriptor for serialization, keyed by property name. A
        /// browsable property marked with OriginalPropertyAttribute is replaced by the base type's
        /// property of the original name, and a non-browsable marked one is dropped. An unmarked
        /// property is kept if it is declared on an XRControl type; otherwise the base type's
        /// property of that name is used, falling back to the stub property.
        /// </summary>
        void InitSerializableProperties() {
            var stubProperties = TypeDescriptor.GetProperties(stub);
            var xrControlProperties = TypeDescriptor.GetProperties(stub.GetType().BaseType);
            var propertyPairs = new Dictionary<string, PropertyDescriptor>();
            foreach(PropertyDescriptor stubProperty in stubProperties) {
                var originalPropertyAttribute = stubProperty.GetAttribute<OriginalPropertyAttribute>();
                if(originalPropertyAttribute != null && stubProperty.IsBrowsable)
                    propertyPairs[originalPropertyAttribute.Name] = xrControlProperties[originalPropertyAttribute.Name];
                else if(originalPropertyAttribute == null) {
                    propertyPairs[stubProperty.Name] = typeof(XRControl).IsAssignableFrom(stubProperty.ComponentType) ? stubProperty : xrControlProperties[stubProperty.Name] ?? stubProperty;
                }
            }
            var serializationPropertiesCollection = new PropertyDescriptorCollection(propertyPairs.Values.ToArray());
            xtraSerializableProperties = DataListDescriptor.GetFastProperties(serializationPropertiesCollection);
        }

        /// <summary>
        /// The brick must be an ImageBrick, since the cast throws otherwise. The image is drawn
        /// unscaled at the top left using its own resolution, which GetNewImageSource sets from the
        /// current DPI scale.
        /// </summary>
        public void PutStateToBrick(VisualBrick brick) {
            ImageBrick imageBrick = (ImageBrick)brick;
            imageBrick.SizeMode = ImageSizeMode.Normal;
            imageBrick.ImageAlignment = ImageAlignment.TopLeft;
            imageBrick.ImageSource = this.GetImageSource();
            imageBrick.UseImageResolution = true;
        }

        ImageSource GetImageSource() {
            if(ForceUpdateState || ImageSource == null) {
                ImageSource = GetNewImageSource();
                ForceUpdateState = false;
            }
            return ImageSource;
        }

        /// <summary>
        /// Returns null without the external service. Otherwise the serialized state and the DPI
        /// scale go to the service. If it returns no bytes, a warning is logged and a warning
        /// rectangle the size of the control is drawn instead, with bounds converted from the
        /// control's Dpi to 300, so a width of 100 at Dpi 100 becomes 300.
        /// </summary>
        ImageSource GetNewImageSource() {
            if(ControlService == null)
                return null;

            var serviceProvider = this.GetService<ReportTabControlBase>();
            var scaleHelper = ScaleHelper.CreateScaleHelperByDPI(serviceProvider);
            var scale = scaleHelper.ScaleDpi;
            var state = GetState();
            var imageBytes = ControlService.GetBrickImage(state, scale);

            if(imageBytes != null)
                return ImageSource.FromBytes(imageBytes);

            Log.Warn(String.Format("On GetNewImageSource. Unable to draw {0} custom control: imageBytes is null.", Control.GetType().Name));

            using(var bitmapImage = new Bitmap(Control.Width, Control.Height, PixelFormat.Format32bppArgb)) {
                bitmapImage.SetResolution(scale, scale);

                var graphics = Graphics.FromImage(bitmapImage);
                var rect = GraphicsUnitConverter.Convert(Control.BoundsF, Control.Dpi, 300f);
                PSBrickPaint.DrawWarningRect(new GdiGraphics(graphics, Control.Report.GetPrintingSystem()), rect);

                return new ImageSource(bitmapImage.ToDXImage());
            }
        }

        /// <summary>
        /// The stub and its effective style are serialized together under one XML root. The root
        /// report's page settings, report unit and band kind are also sent; band kind is null when
        /// the control has no band.
        /// </summary>
        public ControlStateInfo GetState() {
            XRControl control = stub as XRControl;
            XRControlStyle style = control.GetEffectiveStyle();
            byte[] controlAndStyleState;

            using(MemoryStream stream = new MemoryStream()) {
                IRootXmlObject rootXmlObject = new RootXmlObject(new IComponent[] { stub, style });
                XtraReportsXmlSerializerBase xrXmlSerializer = new XRControlXmlSerializer(new XRControlStubSerializationContext() {
                    RootObject = rootXmlObject
                });
                xrXmlSerializer.SerializeRootObject(rootXmlObject, stream);
                controlAndStyleState = stream.ToArray();
            }
            byte[] printOptionsState = null;
            using(var stream = new MemoryStream()) {
                control.RootReport.PrintingSystem.PageSettings.SaveToStream(stream);
                printOptionsState = stream.ToArray();
            }
            return new ControlStateInfo(controlAndStyleState, printOptionsState, control.RootReport.ReportUnit, control.Band?.BandKind);
        }

        /// <summary>
        /// A null state from the service is logged and leaves the control as it is.
        /// </summary>
        void SetState(byte[] state) {
            if(state == null) {
                Log.Warn(String.Format("On SetState. Unable to set actual state for {0} custom control: state is null.", Control.GetType().Name));
                return;
            }
            using(MemoryStream stream = new MemoryStream(state)) {
                IRootXmlObject rootXmlObject = new UpdateStateRootXmlObject(Control);
                XRControlXmlSerializer xrXmlSerializer = new XRControlStubSerializer(new XRControlStubSerializationContext () {
                    RootObject = rootXmlObject
                }, false);
                xrXmlSerializer.DeserializeObject(rootXmlObject, stream, Control.ControlType);
            }
        }
        /// <summary>
        /// A request for IServiceProvider returns the Site itself; other services come from the
        /// Site and are null when the stub has no site.
        /// </summary>
        public T GetService<T>() where T : class {
            if(typeof(T) == typeof(IServiceProvider))
                return (T)this.stub.Site;
            return this.stub.Site?.GetService<T>();
        }
        
        public IXRControlStub GetComponent() {
            return stub;
        }
    }
}
