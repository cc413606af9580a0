/*
 * Presents a custom control described by XRControlInfo as a designer type backed by a stub. The
 * stub type is chosen from the control's base type name, and XRControl is used when that name is
 * not known in its assembly. Building the proxy registers expression-binding descriptions for the
 * control's properties and a lazily created icon. A request for the public parameterless
 * constructor returns XRControlStubConstructorInfo, so reflection-based creation yields a
 * configured stub.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Globalization;
using System.Reflection;
using DevExpress.Data.Internal;
using DevExpress.Utils;
using DevExpress.XtraPrinting.Drawing;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Expressions;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UserDesigner;
using DevExpress.XtraReports.UserDesigner.Native;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    class XRControlTypeProxy: StubTypeProxy {
        readonly XRControlInfo info;
        readonly IServiceProvider provider;

        internal IEnumerable<PropertyDescriptorInfo> Properties { get { return info.PropertiesInfo; } }
        internal byte[] InitialState { get { return info.InitialState; } }

        public XRControlTypeProxy(DesignerTypeInfo typeInfo, IServiceProvider provider)
            : base(GetStubType(typeInfo.XRControlInfo), typeInfo) {
            info = typeInfo.XRControlInfo;
            this.provider = provider;
            RegisterExpressionDescriptions(typeInfo.XRControlInfo.ExpressionsDescriptions);
            // The icon is keyed by the proxy's assembly-qualified name, and the image is built
            // from the icon bytes only when the factory delegate runs.
            ReportObjectImageStorage.TryAddImage(this.AssemblyQualifiedName, () => ImageSource.FromBytes(typeInfo.XRControlInfo.Icon));
        }

        void RegisterExpressionDescriptions(IEnumerable<ExpressionBindingDescriptionInfo> descriptions) {
            // A description with a surrogate type name is registered only if the type resolves. A
            // non-bindable description registers a binding-disabled entry, and any other
            // description registers its bindable properties.
            foreach(var desc in descriptions) {
                if(!string.IsNullOrEmpty(desc.SurrogateTypeName)) {

                    var typeResolver = provider.GetService<ITypeResolutionService>();
                    var surrogateType = typeResolver?.GetType(desc.SurrogateTypeName);
                    if(surrogateType != null) {
                        ExpressionBindingDescriptor.SetPropertyDescription(this, desc.PropertyName,
                            new ExpressionBindingDescription(desc.EventNames, desc.Position, surrogateType, desc.ScopeName));
                    }
                }
                else if(!desc.Bindable) {
                    ExpressionBindingDescriptor.SetPropertyDescription(this, desc.PropertyName,
                        new ExpressionBindingDescription(false));
                } else {
                    ExpressionBindingDescriptor.SetPropertyDescription(this, desc.PropertyName,
                        new ExpressionBindingDescription(desc.EventNames, desc.Position, desc.BindableProperties, desc.ScopeName));
                }
            }
        }

        protected override ConstructorInfo GetConstructorImpl(BindingFlags bindingAttr, Binder binder, CallingConventions callConvention, Type[] types, ParameterModifier[] modifiers) {
            // The bitwise test passes if either Instance or Public is requested, so
            // BindingFlags.Public alone matches; only the zero-argument signature gets the stub
            // constructor.
            if((bindingAttr & (BindingFlags.Instance | BindingFlags.Public)) != 0 && types.Length == 0)
                return new XRControlStubConstructorInfo(info, this, provider);
            return base.GetConstructorImpl(bindingAttr, binder, callConvention, types, modifiers);
        }

        static Type GetStubType(XRControlInfo info) {
            // The name is looked up only in XRControl's assembly; a name not found there falls
            // back to XRControl.
            var baseType = SafeTypeResolver.GetKnownType(typeof(XRControl).Assembly, info.BaseTypeName) ?? typeof(XRControl);
            return XRControlStubFactory.GetStubType(baseType);
        }
    }

    class XRControlStubConstructorInfo: StubConstructorInfo {
        readonly XRControlInfo info;
        readonly XRControlTypeProxy typeProxy;
        readonly IServiceProvider provider;

        public XRControlStubConstructorInfo(XRControlInfo info, XRControlTypeProxy typeProxy, IServiceProvider provider)
            : base(typeof(XtraReportStub)) {
            this.info = info;
            this.typeProxy = typeProxy;
            this.provider = provider;
        }

        /// <summary>
        /// Both Invoke overloads ignore the target and arguments and create a new stub each time.
        /// </summary>
        public override object Invoke(BindingFlags invokeAttr, Binder binder, object[] parameters, CultureInfo culture) {
            return CreateControl();
        }

        public override object Invoke(object obj, BindingFlags invokeAttr, Binder binder, object[] parameters,
            CultureInfo culture) {
            return CreateControl();
        }

        object CreateControl() {
            IXRControlStub stub = CreateStub();
            // TypeProxy is set before the description provider is attached; the stub's property
            // store reads Properties and InitialState through it.
            stub.TypeProxy = typeProxy;
            TypeDescriptor.AddProvider(ObjectStubHelper.GetProvider(stub), stub);
            return stub;
        }

        IXRControlStub CreateStub() {
            var typeResolver = provider.GetService<ITypeResolutionService>();
            // Uses the same base-type lookup as GetStubType, so the created stub's base matches
            // the one the proxy was built on.
            var baseType = SafeTypeResolver.GetKnownType(typeof(XRControl).Assembly, info.BaseTypeName) ?? typeof(XRControl);
            return XRControlStubFactory.Create(baseType);
        }
    }
}
