using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.VisualStudio.Shell;
using EnvDTE;
using VSLangProj;
using DevExpress.DataAccess.UI.Native.Wizard.Configuration;
using DevExpress.Utils.Extensions;
using EnvDTE80;
using Microsoft.VisualStudio.Shell.Design;
using DevExpress.DataAccess.Design.NuGet;
using System.Diagnostics.CodeAnalysis;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.VisualStudioInterop.Base.Helpers;
using System.Text.RegularExpressions;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.Data.Internal;
using System.ComponentModel.Composition.Hosting;
using NuGet.VisualStudio;
using System.Windows.Forms;
using Microsoft.VisualStudio.ComponentModelHost;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.Tool.Services;
using Microsoft.VisualStudio;
using DevExpress.XtraReports.Design.VSCore.Providers;
using IServiceProvider = System.IServiceProvider;
using Microsoft.VisualStudio.TextManager.Interop;

namespace DevExpress.XtraReports.Design.NetCore.Helpers
{
    /// <summary>
    /// Turns the DataSource expression saved for a component into a Type, or returns null when no
    /// typeof or GetType call is found or its argument cannot be resolved.
    /// </summary>
    internal class CRObjectDataSourceHelper {
        internal static object GetDataSourceValue(string componentName, IDictionary<string, string> declarations, CRTypeResolutionService typeResolutionService) {
            string value = CRDesignFileHelper.GetRootPropertyExpressionValue(declarations, componentName, "DataSource");
            // A value this short cannot hold a typeof(...) or GetType(...) call, so it is rejected
            // before the regex runs.
            if(string.IsNullOrWhiteSpace(value) || value.Length < 7) return null;
            // The named group captures everything inside the parentheses up to the first closing
            // one, so typeof(My.Ns.Report) gives My.Ns.Report.
            Regex regex = new Regex(@"((typeof)|(GetType))\((?<type>[^)]*)\)");
            Match match = regex.Match(value);
            if (match.Success)
            {
                var item = match.Groups["type"].ToString();
                var type = typeResolutionService.GetType(item);
                // When the plain name fails, the last dot is read as a nested-type separator and
                // the name is tried again in that form.
                var subType = ToSubclassName(item);
                if (type == null && !string.IsNullOrEmpty(subType)) type = typeResolutionService.GetType(subType);
                return type;
            }
            return null;
        }
        /// <summary>
        /// Replaces the last dot with a plus, so A.B.C becomes A.B+C. A name with no dot, or with
        /// its last dot first or last, returns an empty string, which the caller skips.
        /// </summary>
        static string ToSubclassName(string className) {
            int pos = className.LastIndexOf('.');
            if (pos <= 0 || pos >= className.Length - 1) return "";
            return className.Substring(0, pos) + "+" + className.Substring(pos + 1);
        }
    }
    
