using System;
using System.CodeDom;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Data;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.Utils.Design;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Design.VSCore.Services;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CREventBindingService : EventBindingService {
        readonly ICodeDomAdapterProvider codeProvider;
        public CREventBindingService(IServiceProvider serviceProvider, ICodeDomAdapterProvider codeProvider) : base(serviceProvider) {
            this.codeProvider = codeProvider;
        }
        CodeTypeDeclaration TypeDeclaration { get { return codeProvider?.UserCodeAdapter?.TypeDeclaration; } }
        IEnumerable<CodeMemberMethod> Methods { get { return TypeDeclaration?.Members.OfType<CodeMemberMethod>() ?? Enumerable.Empty<CodeMemberMethod>(); } }
        static ParameterInfo[] GetParameters(EventDescriptor e) {
            return e.EventType.GetMethod("Invoke")?.GetParameters() ?? new ParameterInfo[0];
        }
        protected override string CreateUniqueMethodName(IComponent component, EventDescriptor e) {
            string baseName = (component.Site?.Name ?? component.GetType().Name) + "_" + e.Name;
            string name = baseName;
            for(int i = 1; Methods.Any(x => x.Name == name); i++)
                name = baseName + i;
            return name;
        }
        protected override ICollection GetCompatibleMethods(EventDescriptor e) {
            int count = GetParameters(e).Length;
            return Methods.Where(x => x.Parameters.Count == count).Select(x => x.Name).ToList();
        }
        protected override bool ShowCode() { return TypeDeclaration != null; }
        protected override bool ShowCode(int lineNumber) { return TypeDeclaration != null; }
        protected override bool ShowCode(IComponent component, EventDescriptor e, string methodName) {
            var type = TypeDeclaration;
            if(type == null)
                return false;
            if(!Methods.Any(x => x.Name == methodName)) {
                var method = new CodeMemberMethod { Name = methodName, Attributes = MemberAttributes.Private };
                foreach(var parameter in GetParameters(e))
                    method.Parameters.Add(new CodeParameterDeclarationExpression(parameter.ParameterType, parameter.Name));
                type.Members.Add(method);
            }
            return true;
        }
    }
    class CRAssemblyCacheService : IAssemblyCacheService {
        readonly IServiceProvider serviceProvider;
        readonly Dictionary<string, Assembly> assemblies = new Dictionary<string, Assembly>(StringComparer.OrdinalIgnoreCase);
        public CRAssemblyCacheService(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
        }
        public void AddAssembly(Assembly assembly) {
            assemblies[assembly.FullName] = assembly;
        }
        public Assembly GetAssembly(string assemblyName) {
            Assembly result;
            if(assemblies.TryGetValue(assemblyName, out result))
                return result;
            var resolver = serviceProvider?.GetService(typeof(ITypeResolutionService)) as ITypeResolutionService;
            result = resolver?.GetAssembly(new AssemblyName(assemblyName), false);
            if(result != null)
                assemblies[assemblyName] = result;
            return result;
        }
    }
    class CRAssemblyResolveService : IDisposable {
        readonly TypeHelper.CRAssemblyResolver resolver;
        public CRAssemblyResolveService(IServiceProvider serviceProvider) {
            resolver = new TypeHelper.CRAssemblyResolver(ReportProjectHelper.GetActiveProject(serviceProvider), serviceProvider);
            AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
        }
        Assembly OnAssemblyResolve(object sender, ResolveEventArgs args) {
            return resolver.ResolveAssembly(args.Name);
        }
        public void Dispose() {
            AppDomain.CurrentDomain.AssemblyResolve -= OnAssemblyResolve;
        }
    }
    class CRDTEService : DTEService {
        public CRDTEService(IDesignerHost host) : base(host) { }
        public override string[] GetClassesInfo(Type baseType, string[] ignoreClassNames) {
            var project = ReportProjectHelper.GetContainingProject(Host) ?? ReportProjectHelper.GetActiveProject(Host);
            var resolver = Host?.GetService(typeof(ITypeResolutionService)) as ITypeResolutionService;
            if(project == null || resolver == null)
                return base.GetClassesInfo(baseType, ignoreClassNames);
            var ignored = new HashSet<string>(ignoreClassNames ?? new string[0]);
            return TypeHelper.CollectTypeNames(project)
                .Where(x => !ignored.Contains(x))
                .Where(x => { var type = resolver.GetType(x, false); return type != null && baseType.IsAssignableFrom(type) && type != baseType; })
                .OrderBy(x => x).ToArray();
        }
    }
    class CRDataSourceProviderService : DataSourceProviderService {
        readonly DataSourceProviderService inner;
        public CRDataSourceProviderService(DataSourceProviderService inner) {
            this.inner = inner;
        }
        public override bool SupportsAddNewDataSource { get { return inner?.SupportsAddNewDataSource ?? false; } }
        public override bool SupportsConfigureDataSource { get { return inner?.SupportsConfigureDataSource ?? false; } }
        public override object AddDataSourceInstance(IDesignerHost host, DataSourceDescriptor dataSourceDescriptor) {
            return inner?.AddDataSourceInstance(host, dataSourceDescriptor);
        }
        public override DataSourceGroupCollection GetDataSources() {
            return inner?.GetDataSources() ?? new DataSourceGroupCollection();
        }
        public override DataSourceGroup InvokeAddNewDataSource(IWin32Window parentWindow, FormStartPosition startPosition) {
            return inner?.InvokeAddNewDataSource(parentWindow, startPosition);
        }
        public override bool InvokeConfigureDataSource(IWin32Window parentWindow, FormStartPosition startPosition, DataSourceDescriptor dataSourceDescriptor) {
            return inner?.InvokeConfigureDataSource(parentWindow, startPosition, dataSourceDescriptor) ?? false;
        }
        public override void NotifyDataSourceComponentAdded(object dsc) {
            inner?.NotifyDataSourceComponentAdded(dsc);
        }
    }
    class CRInheritanceHelperService : InheritanceHelperService {
        public CRInheritanceHelperService(IDesignerHost host) : base(host) { }
    }
}
