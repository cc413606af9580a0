using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading.Tasks;
using System.Xml;
using DevExpress.Data.Utils;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.VisualStudioInterop.Base.Helpers;
using EnvDTE;
using EnvDTE80;

namespace DevExpress.XtraReports.Design {
    class ReportProjectHelper {
        /// <summary>
        /// Lower bound for a .NETFramework version in the ASP.NET Core checks below. A target at
        /// this version or above passes the check, and one below it fails.
        /// </summary>
        public const string FullframeworkNetstandard2CompatibleVersionString = "4.6.1";
        public const string NETFramework = ".NETFramework";
        public const string NETStandard = ".NETStandard";
        public const string NETCoreApp = ".NETCoreApp";
        /// <summary>
        /// Parsed once from the string constant, so the comparisons below use a Version object.
        /// </summary>
        static readonly Version fullframeworkNetstandard2CompatibleVersion = Version.Parse(FullframeworkNetstandard2CompatibleVersionString);

        /// <summary>
        /// Takes the first entry of ActiveSolutionProjects. It returns null when the value is not
        /// an object array, when the array is empty, or when the first entry is not a Project.
        /// </summary>
        public static Project GetActiveProject(DTE2 dte2) {
            object[] projects = dte2.ActiveSolutionProjects as object[];
            if(projects == null || projects.Length == 0)
                return null;
            return projects[0] as Project;
        }
        /// <summary>
        /// timeout is in milliseconds. The callback runs in the finally block on the worker thread,
        /// so it runs even if the lookup throws and even after the caller has stopped waiting.
        /// </summary>
        public static Project GetActiveProjectWithTimeout(IServiceProvider serviceProvider, int timeout = 1000, Action AfterProjectDiscoveryAction = null) {
            Project project = null;
            Task task = Task.Run(() => {
                try {
                    project = GetActiveProject(serviceProvider);
                }
                finally {
                    if(AfterProjectDiscoveryAction != null)
                        AfterProjectDiscoveryAction();
                };
            });
            // Wait returns false when the time runs out. The task keeps running, and its later
            // result is dropped because project is read only here. If the lookup throws before the
            // time limit, Wait rethrows it wrapped in an AggregateException.
            bool completed = task.Wait(timeout); //completed successfully within specified time
            if(!completed)
                return null;
            return project;
        }
        /// <summary>
        /// Tries the ProjectHelper wrapper first. If it does not give an EnvDTE.Project, it falls
        /// back to the first active solution project through DTE2, and returns null when no DTE2 is
        /// available.
        /// </summary>
        public static Project GetActiveProject(IServiceProvider serviceProvider) {
            var projectWrapper = ProjectHelper.GetActiveProject(serviceProvider);
            var project = projectWrapper.Unwrap() as EnvDTE.Project;
            if(project != null) return project;
            EnvDTE.DTE dte = serviceProvider.GetService<EnvDTE.DTE>();
            var dte2 = dte as DTE2;
            return dte2 != null ? GetActiveProject(dte2) : null;
        }
        /// <summary>
        /// Uses the ProjectItem service, so it gives the project of the item being designed. It
        /// returns null when the provider or the service is missing.
        /// </summary>
        public static Project GetContainingProject(IServiceProvider serviceProvider) {
            if(serviceProvider != null) {
                ProjectItem service = serviceProvider.GetService<ProjectItem>();
                return service == null ? null : service.ContainingProject;
            }
            return null;
        }
        /// <summary>
        /// Reads the project ID GUID of the root item. Guid.Empty covers a null hierarchy, a
        /// failing HRESULT and any exception thrown by the call.
        /// </summary>
        public static Guid GetProjectGuid(Microsoft.VisualStudio.Shell.Interop.IVsHierarchy hierarchy) {
            Guid guid;
            try {
                if(hierarchy != null && Microsoft.VisualStudio.ErrorHandler.Succeeded(hierarchy.GetGuidProperty(Microsoft.VisualStudio.VSConstants.VSITEMID_ROOT, (int)Microsoft.VisualStudio.Shell.Interop.__VSHPROPID.VSHPROPID_ProjectIDGuid, out guid))) {
                    return guid;
                }
            } catch { }

            return Guid.Empty;
        }
        /// <summary>
        /// Asks IVsSolution3 for the project's unique UI name and returns null for a null hierarchy
        /// or a failed call.
        /// </summary>
        public static string GetProjectName(IServiceProvider serviceProvider, Microsoft.VisualStudio.Shell.Interop.IVsHierarchy hierarchy) {
            Microsoft.VisualStudio.Shell.Interop.IVsSolution solution = (Microsoft.VisualStudio.Shell.Interop.IVsSolution)serviceProvider.GetService(typeof(Microsoft.VisualStudio.Shell.Interop.SVsSolution));
            Microsoft.VisualStudio.Shell.Interop.IVsSolution3 solution3 = (Microsoft.VisualStudio.Shell.Interop.IVsSolution3)solution;
            string uniqueProjectName;
            if(hierarchy != null && Microsoft.VisualStudio.ErrorHandler.Succeeded(solution3.GetUniqueUINameOfProject(hierarchy, out uniqueProjectName)))
                return uniqueProjectName;
            return null;
        }