    public class TypeHelper {
        internal class CRAssemblyResolver : AssemblyResolver {
            internal NugetPackagesHelper NugetHelper;
            /// <summary>
            /// Only names matching one of the listed patterns, tested against the full name and the
            /// short name, case-insensitively, are sent to the NuGet helper. Any other name returns
            /// null so resolution goes on to the next step.
            /// </summary>
            Assembly GetCompatibleAssemblyFromPackage(string asmName) {
                if(string.IsNullOrWhiteSpace(asmName)) return null;
                var compatibleAssmeblies = new List<string> {
                    @"System\.Drawing\.Common, Version=4\.0\.\d\.\d, Culture=neutral, PublicKeyToken=cc7b13ffcd2ddd51"
                };
                string shortName = new AssemblyName(asmName).Name;
                if(compatibleAssmeblies.Any(x => Regex.IsMatch(asmName, x, RegexOptions.IgnoreCase) || Regex.IsMatch(shortName, x, RegexOptions.IgnoreCase)))
                    return NugetHelper.GetCompatibleAssembly(asmName);
                return null;
            }
            /// <summary>
            /// Anchored, case-insensitive patterns; GetReferencedAssemblyPath returns null for any
            /// name they match, so the base resolver does not take these assemblies from the
            /// project's reference paths.
            /// </summary>
            readonly List<string> _incompatibleProjectReferenceAssemblies = new List<string> {
                @"^Npgsql$",
                @"^MySql.Data$",
                @"^MongoDB.Driver$",
                @"^MongoDB.Driver.Core$",
                @"^DnsClient$",
                @"^MongoDB.Libmongocrypt$",
                @"^MongoDB.Bson$",
                @"^Oracle.ManagedDataAccess$"
            };
            /// <summary>
            /// The NuGet helper uses the designer host from the provider (null if none) and falls
            /// back to searching assemblies already loaded in the current domain.
            /// </summary>
            public CRAssemblyResolver(Project project, IServiceProvider provider) : base(project) {
                IDesignerHost designerHost = provider?.GetService(typeof(IDesignerHost)) as IDesignerHost;
                NugetHelper = new NugetPackagesHelper(project, designerHost, s => AssemblyResolver.FindInCurrentDomain(s));
            }
            protected override Assembly ResolveAssemblyCore(string assemblyName) {
                Assembly foundInNugetCache = null;
                foundInNugetCache = GetCompatibleAssemblyFromPackage(assemblyName);
                if(foundInNugetCache != null) return foundInNugetCache;
                var systemAssembly = LoadSystemAssembly(new AssemblyName(assemblyName));
                if(systemAssembly != null) return systemAssembly;
                return base.ResolveAssemblyCore(assemblyName);
            }
            protected override string GetReferencedAssemblyPath(string fullAssemblyName) {
                if(_incompatibleProjectReferenceAssemblies.Any(x => Regex.IsMatch(fullAssemblyName, x, RegexOptions.IgnoreCase))) return null;
                return base.GetReferencedAssemblyPath(fullAssemblyName);
            }
        }

        public static Assembly LoadSystemAssembly(AssemblyName name) {
            if (name.Version != null && name.Version.Major == 4 && name.GetPublicKeyToken().SequenceEqual(new byte[] { 0xB0, 0x3F, 0x5F, 0x7F, 0x11, 0xD5, 0x0A, 0x3A }) && name.Name.StartsWith("System")) {
                // The name is cloned so the caller's AssemblyName keeps its version.
                AssemblyName system40Name = (AssemblyName)name.Clone();
                system40Name.Version = new Version(4, 0, 0, 0);
                return SafeTypeResolver.GetOrLoadAssembly(system40Name, throwOnError: false);
            }
            return null;
        }

