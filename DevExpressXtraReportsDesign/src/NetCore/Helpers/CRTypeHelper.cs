/*
 * Looks up types from the active Visual Studio project through TypeHelper while the
 * CRTypeResolutionService has code-model search turned off. Both lookups run inside PerformAction.
 * It saves the service's SearchInCodeModels flag, clears it, runs the lookup, and restores the
 * flag in finally, so the flag is restored even when the lookup throws. Any exception from the
 * lookup becomes a null result.
 */
using System;
using System.Linq;
using DevExpress.Compatibility.System.CodeDom;
using DevExpress.Utils.Serializing.Helpers;
using DevExpress.VisualStudioInterop.Base.Helpers;
using DevExpress.XtraReports.Design.NetCore.Services;
using EnvDTE;

namespace DevExpress.XtraReports.Design.NetCore.Helpers {
	internal class CRTypeHelper {
		readonly IServiceProvider serviceProvider;
		CRTypeResolutionService typeResolutionService;
		public CRTypeHelper(IServiceProvider serviceProvider) {
			this.serviceProvider = serviceProvider;
			// The cast yields null when the registered resolution service is not a
			// CRTypeResolutionService. PerformAction dereferences this field, so it must be
			// non-null before either lookup is called.
			typeResolutionService = (serviceProvider?.GetService(typeof(System.ComponentModel.Design.ITypeResolutionService))) as CRTypeResolutionService;
		}
		public Type GetCoreType(string name) {
			var result = PerformAction(() => {
				Project project = ProjectHelper.GetActiveProject(serviceProvider).Unwrap() as Project;
				return TypeHelper.GetType(name, project, serviceProvider);
			});
			return (Type)result;
		}
		public Type[] GetCoreTypes() {
			var result = PerformAction(() => {
				Project project = ProjectHelper.GetActiveProject(serviceProvider).Unwrap() as Project;
				return TypeHelper.GetTypes(project, typeResolutionService).ToArray();
			});
			// A failed lookup returns null from PerformAction and is turned into an empty array
			// here.
			if(result != null)
				return (Type[])result;
			return new Type[0];
		}
		object PerformAction(Func<object> action) {
			var searchInCodeModels = typeResolutionService.SearchInCodeModels;
			typeResolutionService.SearchInCodeModels = false;
			try {
				return action.Invoke();
			} catch {
				return null;
			} finally {
				typeResolutionService.SearchInCodeModels = searchInCodeModels;
			}
		}
	}
}
