/*
 * Builds a type catalog from plain DesignerTypeInfo records, grouping them by assembly into
 * CRRemoteAssemblyInfo objects that hold CRRemoteTypeInfo entries. The assembly list is built on
 * first read of Assemblies and then cached; every query and enumeration goes through that cached
 * list. Each type entry turns into a real Type only when asked, by passing its assembly-qualified
 * name to the ITypeResolutionService from the service provider. CRToolboxManagerExtension allows a
 * toolbox item when its own item list or a wrapped service of the same base type allows it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using DevExpress.DataAccess.Wizard.Native;
using DevExpress.Entity.ProjectModel;
using DevExpress.Utils.Extensions;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRRemoteProjectTypes : IProjectTypes {
        readonly DesignerTypeInfo[] types;
        readonly IServiceProvider serviceProvider;
        /// <summary>
        /// Stays null until Assemblies is first read. After that it is reused and never rebuilt, so
        /// changes to the types array do not show up later.
        /// </summary>
        List<IDXAssemblyInfo> assemblies;

        public IEnumerable<IDXAssemblyInfo> Assemblies {
            get {
                return assemblies = assemblies ?? GetAssemblies();
            }
        }
        public string ProjectAssemblyName { get; }
        /// <summary>
        /// Not cached itself: each read scans the cached assemblies and returns the first one
        /// flagged as the project assembly, or null when none is flagged.
        /// </summary>
        public IDXAssemblyInfo ProjectAssembly {
            get {
                return GetProjectAssembly();
            }
        }

        public CRRemoteProjectTypes(string projectAssemblyName, DesignerTypeInfo[] types, IServiceProvider serviceProvider) {
            this.ProjectAssemblyName = projectAssemblyName;
            this.types = types;
            this.serviceProvider = serviceProvider;
        }

        List<IDXAssemblyInfo> GetAssemblies() {
            List<IDXAssemblyInfo> result = new List<IDXAssemblyInfo>();

            // Null records and records without assembly info are skipped. A null types array gives
            // an empty list. The comparer decides which records count as the same assembly, so
            // each group becomes one CRRemoteAssemblyInfo whose constructor adds every type and
            // sets its Assembly back-reference.
            types?.Where(x => x?.AssemblyInfo != null).ToList().GroupBy(x => x.AssemblyInfo, DesignerAssemblyInfo.Comparer.Instance).ForEach(g => {
                var typeInfos = g.Select(t => new CRRemoteTypeInfo(t, x => ResolveType(x)));
                CRRemoteAssemblyInfo info = new CRRemoteAssemblyInfo(g.Key, typeInfos);
                result.Add(info);
            });
            return result;
        }

        /// <summary>
        /// The service is looked up on every call. Without an ITypeResolutionService this returns
        /// null, which CRRemoteTypeInfo.ResolveType leaves uncached, so later calls try again.
        /// </summary>
        Type ResolveType(string typeName) {
            ITypeResolutionService svc = serviceProvider.GetService<ITypeResolutionService>();
            if (svc == null)
                return null;
            return svc.GetType(typeName);
        }

        IDXAssemblyInfo GetProjectAssembly() {
            return Assemblies.FirstOrDefault(ai => ai.IsProjectAssembly);
        }

        /// <summary>
        /// Builds a fresh DXTypeInfo on every call and does not search the cached assemblies.
        /// </summary>
        public IDXTypeInfo GetExistingOrCreateNew(Type type) {
            return new DXTypeInfo(type);
        }

        public IEnumerable<IDXTypeInfo> GetTypes(Func<IDXTypeInfo, bool> filter) {
            // A null filter gives an empty result rather than every type.
            if(!Assemblies.Any() || filter == null)
                return Enumerable.Empty<IDXTypeInfo>();
            return Assemblies.SelectMany(x => x.TypesInfo.Where(filter));
        }

        public IEnumerable<IDXAssemblyInfo> GetTypesPerAssembly(Func<IDXTypeInfo, bool> filter) {
            if(!Assemblies.Any() || filter == null)
                return Enumerable.Empty<IDXAssemblyInfo>();
            // Select is lazy, so each enumeration creates new DXAssemblyInfo wrappers. Assemblies
            // with no matching types still appear, just empty.
            return Assemblies.Select(assembly => {
                var res = new DXAssemblyInfo(assembly);
                res.AddRange(assembly.TypesInfo.Where(filter));
                return res;
            });
        }

        IEnumerator<IDXAssemblyInfo> IEnumerable<IDXAssemblyInfo>.GetEnumerator() {
            return Assemblies.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return Assemblies.GetEnumerator();
        }
    }
    
    class CRRemoteTypeInfo : IDXTypeInfoEx {
        readonly Func<string, Type> resolveType;
        private Type type;
        public string NamespaceName { get; }
        public string Name { get; }
        public string FullName { get; }
        public IDXAssemblyInfo Assembly { get; set; }
        public bool IsHighlighted { get; }
        public bool IsVisible { get; }
        public bool IsSolutionType { get; }
        public string DeclaringTypeFullName { get; }
        public bool IsGenericTypeDefinition { get; }
        public bool IsEnum { get; }
        public bool IsNested { get; }
        public bool IsInterface { get; }
        public bool IsAbstract { get; }
        public bool IsSealed { get; }
        public bool IsEFContext { get; }
        public bool IsXPObject { get; }
        public CRRemoteTypeInfo(DesignerTypeInfo typeInfo, Func<string, Type> resolveType) {
            this.FullName = typeInfo.FullName;
            this.NamespaceName = typeInfo.Namespace;
            // When there is a namespace, the namespace and one separator character are cut off the
            // front. For example, FullName "A.B.Outer+Inner" with namespace "A.B" gives
            // Substring(4), which is "Outer+Inner".
            if(string.IsNullOrEmpty(typeInfo.Namespace))
                this.Name = this.FullName;
            else
                this.Name = FullName.Substring(NamespaceName.Length + 1);
            this.IsSolutionType = typeInfo.IsSolutionType;
            this.IsVisible = typeInfo.IsVisible;
            this.IsHighlighted = typeInfo.IsHighlighted;
            this.DeclaringTypeFullName = typeInfo.DeclaringTypeFullName;
            this.IsGenericTypeDefinition = typeInfo.IsGenericTypeDefinition;
            this.IsEnum = typeInfo.IsEnum;
            this.IsNested = typeInfo.IsNested;
            this.IsInterface = typeInfo.IsInterface;
            this.IsAbstract = typeInfo.IsAbstract;
            this.IsSealed = typeInfo.IsSealed;
            this.IsEFContext = typeInfo.IsEFContext;
            this.IsXPObject = typeInfo.IsXPObject;
            this.resolveType = resolveType;
        }
        /// <summary>
        /// Copies every property, including Assembly and the resolver delegate, but not the cached
        /// Type. A copy resolves again on its own first call.
        /// </summary>
        protected CRRemoteTypeInfo(CRRemoteTypeInfo typeInfo) {
            this.FullName = typeInfo.FullName;
            this.NamespaceName = typeInfo.NamespaceName;
            this.Name = typeInfo.Name;
            this.IsSolutionType = typeInfo.IsSolutionType;
            this.IsVisible = typeInfo.IsVisible;
            this.IsHighlighted = typeInfo.IsHighlighted;
            this.DeclaringTypeFullName = typeInfo.DeclaringTypeFullName;
            this.IsGenericTypeDefinition = typeInfo.IsGenericTypeDefinition;
            this.IsEnum = typeInfo.IsEnum;
            this.IsNested = typeInfo.IsNested;
            this.IsInterface = typeInfo.IsInterface;
            this.IsAbstract = typeInfo.IsAbstract;
            this.IsSealed = typeInfo.IsSealed;
            this.IsEFContext = typeInfo.IsEFContext;
            this.IsXPObject = typeInfo.IsXPObject;
            this.Assembly = typeInfo.Assembly;
            this.resolveType = typeInfo.resolveType;
        }
        public Type ResolveType() {
            if(type != null)
                return type;
            string typeName = FullName + ", " + Assembly.AssemblyFullName;
            return type = resolveType(typeName);
        }
    }

    class CRRemoteAssemblyInfo : HasTypesCacheBase, IDXAssemblyInfoEx {
        /// <summary>
        /// One options object is shared by every assembly info.
        /// </summary>
        static readonly ResourceOptions resourceOptions = new ResourceOptions(false, null);
        readonly Version version;
        public bool IsHighlighted { get; }
        public Version Version { get { return version; } }
        public string AssemblyFullName { get; }
        public bool IsProjectAssembly { get; }
        public IResourceOptions ResourceOptions { get { return resourceOptions; } }
        public bool IsSolutionAssembly { get; }
        public string Name { get; }

        public CRRemoteAssemblyInfo(DesignerAssemblyInfo info, IEnumerable<IDXTypeInfo> types) {
            this.Name = info.Name;
            this.AssemblyFullName = info.AssemblyFullName;
            this.IsProjectAssembly = info.IsProjectAssembly;
            this.IsSolutionAssembly = info.IsSolutionAssembly;

            // A version string that is null or cannot be parsed falls back to new Version(), which
            // is 0.0.
            if(!Version.TryParse(info.Version, out version))
                version = new Version();
            if(types != null) {
                types.ForEach(Add);
            }
        }

        /// <summary>
        /// The type is stored first and then pointed back at this assembly. ResolveType needs that
        /// back-reference to build the assembly-qualified name.
        /// </summary>
        public override void Add(IDXTypeInfo typeInfo) {
            base.Add(typeInfo);
            typeInfo.Assembly = this;
        }
    }

    public class CRToolboxManagerExtension : CRToolboxManagerExtensionBase {
        readonly Func<IServiceProvider> getServiceProvider;
        System.Drawing.Design.ToolboxItem[] currentToolboxItems;
        CRToolboxManagerExtensionBase wrappedService;

        /// <summary>
        /// Looked up on each access. It is null when the provider function returns null or has no
        /// ILog.
        /// </summary>
        ILog log { get { return getServiceProvider()?.GetService(typeof(ILog)) as ILog; } }

        public CRToolboxManagerExtensionBase WrappedService {
            get { return wrappedService; }
            set {
                // IsAllowed delegates to the wrapped service, so wrapping another instance of this
                // class could chain or loop. Such a value is logged and rejected, and the previous
                // wrapped service stays in place.
                if (value != null && value is CRToolboxManagerExtension) {
                    string msg = "Wrapped service cannot be type " + typeof(CRToolboxManagerExtension).Name;
                    log.Error(msg);
                    return;
                }
                wrappedService = value;
            }
        }
        public string ProjectPath { get; set; }
        VSCore.IDesignerServerWrapper GetRemoteDesignerService() {
            return (getServiceProvider()?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher)?.ExternalDesignerToolWrapper;
        }
        public CRToolboxManagerExtension(Func<IServiceProvider> getServiceProvider) {
            this.getServiceProvider = getServiceProvider;
        }
        /// <summary>
        /// The item is allowed if either check passes. An exception is logged and stops any
        /// remaining check, and whatever results were already set are still combined.
        /// </summary>
        public override bool IsAllowed(System.Drawing.Design.ToolboxItem toolbox, EnvDTE.ProjectItem projectItem) {
            bool isAllowed = false;
            bool isAllowedByOriginalService = false;

            try {
                if(currentToolboxItems != null) {
                    isAllowed = currentToolboxItems.Any(x => x.TypeName == toolbox.TypeName);
                }

                // A missing wrapped service counts as not allowed.
                isAllowedByOriginalService = WrappedService?.IsAllowed(toolbox, projectItem) ?? false;
            }
            catch(Exception e) {
                log?.Error($"CRToolboxManagerExtension IsAllowed ERROR {e}");
            }
            return isAllowed || isAllowedByOriginalService;
        }
    }
}
