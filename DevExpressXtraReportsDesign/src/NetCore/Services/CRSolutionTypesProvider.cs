/*
 * Supplies solution types to the report designer's data wizards. GetTypes returns the core types
 * from CRTypeHelper for any project, and assembly lookups go to a RuntimeSolutionTypesProvider
 * built with a delegate returning null. CreateProjectTypes works remotely when the designer server
 * is available: it collects the active project's type names, asks the server for their type infos
 * and wraps them in CRRemoteProjectTypes. Without the server it falls back to the base DTE
 * implementation.
 */
using DevExpress.Design.Entity;
using DevExpress.Entity.ProjectModel;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using System;
using DevExpress.VisualStudioInterop.Base.Helpers;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.DataAccess.Native;
using EnvDTE;
using DevExpress.Utils.Extensions;
using DevExpress.XtraReports.Design.VSCore.WizardServices;
using System.Collections.Generic;
using System.Linq;

namespace DevExpress.XtraReports.Design.NetCore.Services {
	class CRSolutionTypesProvider : DTESolutionTypesProvider {
		IServiceProvider serviceProvider;
		ISolutionTypesProvider dataAccessTypesProvider;
		public CRSolutionTypesProvider(IServiceProvider serviceProvider) {
			this.serviceProvider = serviceProvider;
			this.dataAccessTypesProvider = new RuntimeSolutionTypesProvider(() => null);
		}
		protected override IEnumerable<Type> GetTypes(IProject project) {
			return new CRTypeHelper(serviceProvider).GetCoreTypes();
		}
		protected override IDXAssemblyInfo GetAssemblyCore(string assemblyName) {
			return dataAccessTypesProvider.GetAssembly(assemblyName);
		}
		protected override IProjectTypes CreateProjectTypes(string activeProjectAssemblyName, IResourceOptions resourceOptions) {
			var server = GetDesignerServerWrapper(serviceProvider);
			if (server == null) return base.CreateProjectTypes(activeProjectAssemblyName, resourceOptions);
			// The assembly name is required only on the remote path; null or empty throws
			// ArgumentNullException there.
			if (string.IsNullOrEmpty(activeProjectAssemblyName)) throw new ArgumentNullException(nameof(activeProjectAssemblyName));
			return CreateRemoteProjectTypes(server, activeProjectAssemblyName);
		}
		IProjectTypes CreateRemoteProjectTypes(IDesignerServerWrapper server, string activeProjectAssemblyName) {
			IEnumerable<string> referencedProjectAssemblyNames = GetSolutionAssemblyFullNames();
			Project activeProject = ProjectHelper.GetActiveProject(serviceProvider).Unwrap() as Project;
			string[] typeNames = TypeHelper.CollectTypeNamesWithAssemblyName(activeProject).ToArray();
			// A null answer from the server becomes an empty array, so CRRemoteProjectTypes always
			// receives a collection.
			var typeInfos = ((IDataSourceWizardService)server).GetTypeInfos(typeNames) ?? new DesignerTypeInfo[0];
			return new CRRemoteProjectTypes(activeProjectAssemblyName, typeInfos, serviceProvider);
		}
		static IDesignerServerWrapper GetDesignerServerWrapper(IServiceProvider serviceProvider) {
			var vsi = serviceProvider.GetService<ExternalDesignerToolLauncher>();
			return vsi?.ExternalDesignerToolWrapper;
		}
	}
}
