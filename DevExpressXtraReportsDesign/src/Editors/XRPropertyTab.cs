/*
 * Defines an Expressions tab for the report designer's property grid and the attribute that
 * registers it at document scope, alongside a localizable-properties tab. XRPropertyTab is the
 * shared base. It loads the tab icon lazily and routes every GetProperties overload to
 * GetPropertiesCore. On each call it also hands the invoker a callback that restores property grid
 * item state.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Security.Permissions;
using System.Windows.Forms.Design;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UserDesigner.Native;
namespace DevExpress.XtraReports.Design.Editors {
	public class ExpressionTab : XRPropertyTab {
		public override string TabName {
			get { return "Expressions"; }
		}
		protected override string ImageName {
			get { return "Expressions"; }
		}
		/// <summary>
		/// Construction fails with NotSupportedException when the current data binding mode lacks
		/// expressions.
		/// </summary>
		public ExpressionTab(IServiceProvider serviceProvider) : base(serviceProvider) {
			if(!Mode.HasExpressions())
				throw new NotSupportedException();
		}
		/// <summary>
		/// Falls back to DataBindingMode.Bindings when the service or the service provider is
		/// missing.
		/// </summary>
		DataBindingMode Mode => this.GetService<IDataBindingService>()?.Mode ?? DataBindingMode.Bindings;
		public override bool CanExtend(object extendee) {
			return Mode.HasExpressions();
		}
		protected override PropertyDescriptorCollection GetPropertiesCore(ITypeDescriptorContext context, object component, Attribute[] attributes) {
			if(!Mode.HasExpressions())
				return PropertyDescriptorCollection.Empty;
			return Design.Expressions.ExpressionPropertyProviderBase.CreateInstance(Mode).GetProperties(context, component);
		}
	}
	public class XRPropertyTabAttribute : PropertyTabAttribute {
		public XRPropertyTabAttribute()
			: base() {
			// The type and scope arrays are parallel and must stay the same length.
			InitializeArrays(new Type[] {
				typeof(LocalizablePropertiesTab),
				typeof(ExpressionTab)
			}, new PropertyTabScope[] {
				PropertyTabScope.Document,
				PropertyTabScope.Document
			});
		}
	}
	[PermissionSet(SecurityAction.Demand, Name="FullTrust")]
	public abstract class XRPropertyTab : PropertyTab {
		Bitmap bitmap;
		IServiceProvider serviceProvider;
		protected abstract string ImageName { get; } 
		protected abstract PropertyDescriptorCollection GetPropertiesCore(ITypeDescriptorContext context, object component, Attribute[] attributes);
		public override Bitmap Bitmap {
			get {
				// Loaded on first access and cached for this tab instance.
				if(bitmap == null)
					bitmap = new VSIconLoader(serviceProvider, ImageName).Load();
				return bitmap;
			}
		}
		MethodInvokeHelper invoker = new MethodInvokeHelper();
		public XRPropertyTab(IServiceProvider serviceProvider)
			: base() {
				this.serviceProvider = serviceProvider;
		}
		public override PropertyDescriptorCollection GetProperties(object component) {
			return GetProperties(null, component, null);
		}
		public override PropertyDescriptorCollection GetProperties(object component, Attribute[] attributes) {
			return GetProperties(null, component, attributes);
		}
		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object component, Attribute[] attributes) {
			// The restore callback is handed over only when the invoker can invoke; properties are
			// returned either way.
			if(invoker.CanInvoke)
				invoker.BeginInvoke(() => { 
					IPropertyGridService service = GetService<IPropertyGridService>();
					if(service != null) 
						service.RestoreItemState();
				});  
			return GetPropertiesCore(context, component, attributes);
		}
		protected T GetService<T>() where T : class {
			// Returns null when no service provider was given or the service is not of type T.
			return serviceProvider?.GetService(typeof(T)) as T;
		}
	}
	
}
