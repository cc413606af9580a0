/*
 * Opens a system-DPI-aware scope that the caller disposes to leave. The Visual Studio version is
 * judged from the assembly holding CodeDomDesignerLoader. For 16.0 or later, the DpiAwareness API
 * is reached by reflection; otherwise a no-op disposable is returned.
 */
using System;
using System.Reflection;
using DevExpress.Data.Internal;
using System.ComponentModel.Design.Serialization;

namespace DevExpress.XtraReports.Design.NetCore {
	class DpiAwarnessHelper {
		public static IDisposable EnterDpiSystemAwareScope() {
			var version = typeof(CodeDomDesignerLoader).Assembly.GetName().Version;
			if(version >= new Version(16, 0, 0, 0))
				return RealEnterDpiSystemAwareScope();
			else
				return new Stub();
		}

		static IDisposable RealEnterDpiSystemAwareScope() {
			var asmVSUtilities = SafeTypeResolver.GetOrLoadAssembly("Microsoft.VisualStudio.Utilities, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
			var typeDpiAwareness = SafeTypeResolver.GetKnownType(asmVSUtilities, "Microsoft.VisualStudio.Utilities.DpiAwareness");
			// Each failed lookup throws instead of falling back to the stub, so a missing API on
			// 16.0 or later surfaces as an exception.
			if(typeDpiAwareness == null)
				throw new Exception("Microsoft.VisualStudio.Utilities.DpiAwareness type is not found");
			var typeDpiAwarenessContext = SafeTypeResolver.GetKnownType(asmVSUtilities, "Microsoft.VisualStudio.Utilities.DpiAwarenessContext");
			if(typeDpiAwarenessContext == null)
				throw new Exception("Microsoft.VisualStudio.Utilities.DpiAwarenessContext type is not found");
			var mtdEnterScope = typeDpiAwareness.GetMethod("EnterDpiScope", new Type[] { typeDpiAwarenessContext });
			if(mtdEnterScope == null)
				throw new Exception("EnterDpiScope method is not found");
			var fldSystemAware = typeDpiAwarenessContext.GetField("SystemAware");
			if(fldSystemAware == null)
				throw new Exception("SystemAware field is not found");
			// SystemAware is read as a static field, hence the null instance, and EnterDpiScope is
			// invoked statically.
			var dpiSystemAwareContext = fldSystemAware.GetValue(null);
			var scope = mtdEnterScope.Invoke(null, new object[] { dpiSystemAwareContext });
			return (IDisposable)scope;

		}
		class Stub : IDisposable {
			public void Dispose() {
			}
		}
	}
}