        /// <summary>
        /// For example, the moniker ".NETCoreApp,Version=v3.1" gives Identifier ".NETCoreApp" and
        /// Version 3.1. A null project, or an empty or missing moniker, gives null.
        /// </summary>
        public static FrameworkName GetTargetFramework(Project project) {
            if(project == null)
                return null;
            var result = ProjectHelper.GetPropertyValue(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project), "TargetFrameworkMoniker") as string;
            return string.IsNullOrEmpty(result) ? null : new FrameworkName(result);
        }
        public static bool IsNetStandardOrAspNetCoreSupported(IServiceProvider serviceProvider) {
            if(serviceProvider == null)
                return false;
            var project = GetActiveProject(serviceProvider);
            return IsNetStandardOrAspNetCoreSupported(project);
        }

        /// <summary>
        /// A null framework gives false. For example, .NETStandard 2.0 passes the first test.
        /// .NETFramework 4.7.2 passes only in an ASP.NET Core project, and .NETFramework 4.5 never
        /// passes.
        /// </summary>
        public static bool IsNetStandardOrAspNetCoreSupported(EnvDTE.Project project) {
            var tName = GetTargetFramework(project);
            if(tName == null)
                return false;
            return IsNetStandardOrNetCoreAppSupported(tName) ||
                   (tName.Identifier == NETFramework && tName.Version >= fullframeworkNetstandard2CompatibleVersion &&
                   IsAspNetCoreProject(project));
        }
        /// <summary>
        /// True only for an ASP.NET Core project that targets .NETFramework below 4.6.1, for
        /// example 4.5.2.
        /// </summary>
        public static bool IsAspNetCoreFullFrameworkLowerThenNetStandard2(EnvDTE.Project project) {
            var tName = GetTargetFramework(project);
            return IsAspNetCoreProject(project) && tName.Identifier == NETFramework && tName.Version < fullframeworkNetstandard2CompatibleVersion;
        }
        public static bool IsNetStandardOrNetCoreAppSupported(EnvDTE.Project project) {
            var tName = GetTargetFramework(project);
            return IsNetStandardOrNetCoreAppSupported(tName);
        }
        /// <summary>
        /// Either identifier counts, provided the version is 2.0 or higher. For example,
        /// .NETStandard 1.6 gives false and .NETCoreApp 2.1 gives true.
        /// </summary>
        static bool IsNetStandardOrNetCoreAppSupported(FrameworkName targetFramework) {
            return targetFramework != null && (targetFramework.Identifier == NETStandard || targetFramework.Identifier == NETCoreApp) && 
                  targetFramework.Version >= new Version(2, 0);
        }
        public static bool IsNetCoreAppSupported(EnvDTE.Project project) {
            var tName = GetTargetFramework(project);
            return IsNetCoreAppSupported(tName);
        }
        static bool IsNetCoreAppSupported(FrameworkName targetFramework) {
            return (targetFramework.Identifier == NETCoreApp) && 
                    targetFramework.Version >= new Version(2, 0);
        }
        public static bool IsNet5AppSupported(EnvDTE.Project project) {
            var tName = GetTargetFramework(project);
            return IsNet5AppSupported(tName);
        }
        /// <summary>
        /// For example, .NETCoreApp 3.1 gives false and .NETCoreApp 6.0 gives true. .NETStandard is
        /// never accepted here.
        /// </summary>
        static bool IsNet5AppSupported(FrameworkName targetFramework) {
            return targetFramework != null && (targetFramework.Identifier == NETCoreApp) && targetFramework.Version >= new Version(5, 0);
        }
        /// <summary>
        /// Scans the project file as XML and returns true at the first UseWindowsForms or UseWPF
        /// element whose text is "true", compared without regard to case. A missing file name or
        /// file gives false.
        /// </summary>
        static bool IsDesktopProject(EnvDTE.Project project) {
            if(project.FileName == null || !File.Exists(project.FileName))
                return false;
            using(FileStream stream = File.OpenRead(project.FileName)) {
                using(XmlReader reader = DevExpress.Utils.SafeXml.CreateReader(stream)) {
                    reader.MoveToContent();
                    // The names are added to the reader's name table and compared with each
                    // element's LocalName as strings.
                    var useWinForms = reader.NameTable.Add("UseWindowsForms");
                    var useWPF = reader.NameTable.Add("UseWPF");
                    while(reader.Read()) {
                        if(reader.LocalName.Equals(useWinForms) || reader.LocalName.Equals(useWPF)) {
                            string value = reader.ReadElementContentAsString();
                            if(value.Equals("true", StringComparison.OrdinalIgnoreCase)) {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// A non-empty ProjectUrl alone marks the project as ASP.NET Core. Otherwise the code
        /// checks whether any reference name starts with "Microsoft.AspNetCore".
        /// </summary>
        public static bool IsAspNetCoreProject(EnvDTE.Project project) {
            var projectUrl = string.Empty;
            // Exceptions are swallowed. A failed property read leaves projectUrl empty and falls
            // through to the reference scan, and a failed scan ends in false.
            try {
                projectUrl = ProjectHelper.GetPropertyValue(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project), "ProjectUrl") as string;
            } catch { }
            try {
                if(string.IsNullOrEmpty(projectUrl))
                    return DevExpress.Utils.Design.DTEHelper.GetProjectReferencesNames(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project)).Any(x => x.StartsWith("Microsoft.AspNetCore"));
            } catch { }

            return !string.IsNullOrEmpty(projectUrl);
        }
    }
}