        /// <summary>
        /// Builds a fresh resolver for the project on each call, passing the designer host found
        /// through the service provider.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        public static Assembly GetResolvedAssembly(Project project, string assemblyName, IServiceProvider serviceProvider) {
            return new CRAssemblyResolver(project, serviceProvider?.GetService(typeof(IDesignerHost)) as IDesignerHost).ResolveAssembly(assemblyName);
        }
        /// <summary>
        /// Walks the root project and its referenced projects, loads each one's built output, and
        /// resolves the names declared in that project against it; a project with no loadable
        /// output is skipped.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        public static List<Type> GetTypes(Project rootProject) {
            List<Type> types = new List<Type>();
            foreach (Project project in GetProjects(rootProject)) {
                Assembly assembly = GetAssembly(project);
                if(assembly == null) continue;
                // Names are collected per project so that each set is looked up only in the
                // assembly built from that same project.
                HashSet<string> list = new HashSet<string>();
                CollectTypeNames(project.ProjectItems, list);
                foreach(string typeName in list) {
                    try {
                        Type type = GetTypeFromAssembly(assembly, typeName);
                        if(type != null) {
                            types.Add(type);
                        }
                    } catch {
                    }
                }
            }
            return types;
        }

        /// <summary>
        /// With no resolution service this falls back to loading project outputs; otherwise every
        /// collected name is passed to the service.
        /// </summary>
        public static List<Type> GetTypes(Project rootProject, ITypeResolutionService typeResolutionService) {
            if(typeResolutionService == null)
                return GetTypes(rootProject);
            return GetTypesCore(rootProject, typeResolutionService.GetType);
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        static List<Type> GetTypesCore(Project rootProject, Func<string, Type> resolveType) {
            IEnumerable<string> list = CollectTypeNames(rootProject);
            List<Type> types = new List<Type>();
            foreach(string typeName in list) {
                try {
                    Type type = resolveType.Invoke(typeName);
                    if(type != null) {
                        types.Add(type);
                    }
                } catch {
                }
            }
            return types;
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        public static IEnumerable<string> CollectTypeNames(Project rootProject) {
            var list = new HashSet<string>();
            foreach(Project project in GetProjects(rootProject)) {
                CollectTypeNames(project.ProjectItems, list);
            }
            return list;
        }

        /// <summary>
        /// Produces assembly-qualified names by appending each project's assembly name, for example
        /// Ns.Report, MyLib.
        /// </summary>
        public static IEnumerable<string> CollectTypeNamesWithAssemblyName(Project rootProject) {
            var list = new HashSet<string>();
            foreach(Project project in GetProjects(rootProject)) {
                var assemblyName = ProjectHelper.GetAssemblyName(DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project));
                HashSet<string> projectTypes = new HashSet<string>();
                CollectTypeNames(project.ProjectItems, projectTypes);
                list.AddRange(projectTypes.Select(t => t + ", " + assemblyName));
            }

            return list;
        }

        /// <summary>
        /// A comma marks an assembly-qualified name: the type part is looked up in that assembly,
        /// falling back to the project's own output if the assembly cannot be resolved. Without a
        /// comma the name goes to the known-user-type lookup.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        public static Type GetType(string typeName, Project project, IServiceProvider serviceProvider) {
            var items = typeName.Split(new[] { ',' }, 2);
            if(items.Length > 1) {
                var assemblyName = items[1].TrimStart();
                var assembly = GetResolvedAssembly(project, assemblyName, serviceProvider);
                assembly = TryLoadIfNull(assembly, project);
                if(assembly != null)
                    return GetTypeFromAssembly(assembly, items[0]);
                return null;
            }
            return SafeTypeResolver.GetKnownUserType(typeName, throwOnError: false);
        }

        private static Type GetTypeFromAssembly(Assembly assembly, string typeName) {
            return SafeTypeResolver.GetKnownType(assembly, typeName, throwOnError: false);
        }

        /// <summary>
        /// Recurses through project items and their child items; an item whose code model throws is
        /// skipped without stopping the walk.
        /// </summary>
        private static void CollectTypeNames(ProjectItems projectItems, HashSet<string> types) {
            foreach(ProjectItem projectItem in projectItems) {
                try {
                    var fileCodeModel = projectItem.FileCodeModel;
                    if(fileCodeModel != null) {
                        CollectTypeNames(fileCodeModel.CodeElements, types);
                    }
                    var childProjectItems = projectItem.ProjectItems;
                    if(childProjectItems != null && childProjectItems.Count > 0) {
                        CollectTypeNames(childProjectItems, types);
                    }
                } catch {
                }
            }
        }

        /// <summary>
        /// Namespaces are searched through their members; classes, structs and interfaces with
        /// public or project access are added, except generic ones.
        /// </summary>
        private static void CollectTypeNames(CodeElements codeElements, HashSet<string> types) {
            if(codeElements == null || codeElements.Count == 0)
                return;
            foreach(CodeElement codeElement in codeElements) {
                if(codeElement is CodeNamespace) {
                    CollectTypeNames(((CodeNamespace)codeElement).Members, types);
                    continue;
                }
                if(codeElement.Kind == vsCMElement.vsCMElementClass || codeElement.Kind == vsCMElement.vsCMElementStruct || codeElement.Kind == vsCMElement.vsCMElementInterface) {
                    CodeType codeType = (CodeType)codeElement;
                    if(codeType.Access == vsCMAccess.vsCMAccessPublic || codeType.Access == vsCMAccess.vsCMAccessProject) {
                        string fullName = GetCorrectName(codeType);
                        if(!string.IsNullOrEmpty(fullName) && !IsGenericType(fullName)) {
                            types.Add(fullName);
                        }
                    }
                    // Only class members are searched again, which picks up types nested inside
                    // classes.
                    if(codeElement.Kind == vsCMElement.vsCMElementClass) {
                        CollectTypeNames(codeType.Members, types);
                    }
                    continue;
                }
            }
        }

        /// <summary>
        /// Generic type names in .NET form carry a backtick and arity, so any name containing one
        /// is treated as generic.
        /// </summary>
        static bool IsGenericType(string name) {
            return name.Contains('`');
        }

        /// <summary>
        /// Converts the code model's language-specific full name into its .NET form when the
        /// containing project's code model allows it; if the conversion throws or is unavailable,
        /// FullName is kept.
        /// </summary>
        private static string GetCorrectName(CodeType typeElement) {
            if(typeElement == null)
                return string.Empty;
            string result = typeElement.FullName;
            if(typeElement.ProjectItem != null && typeElement.ProjectItem.ContainingProject != null) {
                CodeModel2 codeModel2 = typeElement.ProjectItem.ContainingProject.CodeModel as CodeModel2;
                if(codeModel2 != null) {
                    try {
                        result = codeModel2.DotNetNameFromLanguageSpecific(typeElement.FullName);
                    } catch {
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Yields the root project first and then each project referenced directly by it;
        /// references without a source project, such as plain assembly files, are skipped, and
        /// references of those projects are not followed.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        static IEnumerable<Project> GetProjects(Project rootProject) {
            yield return rootProject;
            VSProject vsproject = (VSProject)rootProject.Object;
            foreach(Reference reference in vsproject.References) {
                if (reference.SourceProject != null) {
                    yield return reference.SourceProject;
                    continue;
                }
            }
        }

        private static Assembly GetAssembly(Project project) {
            return TryLoadIfNull(null, project);
        }

        /// <summary>
        /// Passes through a non-null assembly; otherwise loads the project's first output file
        /// through the DynamicTypeService, returning null when the file is missing or the service
        /// is unavailable.
        /// </summary>
        static Assembly TryLoadIfNull(Assembly assembly, Project project) {
            if(assembly != null) return assembly;
            var assemblyFile = GetOutputFileName(project);
            if(!string.IsNullOrWhiteSpace(assemblyFile) && File.Exists(assemblyFile)) {
                DynamicTypeService dts = (GetServiceProvider(project)?.GetService(typeof(DynamicTypeService))) as DynamicTypeService;
                if(dts != null)
                    assembly = dts.CreateDynamicAssembly(assemblyFile);
            }
            return assembly;
        }

        /// <summary>
        /// Returns the first entry of the project's outputs, trying the fast lookup and using the
        /// slow one only when the fast one gives null; null when there is no hierarchy or no
        /// outputs.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        [SuppressMessage("Microsoft.Design", "CA2201:DoNotRaiseReservedExceptionTypes", Justification = "Inherited from the previous code version.")]
        static string GetOutputFileName(Project project) {
            IProject iproj = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetProject(project);
            IHierarchy hier = DevExpress.VisualStudioInterop.Base.VisualStudioInterop.GetHierarchy(iproj);
            if(hier == null) {
                return null;
            }

            IServiceProvider sp = GetServiceProvider(project);

            string[] outputs = ProjectHelper.GetProjectOutputsFast(sp, hier) ?? ProjectHelper.GetProjectOutputsSlow(iproj);

            if(outputs == null || outputs.Length == 0) {
                return null;
            }

            return outputs[0];
        }

        /// <summary>
        /// Wraps the project's DTE object as an OLE service provider, from which the
        /// DynamicTypeService and output lookups are taken.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Inherited from the previous code version.")]
        [SuppressMessage("Microsoft.Design", "CA2201:DoNotRaiseReservedExceptionTypes", Justification = "Inherited from the previous code version.")]
        static IServiceProvider GetServiceProvider(Project project) {
            return new ServiceProvider((Microsoft.VisualStudio.OLE.Interop.IServiceProvider)project.DTE);
        }
    }
    /// <summary>
    /// Locates package folders by several means and loads an assembly from their lib folder; also
    /// installs and uninstalls packages through the Visual Studio NuGet services.
    /// </summary>
    internal class NugetPackagesHelper {
        Project project;
        IDesignerHost designerHost;
        Func<string, Assembly> resovleAssemblyFunc;
        public NugetPackagesHelper(Project project, IDesignerHost designerHost) 
            : this(project, designerHost, null) { }
        /// <summary>
        /// Installed packages with these ids give a known install path from which the
        /// system.drawing.common folder is derived in GetPackagePath.
        /// </summary>
        readonly string[] reportingPackageNames = new string[] { "DevExpress.Reporting.Core", "DevExpress.AspNetCore.Reporting" };
        readonly string systemDrawingCommonPackageName = "system.drawing.common";
        readonly string systemDrawingCommonPackageVersion = "4.5.0";
        public NugetPackagesHelper(Project project, IDesignerHost designerHost, Func<string, Assembly> resovleAssembly) {
            this.project = project;
            this.designerHost = designerHost;
            this.resovleAssemblyFunc = resovleAssembly;
        }
        /// <summary>
        /// Any exception in the lookup chain is swallowed and reported as null.
        /// </summary>
        public Assembly GetCompatibleAssembly(string assmeblyName) {
            try {
                return GetCompatibleAssemblyCore(assmeblyName);
            } catch {
            }
            return null;
        }
        Assembly GetCompatibleAssemblyCore(string assmeblyName) {
            string fileName = assmeblyName.Split(',')[0];
            return
                LoadPackageAssemblyByPackagePath(fileName, GetPackagePath(fileName)) ??
                LoadPackageAssemblyByPackagePath(fileName, FindNugetPackageLocal(fileName)) ??
                LoadPackageAssemblyByPackagePath(fileName, GetReferencePath(fileName)) ??
                LoadPackageAssemblyByPackagePath(fileName, LoadNugetPackageIntoNugetCache(fileName));

        }
        /// <summary>
        /// Looks inside the lib subfolder of a package root, preferring the DLL in a net4x folder
        /// and using the netstandard2.0 one only when the first is absent.
        /// </summary>
        Assembly LoadPackageAssemblyByPackagePath(string packageName, string packagePath) {
            if (string.IsNullOrWhiteSpace(packagePath))
                return null;
            packagePath = Path.Combine(packagePath, "lib");
            DirectoryInfo libFolder = new DirectoryInfo(packagePath);
            Regex dirNet4xPattern = new Regex(@"net4\d+", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex dirNetstandardPattern = new Regex(@"netstandard2\.0", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            // EnumerateDirectories throws when lib does not exist; that exception reaches
            // GetCompatibleAssembly, which returns null.
            var net4xFolders = Directory.EnumerateDirectories(packagePath).Where(x => dirNet4xPattern.IsMatch(x));
            var listNetstandardFolder = Directory.EnumerateDirectories(packagePath).Where(x => dirNetstandardPattern.IsMatch(x));
            string net40FolderPath = net4xFolders.FirstOrDefault();
            string netstandardFolderPath = listNetstandardFolder.FirstOrDefault();
            string packageFullName = Path.Combine(net40FolderPath ?? "", packageName + ".dll");
            string netstandardFullName = Path.Combine(netstandardFolderPath ?? "", packageName + ".dll");
            // With no matching folder the combined path is just the file name, which normally does
            // not exist, so the next candidate is checked.
            if(!File.Exists(packageFullName)) {
                if(!File.Exists(netstandardFullName))
                    return null;
                return LoadNetStandardAssembly(netstandardFullName);
            }
            return SafeTypeResolver.GetOrLoadAssemblyFile(packageFullName, throwOnError: false);
        }
        /// <summary>
        /// Returns the install path of an installed package whose id matches, ignoring case. Null
        /// is returned when the component model, project or export provider is missing.
        /// </summary>
        public string GetPackagePath(string packageName) {
            var componentModel = designerHost?.GetService(typeof(SComponentModel)) as IComponentModel;
            var exportProvider = componentModel?.DefaultExportProvider;
            if(componentModel == null || project == null || exportProvider == null) return null;
            var installerServices = new VsPackageInstallerServicesAccessor(exportProvider);
            var installedPackages = installerServices.GetInstalledPackages();
            string reportingPackagePath = null;
            foreach(var package in installedPackages) {
                if(string.Equals(package.Id, packageName, StringComparison.InvariantCultureIgnoreCase)) {
                    return package.InstallPath;
                }
                // When several reporting packages are installed, the last one enumerated supplies
                // the path.
                if(reportingPackageNames.Any(x => string.Equals(package.Id, x, StringComparison.InvariantCultureIgnoreCase))) {
                    reportingPackagePath = package.InstallPath;
                }
            }
            // For system.drawing.common only, a path is derived next to the reporting package:
            // from .../packages/reporting-id/ver it becomes
            // .../packages/system.drawing.common/4.5.0, and is used only if that folder exists.
            if(!string.IsNullOrWhiteSpace(reportingPackagePath) && string.Equals(packageName, systemDrawingCommonPackageName, StringComparison.InvariantCultureIgnoreCase)) {
                string packagePath = Path.Combine(new string[] { reportingPackagePath, "..", "..", systemDrawingCommonPackageName, systemDrawingCommonPackageVersion });//taking standard path 

                if(!Directory.Exists(packagePath)) return null;
                return packagePath;
            }
            return null;
        }
        /// <summary>
        /// Finds a project reference with the same name and goes two levels up from its file's
        /// folder, so root/lib/net461/X.dll gives root, which LoadPackageAssemblyByPackagePath
        /// extends with lib.
        /// </summary>
        public string GetReferencePath(string packageName) {
            if (project == null)
                return null;
            VSProject vsproject = (VSProject)project.Object;
            foreach (Reference reference in vsproject.References) {
                if (string.Equals(reference.Name, packageName, StringComparison.InvariantCultureIgnoreCase)) {
                    return Path.Combine(Path.GetDirectoryName(reference.Path), "..", "..");
                }
            }
            return null;
        }
        /// <summary>
        /// Prefers the designer's DynamicTypeService to load the file and falls back to loading it
        /// directly when no designer host or service is available.
        /// </summary>
        Assembly LoadNetStandardAssembly(string path) {
            Assembly assembly = null;
            var dts = designerHost?.GetService(typeof(DynamicTypeService)) as DynamicTypeService;
            if(dts != null)
                assembly = dts.CreateDynamicAssembly(path);
            else
                assembly = SafeTypeResolver.GetOrLoadAssemblyFile(path, throwOnError: false);
            return assembly;
        }
        /// <summary>
        /// Looks for the package under the NuGet global packages folder and returns the subfolder
        /// that sorts last in descending string order, or null if the package folder is absent.
        /// </summary>
        public string FindNugetPackageLocal(string packageName) {
            var folder = GetNugetGlobalPackagesFolder(LoadAssembly);
            if(folder == null) return null;
            folder = Path.Combine(folder, packageName);
            if(Directory.Exists(folder)) {
                return Directory.EnumerateDirectories(folder).OrderByDescending(x => x).FirstOrDefault();
            }
            return null;
        }
        /// <summary>
        /// Calls NuGet.Configuration through reflection: Settings.LoadDefaultSettings with a null
        /// root, then SettingsUtility.GetGlobalPackagesFolder with those settings. Null is returned
        /// when no loader is given, the assembly or either type is missing, or any call throws.
        /// </summary>
        internal static string GetNugetGlobalPackagesFolder(Func<string, Assembly> getAssemblyFunc = null) {
            try {
                if(getAssemblyFunc == null) return null;
                var asm = getAssemblyFunc("NuGet.Configuration");
                if(asm == null) return null;
                var settsType = SafeTypeResolver.GetKnownType(asm, "NuGet.Configuration.Settings", throwOnError: false);
                var settsUtilityType = SafeTypeResolver.GetKnownType(asm, "NuGet.Configuration.SettingsUtility", throwOnError: false);
                if(settsType == null || settsUtilityType == null) return null;

                var settings = settsType.InvokeMember("LoadDefaultSettings", BindingFlags.InvokeMethod, Type.DefaultBinder, null, new object[] { null });
                var folder = (string)settsUtilityType.InvokeMember("GetGlobalPackagesFolder", BindingFlags.InvokeMethod, Type.DefaultBinder, null, new object[] { settings });
                return folder;
            } catch { }
            return null;
        }
        /// <summary>
        /// Shows a wait cursor while installing into the project and writes the outcome to the
        /// Visual Studio output window; returns false when required services are missing or
        /// installation throws.
        /// </summary>
        public bool InstallNugetPackage(string packageName, string packageVersion = null, string source = "nuget.org") {
            VSOutputService outputService = new VSOutputService(project.DTE as DTE2);
            try {
                Cursor.Current = Cursors.WaitCursor;
                var componentModel = designerHost?.GetService(typeof(SComponentModel)) as IComponentModel;
                var exportProvider = componentModel?.DefaultExportProvider;
                if(componentModel == null || project == null || exportProvider == null) return false;
                var packageInstaller = new VsPackageInstallerInterfaceAccessor(exportProvider);
                // A null source and false for ignoring dependencies are passed to the installer.
                packageInstaller.InstallPackage(null, project, packageName, packageVersion, false);
                outputService.OutputString(packageName + " successfully installed\r\n");

            } catch(Exception ex) {
                // The inner exception's message is preferred because it usually holds the
                // installer's actual error.
                outputService.OutputString((ex.InnerException ?? ex).Message + "\r\n");
                return false;
            } finally {
                // The cursor is reset in finally so it is restored on success, early return and
                // failure alike.
                Cursor.Current = Cursors.Default;
            }
            return true;
        }
        /// <summary>
        /// Returns true only when the uninstall call completes; missing services or any exception
        /// give false.
        /// </summary>
        public bool UninstallNugetPackage(string packageName) {
            try {
                var componentModel = designerHost?.GetService(typeof(SComponentModel)) as IComponentModel;
                var exportProvider = componentModel?.DefaultExportProvider;
                if(componentModel == null || project == null || exportProvider == null) return false;
                var packageUninstaller = new VsPackageUninstallerInterfaceAccessor(exportProvider);
                packageUninstaller.UninstallPackage(project, packageName, false);
                return true;
            } catch { }
            return false;
        }
        string LoadNugetPackageIntoNugetCache(string packageName) {
            return null;
        }
        /// <summary>
        /// Tries a partial-name load first and uses the resolver delegate given to the constructor
        /// only when that returns null.
        /// </summary>
        Assembly LoadAssembly(string name) {
            Assembly asm = DevExpress.Data.Utils.Helpers.LoadWithPartialName(name, false);
            if(asm == null) {
                if(resovleAssemblyFunc == null) return null;
                asm = resovleAssemblyFunc(name);
            }
            return asm;
        }
    }
    class VSDesignerLogManagerHelper {
        /// <summary>
        /// Creates a file log provider writing to the designer log file for this id and returns its
        /// logger for a null name.
        /// </summary>
        public static ILog GetLogger(string designerId) {
            var manager = new FileLogProvider();
            manager.InitializeLogger(ExternalDesignerToolLauncherBase<IDesignerClient, IDesignerServer, IDesignerServerWrapper>.VSDesignerLogFile(designerId));
            return manager.GetLogger(null);
        }
    }
    public class VSLocalization {
        /// <summary>
        /// Reads the string through reflection from the Visual Studio design assembly's SR type. If
        /// anything in that chain fails, including a missing assembly or type, two known ids get
        /// fixed captions and every other id gets an empty string.
        /// </summary>
        public static string GetString(string id) {
            try {
                var designerAsm = SafeTypeResolver.GetOrLoadAssembly("Microsoft.VisualStudio.Design, Version=15.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", throwOnError: false);
                var sr = SafeTypeResolver.GetKnownType(designerAsm, "Microsoft.VisualStudio.Design.SR", throwOnError: false);
                var mi = sr.GetMethod("GetString", new Type[] { typeof(string) });
                return (string)mi.Invoke(null, new object[] { id });
            } catch {
                if(id == "DesignerLoader_Caption")
                    return "[Designer]";
                if(id == "DesignerLoader_ReadOnly")
                    return "[Read Only]";
            }
            return "";
        }
    }
}
