// Stand-in for DevExpress' Visual Studio integration layer (VisualStudioInterop, Design.VSIntegration, Utils.Design, template gallery, project model): plain, state only; project queries read EnvDTE.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using EnvDTE;
using EnvDTE80;

namespace DevExpress.VisualStudioInterop.Base {
    public interface IProject {
        ProjectTools Tools { get; }
        Properties Properties { get; }
        ConfigurationManager ConfigurationManager { get; }
        object Unwrap();
    }
    public interface IProjectItem { Properties Properties { get; } object Unwrap(); }
    public interface IHierarchy { T As<T>() where T : class; }
    public class ProjectTools {
        readonly Project project;
        public ProjectTools(Project project) { this.project = project; }
        string Kind => project?.Kind ?? string.Empty;
        public bool IsWebProject => string.Equals(Kind, "{E24C65DC-7377-472B-9ABA-BC803B73C61A}", StringComparison.OrdinalIgnoreCase);
        public bool IsWebApplication => Helpers.ProjectHelper.GetPropertyValue(VisualStudioInterop.GetProject(project), "WebApplication.StartWebServerOnDebug") != null;
        public bool IsWinProject => Equals(Helpers.ProjectHelper.GetPropertyValue(VisualStudioInterop.GetProject(project), "OutputType")?.ToString(), "0");
        public bool IsWpfProject => Helpers.ProjectHelper.IsReferenceExists(VisualStudioInterop.GetProject(project), "PresentationFramework");
    }
    class ProjectWrapper : IProject {
        readonly Project project;
        public ProjectWrapper(Project project) { this.project = project; Tools = new ProjectTools(project); }
        public ProjectTools Tools { get; }
        public Properties Properties => project?.Properties;
        public ConfigurationManager ConfigurationManager => project?.ConfigurationManager;
        public object Unwrap() => project;
    }
    class ProjectItemWrapper : IProjectItem {
        readonly ProjectItem item;
        public ProjectItemWrapper(ProjectItem item) { this.item = item; }
        public Properties Properties => item?.Properties;
        public object Unwrap() => item;
    }
    class HierarchyWrapper : IHierarchy {
        readonly object hierarchy;
        public HierarchyWrapper(object hierarchy) { this.hierarchy = hierarchy; }
        public T As<T>() where T : class => hierarchy as T;
    }
    public static class VisualStudioInterop {
        public static IProject GetProject(Project project) => new ProjectWrapper(project);
        public static IProjectItem GetProjectItem(ProjectItem item) => new ProjectItemWrapper(item);
        public static IHierarchy GetHierarchy(IProject project) {
            var dte = (project?.Unwrap() as Project)?.DTE;
            var sp = dte as Microsoft.VisualStudio.OLE.Interop.IServiceProvider;
            if(sp == null) return null;
            var solution = new Microsoft.VisualStudio.Shell.ServiceProvider(sp).GetService(typeof(Microsoft.VisualStudio.Shell.Interop.SVsSolution)) as Microsoft.VisualStudio.Shell.Interop.IVsSolution;
            if(solution == null || solution.GetProjectOfUniqueName(((Project)project.Unwrap()).UniqueName, out var hierarchy) != 0) return null;
            return new HierarchyWrapper(hierarchy);
        }
    }
    public static class ReportTypesProvider {
        public static List<string> GetTypeNames(ProjectItems items) {
            var result = new List<string>();
            foreach(ProjectItem item in items ?? (IEnumerable)new object[0]) {
                try { Collect(item.FileCodeModel?.CodeElements, result); } catch(Exception) { }
                if(item.ProjectItems != null) result.AddRange(GetTypeNames(item.ProjectItems));
            }
            return result;
        }
        static void Collect(CodeElements elements, List<string> result) {
            foreach(CodeElement element in elements ?? (IEnumerable)new object[0]) {
                if(element is CodeNamespace ns) Collect(ns.Members, result);
                else if(element is CodeClass cls && cls.get_IsDerivedFrom("DevExpress.XtraReports.UI.XtraReport")) result.Add(cls.FullName);
            }
        }
    }
    public static class VSVersions {
        public static Version GetVersion(IServiceProvider serviceProvider) {
            var dte = serviceProvider?.GetService(typeof(DTE)) as DTE;
            return Version.TryParse(dte?.Version, out var v) ? v : new Version(17, 0);
        }
    }
    public static class ProjectItemExtensions {
        public static Window GetDesignWindow(this ProjectItem item) => item?.Document?.ActiveWindow;
    }
    public interface ICommandTargetOleInterop {
        int Exec(ref Guid pguidCmdGroup, int nCmdID, int nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut);
        int QueryStatus(ref Guid pguidCmdGroup, int cCmds, object prgCmds, IntPtr pCmdText);
    }
    public interface ICommandBarButton { bool BeginGroup { get; set; } string Caption { get; set; } }
    public interface ICommandBarControls { ICommandBarButton AddButton(string caption); }
}
namespace DevExpress.VisualStudioInterop.Base.Helpers {
    public static class ProjectHelper {
        public static IProject GetActiveProject(IServiceProvider serviceProvider) {
            var dte = serviceProvider?.GetService(typeof(DTE)) as DTE;
            Project project = null;
            try { project = (dte?.ActiveSolutionProjects as object[])?.FirstOrDefault() as Project; } catch { }
            return VisualStudioInterop.GetProject(project);
        }
        public static object GetPropertyValue(IProject project, string name) => project?.Properties.GetPropertyValue(name);
        public static string GetDefaultNamespace(IProject project) => (GetPropertyValue(project, "DefaultNamespace") ?? GetPropertyValue(project, "RootNamespace")) as string;
        public static string GetAssemblyName(IProject project) => GetPropertyValue(project, "AssemblyName") as string;
        public static string GetOutputPath(IProject project) {
            var dir = GetPropertyValue(project, "FullPath") as string;
            var output = project?.ConfigurationManager?.ActiveConfiguration?.Properties.GetPropertyValue("OutputPath") as string;
            return dir == null || output == null ? null : Path.Combine(dir, output);
        }
        public static string[] GetProjectOutputsSlow(IProject project) {
            var dir = GetOutputPath(project);
            var file = GetPropertyValue(project, "OutputFileName") as string;
            return dir == null || file == null ? new string[0] : new[] { Path.Combine(dir, file) };
        }
        public static string[] GetProjectOutputsFast(IServiceProvider serviceProvider, IHierarchy hierarchy) => null;
        public static List<string> GetOutputDepsJsonPaths(IProject project) {
            var dir = GetOutputPath(project);
            return dir != null && Directory.Exists(dir) ? Directory.GetFiles(dir, "*.deps.json").ToList() : new List<string>();
        }
        static IEnumerable References(IProject project) => ((project?.Unwrap() as Project)?.Object as VSLangProj.VSProject)?.References ?? (IEnumerable)new object[0];
        public static bool IsReferenceExists(IProject project, string name) => References(project).Cast<VSLangProj.Reference>().Any(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase));
        public static void EnsureAssemblyReference(IProject project, string assemblyName, bool copyLocal) {
            var vsProject = (project?.Unwrap() as Project)?.Object as VSLangProj.VSProject;
            if(vsProject == null || IsReferenceExists(project, new AssemblyName(assemblyName).Name)) return;
            vsProject.References.Add(assemblyName).CopyLocal = copyLocal;
        }
    }
    public class AssemblyResolver {
        public AssemblyResolver(Project project) { Project = project; }
        protected Project Project { get; }
        public static Assembly FindInCurrentDomain(string name) {
            var shortName = new AssemblyName(name).Name;
            return AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.FullName == name) ?? AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == shortName);
        }
        public Assembly ResolveAssembly(string assemblyName) { try { return ResolveAssemblyCore(assemblyName); } catch { return null; } }
        protected virtual Assembly ResolveAssemblyCore(string assemblyName) {
            var found = FindInCurrentDomain(assemblyName);
            if(found != null) return found;
            var path = GetReferencedAssemblyPath(assemblyName);
            return path != null && File.Exists(path) ? Assembly.LoadFrom(path) : null;
        }
        protected virtual string GetReferencedAssemblyPath(string fullAssemblyName) {
            var name = new AssemblyName(fullAssemblyName).Name;
            var refs = (Project?.Object as VSLangProj.VSProject)?.References?.Cast<VSLangProj.Reference>() ?? Enumerable.Empty<VSLangProj.Reference>();
            return refs.FirstOrDefault(r => string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))?.Path;
        }
    }
    public static class PropertiesExtensions {
        public static object GetPropertyValue(this Properties properties, string name) {
            if(properties == null) return null;
            try { return properties.Item(name)?.Value; } catch { return null; }
        }
    }
}
namespace DevExpress.VisualStudioInterop.Base.Utility {
    public static class ProjectExtensions {
        public static IProject GetProject(this Project project) => VisualStudioInterop.GetProject(project);
    }
}
namespace DevExpress.Utils.Design {
    public static class ProjectHelper {
        public static bool IsWebProject(IServiceProvider serviceProvider) => VisualStudioInterop.Base.Helpers.ProjectHelper.GetActiveProject(serviceProvider).Tools.IsWebProject;
        public static Version GetDxVersion(Project project, out string error) {
            error = null;
            var name = DTEHelper.GetProjectReferencesNames(VisualStudioInterop.Base.VisualStudioInterop.GetProject(project)).FirstOrDefault(x => x.StartsWith("DevExpress.") && x.Contains(".v"));
            if(name == null) return null;
            var v = name.Substring(name.IndexOf(".v") + 2).Split('.');
            return v.Length >= 2 && int.TryParse(v[0], out var major) && int.TryParse(v[1], out var minor) ? new Version(major, minor) : null;
        }
        public static bool IsAnotherDxVersionReferenced(Project project, ref string version, bool checkNuGet) {
            var v = GetDxVersion(project, out _);
            if(v == null) return false;
            version = v.ToString();
            return v != new Version(23, 2);
        }
        public static bool IsInClientProfile(Project project) => (VisualStudioInterop.Base.Helpers.ProjectHelper.GetPropertyValue(VisualStudioInterop.Base.VisualStudioInterop.GetProject(project), "TargetFrameworkMoniker") as string)?.Contains("Profile=Client") == true;
    }
    public static class DTEHelper {
        public static IEnumerable<string> GetProjectReferencesNames(VisualStudioInterop.Base.IProject project) =>
            (((project?.Unwrap() as Project)?.Object as VSLangProj.VSProject)?.References?.Cast<VSLangProj.Reference>() ?? Enumerable.Empty<VSLangProj.Reference>()).Select(r => r.Name).ToArray();
    }
    public class InterfaceAccessor {
        readonly object instance;
        readonly Type interfaceType;
        public InterfaceAccessor(object instance, string interfaceName) {
            this.instance = instance;
            interfaceType = instance?.GetType().GetInterfaces().FirstOrDefault(x => x.FullName == interfaceName);
        }
        protected object InvokeMethod(string name, params object[] args) {
            var method = interfaceType?.GetMethod(name) ?? throw new MissingMethodException(name);
            return method.Invoke(instance, args);
        }
    }
    public class VSConnectionStringsService : Data.Entity.IConnectionStringsProvider {
        readonly IServiceProvider serviceProvider;
        public VSConnectionStringsService(IServiceProvider serviceProvider) { this.serviceProvider = serviceProvider; }
        public Data.Entity.IConnectionStringInfo[] GetConfigFileConnections() {
            var project = VisualStudioInterop.Base.Helpers.ProjectHelper.GetActiveProject(serviceProvider);
            var dir = VisualStudioInterop.Base.Helpers.ProjectHelper.GetPropertyValue(project, "FullPath") as string;
            var path = dir == null ? null : new[] { "app.config", "web.config" }.Select(x => Path.Combine(dir, x)).FirstOrDefault(File.Exists);
            if(path == null) return new Data.Entity.IConnectionStringInfo[0];
            var doc = System.Xml.Linq.XDocument.Load(path);
            return doc.Root?.Element("connectionStrings")?.Elements("add").Select(x => (Data.Entity.IConnectionStringInfo)new Data.Entity.ConnectionStringInfo { Name = (string)x.Attribute("name"), ProviderName = (string)x.Attribute("providerName"), RunTimeConnectionString = (string)x.Attribute("connectionString") }).ToArray() ?? new Data.Entity.IConnectionStringInfo[0];
        }
        public Data.Entity.IConnectionStringInfo GetConnectionStringInfo(string connectionName) => GetConfigFileConnections().FirstOrDefault(x => x.Name == connectionName);
    }
    public interface IDTEService { string[] GetClassesInfo(Type baseType, string[] ignoreClassNames); }
    public class DTEService : IDTEService {
        protected IDesignerHost Host { get; }
        public DTEService(IDesignerHost host) { Host = host; }
        public virtual string[] GetClassesInfo(Type baseType, string[] ignoreClassNames) {
            var discovery = Host?.GetService(typeof(ITypeDiscoveryService)) as ITypeDiscoveryService;
            return discovery == null ? new string[0] : discovery.GetTypes(baseType, false).Cast<Type>().Where(t => t != baseType).Select(t => t.FullName).Except(ignoreClassNames ?? new string[0]).ToArray();
        }
    }
}
namespace DevExpress.Utils.Design.NetCore {
    using System.Runtime.Serialization.Json;
    using System.Xml;
    using System.Xml.Linq;
    using DevExpress.Data.Entity;
    public class NetCoreConnectionStringsProvider : IConnectionStringsProvider {
        readonly IServiceProvider serviceProvider;
        public NetCoreConnectionStringsProvider(IServiceProvider serviceProvider) { this.serviceProvider = serviceProvider; }
        string SettingsPath {
            get {
                var project = VisualStudioInterop.Base.Helpers.ProjectHelper.GetActiveProject(serviceProvider);
                var dir = VisualStudioInterop.Base.Helpers.ProjectHelper.GetPropertyValue(project, "FullPath") as string;
                return dir == null ? null : Path.Combine(dir, "appsettings.json");
            }
        }
        XElement Load() {
            var path = SettingsPath;
            if(path == null || !File.Exists(path)) return new XElement("root", new XAttribute("type", "object"));
            using(var reader = JsonReaderWriterFactory.CreateJsonReader(File.ReadAllBytes(path), XmlDictionaryReaderQuotas.Max)) return XElement.Load(reader);
        }
        public IConnectionStringInfo[] GetConfigFileConnections() => Load().Element("ConnectionStrings")?.Elements()
            .Select(x => (IConnectionStringInfo)new ConnectionStringInfo { Name = x.Attribute("item")?.Value ?? x.Name.LocalName, RunTimeConnectionString = x.Value }).ToArray() ?? new IConnectionStringInfo[0];
        public IConnectionStringInfo GetConnectionStringInfo(string connectionName) => GetConfigFileConnections().FirstOrDefault(x => x.Name == connectionName);
        public void AddConnectionString(string name, string connectionString) {
            var path = SettingsPath;
            if(path == null) return;
            var root = Load();
            var section = root.Element("ConnectionStrings");
            if(section == null) root.Add(section = new XElement("ConnectionStrings", new XAttribute("type", "object")));
            section.Elements().Where(x => (x.Attribute("item")?.Value ?? x.Name.LocalName) == name).Remove();
            section.Add(new XElement(XmlConvert.EncodeLocalName(name), new XAttribute("type", "string"), connectionString));
            using(var stream = File.Create(path)) using(var writer = JsonReaderWriterFactory.CreateJsonWriter(stream, System.Text.Encoding.UTF8, true, true)) root.WriteTo(writer);
        }
    }
}
namespace DevExpress.Design.UI { class __Ns { } }
namespace DevExpress.Design.UI.SmartTags { class __Ns { } }
namespace DevExpress.Design.VSIntegration {
    public interface IVSToolWindow {
        bool IsValid { get; }
        void HostControl(Control control);
        void Hide(IServiceProvider serviceProvider);
        void CloseFrame(IServiceProvider serviceProvider);
        void ShowNoActivate(IServiceProvider serviceProvider);
    }
    public class VSDummyToolWindow : IVSToolWindow {
        public bool IsValid => false;
        public Control HostedControl { get; private set; }
        public void HostControl(Control control) => HostedControl = control;
        public void Hide(IServiceProvider serviceProvider) { }
        public void CloseFrame(IServiceProvider serviceProvider) => HostedControl = null;
        public void ShowNoActivate(IServiceProvider serviceProvider) { }
    }
    public interface IVSToolWindowService { IVSToolWindow Create(IServiceProvider serviceProvider, string caption, Guid toolWindowGuid); }
    public abstract class VSToolWindowBase : IVSToolWindow {
        protected VSToolWindowBase(IServiceProvider serviceProvider, string caption, Guid toolWindowGuid, string bitmapResourceName) { ServiceProvider = serviceProvider; Caption = caption; ToolWindowGuid = toolWindowGuid; BitmapResourceName = bitmapResourceName; }
        protected IServiceProvider ServiceProvider { get; }
        public string Caption { get; }
        public Guid ToolWindowGuid { get; }
        public string BitmapResourceName { get; }
        protected abstract Type ResFinderType { get; }
        protected abstract string RegistryKey { get; }
        public Control HostedControl { get; private set; }
        public bool Visible { get; private set; }
        public bool IsValid => ServiceProvider != null;
        public void HostControl(Control control) => HostedControl = control;
        public void Hide(IServiceProvider serviceProvider) => Visible = false;
        public void CloseFrame(IServiceProvider serviceProvider) { Visible = false; HostedControl = null; }
        public void ShowNoActivate(IServiceProvider serviceProvider) => Visible = true;
        public void ShowPersistently() => Visible = true;
        protected int ExecCore(ref Guid pguidCmdGroup, int nCmdID, int nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut) => (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_NOTSUPPORTED;
        protected int QueryStatusCore(ref Guid pguidCmdGroup, int cCmds, object prgCmds, IntPtr pCmdText) => (int)Microsoft.VisualStudio.OLE.Interop.Constants.OLECMDERR_E_NOTSUPPORTED;
    }
    public abstract class VSMenuItem {
        protected VSMenuItem(string caption, string bitmapResourceName) { Caption = caption; BitmapResourceName = bitmapResourceName; }
        public string Caption { get; }
        public string BitmapResourceName { get; }
        protected abstract Type ResFinderType { get; }
        protected VisualStudioInterop.Base.ICommandBarButton Button { get; private set; }
        protected virtual Image CreateImage() => null;
        protected virtual void Create(VisualStudioInterop.Base.ICommandBarControls parentCollection) => Button = parentCollection.AddButton(Caption);
        protected virtual void OnButtonClick() { }
    }
    public abstract class VSToolWindowMenuItem : VSMenuItem {
        protected VSToolWindowMenuItem(string caption, string bitmapResourceName, VSToolWindowBase toolWindow) : base(caption, bitmapResourceName) { ToolWindow = toolWindow; }
        public VSToolWindowBase ToolWindow { get; }
        protected override void OnButtonClick() => ToolWindow.ShowPersistently();
    }
    public class VSMenuService {
        readonly List<VSMenuItem> items = new List<VSMenuItem>();
        public IList<VSMenuItem> Items => items;
        public void RegisterMenuItem(VSMenuItem item) { if(!items.Any(x => x.Caption == item.Caption)) items.Add(item); }
    }
    public abstract class VSMenu : Data.Utils.IToolItem {
        protected VSMenu(string name, IServiceProvider serviceProvider) { Name = name; ServiceProvider = serviceProvider; }
        public string Name { get; }
        protected IServiceProvider ServiceProvider { get; }
        public bool Visible { get; private set; }
        public abstract Guid Kind { get; }
        public virtual void InitTool() { }
        public virtual void UpdateView() { }
        public virtual void Hide() => Visible = false;
        public virtual void Close() => Visible = false;
        public virtual void ShowNoActivate() => Visible = true;
        public virtual void ShowActivate() => Visible = true;
        public virtual void Dispose() { }
    }
}
namespace DevExpress.Projects.DXTemplateGallery {
    public static class DTEUtils {
        public static void RenameItem(ProjectItem item, string name) => item.Name = name;
        public static bool IsItemExist(ProjectItems items, string path, string name) => File.Exists(Path.Combine(path, name)) || items.Cast<ProjectItem>().Any(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
        public static bool IsVS2019OrHigher(DTE2 dte) => dte != null && Version.TryParse(dte.Version, out var v) && v.Major >= 16;
    }
}
namespace DevExpress.Projects.DXTemplateGallery.Utils {
    public static class SystemHelper {
        public static string NugetPackagesPath => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "DevExpress 23.2", "Components", "System", "Components", "Packages");
    }
}
namespace DevExpress.Entity.ProjectModel {
    public interface IResourceOptions { bool IsResourceAssembly { get; } string ResourceName { get; } }
    public class ResourceOptions : IResourceOptions {
        public ResourceOptions(bool isResourceAssembly, string resourceName) { IsResourceAssembly = isResourceAssembly; ResourceName = resourceName; }
        public bool IsResourceAssembly { get; }
        public string ResourceName { get; }
    }
    public interface IDXTypeInfo {
        string NamespaceName { get; }
        string Name { get; }
        string FullName { get; }
        IDXAssemblyInfo Assembly { get; set; }
        bool IsSolutionType { get; }
        Type ResolveType();
    }
    public interface IDXTypeInfoEx : IDXTypeInfo {
        bool IsHighlighted { get; }
        bool IsVisible { get; }
        string DeclaringTypeFullName { get; }
        bool IsGenericTypeDefinition { get; }
        bool IsEnum { get; }
        bool IsNested { get; }
        bool IsInterface { get; }
        bool IsAbstract { get; }
        bool IsSealed { get; }
        bool IsEFContext { get; }
        bool IsXPObject { get; }
    }
    public interface IDXAssemblyInfo {
        string Name { get; }
        string AssemblyFullName { get; }
        bool IsProjectAssembly { get; }
        bool IsSolutionAssembly { get; }
        Version Version { get; }
        IResourceOptions ResourceOptions { get; }
        IEnumerable<IDXTypeInfo> TypesInfo { get; }
    }
    public interface IDXAssemblyInfoEx : IDXAssemblyInfo { bool IsHighlighted { get; } }
    public abstract class HasTypesCacheBase {
        readonly List<IDXTypeInfo> types = new List<IDXTypeInfo>();
        public IEnumerable<IDXTypeInfo> TypesInfo => types;
        public virtual void Add(IDXTypeInfo typeInfo) => types.Add(typeInfo);
        public void AddRange(IEnumerable<IDXTypeInfo> items) { foreach(var item in items) Add(item); }
    }
    public class DXTypeInfo : IDXTypeInfo {
        readonly Type type;
        public DXTypeInfo(Type type) { this.type = type; }
        public string NamespaceName => type.Namespace;
        public string Name => type.Name;
        public string FullName => type.FullName;
        public IDXAssemblyInfo Assembly { get; set; }
        public bool IsSolutionType => false;
        public Type ResolveType() => type;
    }
    public class DXAssemblyInfo : HasTypesCacheBase, IDXAssemblyInfo {
        public DXAssemblyInfo(IDXAssemblyInfo source) { Name = source.Name; AssemblyFullName = source.AssemblyFullName; IsProjectAssembly = source.IsProjectAssembly; IsSolutionAssembly = source.IsSolutionAssembly; Version = source.Version; ResourceOptions = source.ResourceOptions; }
        public DXAssemblyInfo(Assembly assembly) { Name = assembly.GetName().Name; AssemblyFullName = assembly.FullName; Version = assembly.GetName().Version; }
        public string Name { get; }
        public string AssemblyFullName { get; }
        public bool IsProjectAssembly { get; }
        public bool IsSolutionAssembly { get; }
        public Version Version { get; }
        public IResourceOptions ResourceOptions { get; }
    }
    public interface IProjectTypes : IEnumerable<IDXAssemblyInfo> {
        IEnumerable<IDXAssemblyInfo> Assemblies { get; }
        string ProjectAssemblyName { get; }
        IDXAssemblyInfo ProjectAssembly { get; }
        IDXTypeInfo GetExistingOrCreateNew(Type type);
        IEnumerable<IDXTypeInfo> GetTypes(Func<IDXTypeInfo, bool> filter);
        IEnumerable<IDXAssemblyInfo> GetTypesPerAssembly(Func<IDXTypeInfo, bool> filter);
    }
    public interface ISolutionTypesProvider {
        IDXAssemblyInfo GetAssembly(string assemblyName);
        IProjectTypes ActiveProjectTypes { get; }
        IEnumerable<Type> GetTypes();
    }
    class ProjectTypes : IProjectTypes {
        readonly List<IDXAssemblyInfo> assemblies;
        public ProjectTypes(string projectAssemblyName, IEnumerable<IDXAssemblyInfo> assemblies) { ProjectAssemblyName = projectAssemblyName; this.assemblies = assemblies.ToList(); }
        public IEnumerable<IDXAssemblyInfo> Assemblies => assemblies;
        public string ProjectAssemblyName { get; }
        public IDXAssemblyInfo ProjectAssembly => assemblies.FirstOrDefault(x => x.Name == ProjectAssemblyName);
        public IDXTypeInfo GetExistingOrCreateNew(Type type) => GetTypes(x => x.FullName == type.FullName).FirstOrDefault() ?? new DXTypeInfo(type);
        public IEnumerable<IDXTypeInfo> GetTypes(Func<IDXTypeInfo, bool> filter) => assemblies.SelectMany(x => x.TypesInfo).Where(filter);
        public IEnumerable<IDXAssemblyInfo> GetTypesPerAssembly(Func<IDXTypeInfo, bool> filter) => assemblies.Select(a => { var r = new DXAssemblyInfo(a); r.AddRange(a.TypesInfo.Where(filter)); return (IDXAssemblyInfo)r; });
        public IEnumerator<IDXAssemblyInfo> GetEnumerator() => assemblies.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
    public class RuntimeSolutionTypesProvider : ISolutionTypesProvider {
        readonly Func<Assembly> getProjectAssembly;
        public RuntimeSolutionTypesProvider(Func<Assembly> getProjectAssembly) { this.getProjectAssembly = getProjectAssembly; }
        public IDXAssemblyInfo GetAssembly(string assemblyName) {
            var assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == assemblyName || a.FullName == assemblyName);
            return assembly == null ? null : new DXAssemblyInfo(assembly);
        }
        public IProjectTypes ActiveProjectTypes {
            get {
                var assembly = getProjectAssembly();
                if(assembly == null) return new ProjectTypes(null, new IDXAssemblyInfo[0]);
                var info = new DXAssemblyInfo(assembly);
                info.AddRange(assembly.GetExportedTypes().Select(t => (IDXTypeInfo)new DXTypeInfo(t) { Assembly = info }));
                return new ProjectTypes(info.Name, new[] { info });
            }
        }
        public IEnumerable<Type> GetTypes() => getProjectAssembly()?.GetExportedTypes() ?? new Type[0];
    }
}
namespace DevExpress.Design.Entity {
    using DevExpress.Entity.ProjectModel;
    public class DTESolutionTypesProvider : ISolutionTypesProvider {
        protected virtual IEnumerable<Type> GetTypes(VisualStudioInterop.Base.IProject project) => new Type[0];
        protected virtual IDXAssemblyInfo GetAssemblyCore(string assemblyName) => null;
        protected virtual IProjectTypes CreateProjectTypes(string activeProjectAssemblyName, IResourceOptions resourceOptions) =>
            new RuntimeSolutionTypesProvider(() => null).ActiveProjectTypes;
        protected IEnumerable<string> GetSolutionAssemblyFullNames() {
            var project = ActiveProject;
            var refs = ((project?.Unwrap() as Project)?.Object as VSLangProj.VSProject)?.References?.Cast<VSLangProj.Reference>() ?? Enumerable.Empty<VSLangProj.Reference>();
            return refs.Where(r => r.SourceProject != null).Select(r => r.Identity).ToArray();
        }
        protected virtual VisualStudioInterop.Base.IProject ActiveProject => null;
        public IDXAssemblyInfo GetAssembly(string assemblyName) => GetAssemblyCore(assemblyName);
        public IProjectTypes ActiveProjectTypes => CreateProjectTypes(VisualStudioInterop.Base.Helpers.ProjectHelper.GetAssemblyName(ActiveProject), new ResourceOptions(false, null));
        public IEnumerable<Type> GetTypes() => GetTypes(ActiveProject);
    }
}
