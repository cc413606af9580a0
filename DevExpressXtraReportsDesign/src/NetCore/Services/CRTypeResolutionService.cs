/*
 * Resolves type and assembly names for the report designer by trying a chain of sources in order
 * and caching hits in a per-instance name-to-type dictionary. GetType(name, throwOnError,
 * ignoreCase) checks that cache, then a few built-in framework assemblies. For names not treated
 * as system types, it then tries DevExpress assemblies and proxy types built through the external
 * designer tool. Last comes GetTypeCore, which searches loaded assemblies, global objects, project
 * references and code models. Assembly lookups go through global objects, a project-bound assembly
 * resolver and the wrapped base resolver. Timings and failures are written to an ILog from the
 * service provider when one is registered.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using DevExpress.Data.Internal;
using DevExpress.XtraReports.Design.NetCore.Helpers;
using DevExpress.XtraReports.Design.Tool.Services;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using Microsoft.VisualStudio.Shell.Design;
using Shell = Microsoft.VisualStudio.Shell;

namespace DevExpress.XtraReports.Design.NetCore.Services
{
    public class CRTypeResolutionService : ITypeResolutionService
    {
        ITypeResolutionService baseResolver;
        IServiceProvider provider;
        GlobalObjectService globalObjectService;
        /// <summary>
        /// Types of allow-listed loaded assemblies, keyed by assembly full name; filled lazily by
        /// BuildAssemblyTypeCache and never cleared.
        /// </summary>
        Dictionary<string, List<Type>> domainAssemblyTypes;
        TypeHelper.CRAssemblyResolver crAssemblyResolver;
        /// <summary>
        /// Case-insensitive set of assembly simple names built once by the static constructor;
        /// GetDXType checks it for names that carry an assembly name but no public key token.
        /// </summary>
        private static readonly HashSet<string> DXAssemblies;
        /// <summary>
        /// When false, GetTypeCore skips the final CRTypeHelper code-model lookup.
        /// </summary>
        internal bool SearchInCodeModels { get; set; } = true;
        /// <summary>
        /// When false, GetRemoteType discards proxy types assignable to DataSet.
        /// </summary>
        private readonly bool resolveDataSets;

        /// <summary>
        /// Fetched from the provider on every access and null when there is no provider or no ILog
        /// service, which is why each log call is null-conditional.
        /// </summary>
        ILog Logger => provider?.GetService(typeof(ILog)) as ILog;
        GlobalObjectService GlobalObjects
        {
            get
            {
                // Only a non-null service is kept; while the provider returns null, every access
                // queries it again.
                if(globalObjectService == null) {
                    globalObjectService = provider.GetService(typeof(GlobalObjectService)) as GlobalObjectService;
                }
                return globalObjectService;
            }
        }
        /// <summary>
        /// Reads every public static string field of AssemblyInfo and cuts each value at its first
        /// comma to keep just the assembly name. It then keeps those containing .v23.2, so
        /// "X.v23.2, Version=..." becomes "X.v23.2". Any exception during this reflection is
        /// swallowed.
        /// </summary>
        static CRTypeResolutionService()
        {
            try {
                DXAssemblies = new HashSet<string>(typeof(AssemblyInfo).GetFields()
                    .Where((FieldInfo x) => x.IsStatic && x.FieldType == typeof(string))
                    .Select((FieldInfo x) =>
                    {
                        // A null field value becomes an empty string, which the .v23.2 filter then
                        // drops.
                        var value = (string)x.GetValue(null) ?? "";
                        var idx = value.IndexOf(',');
                        value = idx >= 0 ? value.Substring(0, idx) : value;
                        return value;
                    })
                    .Where((string x) => x.Contains(".v23.2")), StringComparer.InvariantCultureIgnoreCase);
            }
            catch {
            }
        }

        /// <summary>
        /// Shared by every lookup path and keyed by the exact requested string, so differently
        /// formatted names for one type get separate entries. Entries are added only when the key
        /// is absent and are never removed.
        /// </summary>
        Dictionary<string, Type> cachedTypes = new Dictionary<string, Type>();
        internal CRTypeResolutionService(IServiceProvider provider, ITypeResolutionService baseResolver, bool resolveDataSets = true)
        {
            this.provider = provider;
            this.baseResolver = baseResolver;
            // The assembly resolver is bound to whichever project is active when this service is
            // created.
            this.crAssemblyResolver = new TypeHelper.CRAssemblyResolver(ReportProjectHelper.GetActiveProject(provider), provider);
            this.resolveDataSets = resolveDataSets;
        }
        public Assembly GetAssembly(AssemblyName name)
        {
            return GetAssembly(name, false);
        }
        /// <summary>
        /// Lookup order is: assemblies of registered global objects and global types, then the
        /// project-bound resolver and system assembly loading, then the base resolver, which
        /// receives the throwOnError flag.
        /// </summary>
        public Assembly GetAssembly(AssemblyName name, bool throwOnError)
        {
            GlobalObjectService globalObjects = GlobalObjects;
            if(globalObjects != null) {
                IList globalObjects2 = globalObjects.GetGlobalObjects();
                foreach(var item in globalObjects2) {
                    GlobalObject go = (GlobalObject)item;
                    // A global object matches when its assembly's AssemblyName equals the
                    // requested one.
                    if(go.ObjectType.Assembly.GetName().Equals(name)) {
                        return go.ObjectType.Assembly;
                    }
                }
                globalObjects2 = globalObjects.GetGlobalTypes();
                foreach(GlobalType type in globalObjects2) {
                    if(type.ObjectType.Assembly.Equals(name)) {
                        return type.ObjectType.Assembly;
                    }
                }
            }
            Assembly result = null;
            if(throwOnError) {
                try {
                    result = TryLoadSystemAssemby(name);
                    if(result == null)
                        result = baseResolver?.GetAssembly(name, true);
                }
                catch {
                    throw;
                }
                return result;
            }
            try {
                result = TryLoadSystemAssemby(name);
                if(result == null)
                    result = baseResolver?.GetAssembly(name, false);
            } catch(BadImageFormatException) {
                throw;
            }

            return result;
        }

        /// <summary>
        /// Tries the project-bound CRAssemblyResolver by full name first and falls back to
        /// TypeHelper.LoadSystemAssembly only when that returns null.
        /// </summary>
        private Assembly TryLoadSystemAssemby(AssemblyName name)
        {
            Assembly assembly = crAssemblyResolver.ResolveAssembly(name.FullName);
            if(assembly != null) {
                return assembly;
            }
            return TypeHelper.LoadSystemAssembly(name);
        }

        public Type GetType(string name)
        {
            return GetType(name, throwOnError: false);
        }
        public Type GetType(string name, bool throwOnError)
        {
            return GetType(name, throwOnError, false);
        }

        /// <summary>
        /// Builds a type through the external designer tool's RemoteTypeBuilder. Returns null
        /// without contacting the tool for blank names and names IsKnownSystemType accepts. Also
        /// returns null when the launcher, wrapper or builder is unavailable, or when the builder
        /// returns null or throws. Exceptions are logged, not propagated, and elapsed time is
        /// logged on every exit.
        /// </summary>
        public Type GetRemoteTypeMoniker(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return null;
            }
            if (IsKnownSystemType(name))
            {
                return null;
            }
            Stopwatch sw = Stopwatch.StartNew();
            try
            {
                RemoteTypeBuilder builder = (provider?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher)?.ExternalDesignerToolWrapper?.GetRemoteTypeBuilder();
                if (builder != null)
                {
                    var remoteType = builder.CreateType(name);
                    if (remoteType != null)
                        return remoteType;
                }
            }
            catch (Exception ex)
            {
                Logger?.Error($"{nameof(CRTypeResolutionService)}.GetRemoteProxyType({name}): Exception: {ex}");
            }
            finally
            {
                sw.Stop();
                Logger?.Info($"{nameof(CRTypeResolutionService)}.GetRemoteProxyType({name}): Elapsed: {sw.Elapsed}");
            }
            Logger?.Info($"{nameof(CRTypeResolutionService)}.GetRemoteProxyType({name}): Result NULL");
            return null;
        }

        /// <summary>
        /// A name counts as a system type when it starts with one of three namespace prefixes or
        /// its parsed assembly name is exactly Microsoft.VSDesigner. GetType then skips the
        /// DevExpress and remote lookups for it.
        /// </summary>
        private bool IsKnownSystemType(string name)
        {
            if(name.StartsWith("System.ComponentModel.") || name.StartsWith("System.Drawing.") || name.StartsWith("Microsoft.VisualBasic."))
                return true;
            string assemblyName;
            bool isNullableType;
            GetShortTypeName(name, out assemblyName, out isNullableType);
            return assemblyName == "Microsoft.VSDesigner";
        }

        /// <summary>
        /// Searches Microsoft.VisualBasic for names in that namespace, otherwise the assemblies
        /// defining int, DataSet and IComponent.
        /// </summary>
        private Type GetBuiltInType(string name)
        {
            Type type = null;
            try
            {
                string assemblyName;
                Assembly[] assemblies;
                if(name.StartsWith("Microsoft.VisualBasic.")) {
                    assemblies =  new Assembly[] { SafeTypeResolver.GetOrLoadAssembly("Microsoft.VisualBasic", false), };
                } else {
                    assemblies =  new Assembly[] { typeof(int).Assembly, typeof(System.Data.DataSet).Assembly, typeof(IComponent).Assembly };
                }
                bool isNullableType = false;                
                string shortName = GetShortTypeName(name, out assemblyName, out isNullableType);
                // With an assembly name, only assemblies whose full name starts with that name
                // plus a comma are searched, and the first such assembly's result is taken even if
                // null. For example, "System.Int32, mscorlib" searches only an assembly whose full
                // name begins "mscorlib,". Without an assembly name, the first non-null result
                // across all candidates is used.
                if(!string.IsNullOrEmpty(assemblyName)) {
                    type = assemblies.Where(a => a.FullName.StartsWith(assemblyName + ",")).
                        Select(a => SafeTypeResolver.GetKnownType(a, shortName)).
                        FirstOrDefault();
                } else {
                    type = assemblies.
                        Select(a => SafeTypeResolver.GetKnownType(a, shortName)).
                        Where(x => x != null).FirstOrDefault();
                }
                // Reapplies the Nullable`1 wrapper that GetShortTypeName stripped, so
                // "System.Nullable`1[[System.Int32, ...]]" resolves to int?.
                if(type != null && isNullableType) {
                    type = typeof(Nullable<>).MakeGenericType(type);
                }
                // Hits are cached under the original name; if that name is already cached, the
                // type is still returned below.
                if(type != null && !cachedTypes.ContainsKey(name)) {
                    this.cachedTypes.Add(name, type);
                    return type;
                }
            }
            catch(Exception e)
            {
                Logger?.Error($"{nameof(CRTypeResolutionService)}.GetRemoteProxyType({name}): Exception: {e}");
            }
            return type;
        }

        /// <summary>
        /// Asks the external designer tool for type info about the name and turns it into a local
        /// proxy type. Only NonCoreType and General infos proceed. Enums are built through
        /// GetRemoteTypeMoniker and other types through the launcher's typed-list builder.
        /// Exceptions are logged and yield null.
        /// </summary>
        private Type GetRemoteType(string name)
        {
            if(string.IsNullOrWhiteSpace(name))
                return null;
            var sw = Stopwatch.StartNew();
            try
            {
                ExternalDesignerToolLauncher externalDesignerToolLauncher = provider?.GetService(typeof(ExternalDesignerToolLauncher)) as ExternalDesignerToolLauncher;
                IDesignerServerWrapper wrapper = externalDesignerToolLauncher?.ExternalDesignerToolWrapper;
                if(wrapper == null) {
                    Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): ExternalDesignerToolLauncher or ExternalDesignerToolWrapper is NULL");
                    return null;
                }
                DesignerTypeInfo remoteTypeInfo = wrapper.GetTypedListTypeInfo(name);
                if(remoteTypeInfo == null) {
                    Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): GetTypedListTypeInfo return NULL");
                    return null;
                }
                // Any CoreTypeInfo other than NonCoreType or General ends the lookup here with
                // null.
                if(remoteTypeInfo.CoreTypeInfo != CoreType.NonCoreType && remoteTypeInfo.CoreTypeInfo != CoreType.General) {
                    Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Type is not NonCore type.");
                    return null;
                }
                if(remoteTypeInfo.CoreTypeInfo == CoreType.General) {
                    Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Type is General but not in mscorlib.");
                }
                Type proxyType;
                if(remoteTypeInfo.IsEnum)
                {
                    Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Type is Enum.");
                    proxyType = this.GetRemoteTypeMoniker(name);
                }
                else
                {
                    proxyType = externalDesignerToolLauncher?.GetRemoteTypedListBuilder()?.GetProxyType(remoteTypeInfo, provider);
                }
                // With resolveDataSets off, a DataSet-derived proxy becomes null, so GetType falls
                // through to GetTypeCore for this name.
                if(!resolveDataSets && typeof(System.Data.DataSet).IsAssignableFrom(proxyType.UnderlyingSystemType))
                    proxyType = null;
                // A null result also passes AllowCacheRemoteType and is stored, so later GetType
                // calls for the same name return null straight from the cache.
                if(!cachedTypes.ContainsKey(name) && AllowCacheRemoteType(proxyType)) {
                    cachedTypes.Add(name, proxyType);
                }
                return proxyType;
            }
            catch(Exception e)
            {
                Logger?.Error($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Exception: {e}");
            }
            finally
            {
                sw.Stop();
                Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Elapsed: {sw.Elapsed}");
            }
            Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetRemoteType)}({name}): Result NULL");
            return null;
        }

        /// <summary>
        /// Tests type.GetType(), the runtime class of the Type object itself, not the type it
        /// describes. Caching is refused only when that object is a StubTypeProxy; null is allowed.
        /// </summary>
        static bool AllowCacheRemoteType(Type type) {
            return type == null || !typeof(StubTypeProxy).IsAssignableFrom(type.GetType());
        }

        /// <summary>
        /// Resolves DevExpress types. A name carrying the specific public key token goes straight
        /// to GetTypeCore. A name with an assembly but no token proceeds only if that assembly is
        /// in DXAssemblies. A bare name is searched in loaded assemblies whose full name contains
        /// both that token and .v23.2. Names with any other token return null. Elapsed time is
        /// logged in every case.
        /// </summary>
        private Type GetDXType(string name)
        {
            if(string.IsNullOrWhiteSpace(name))
                return null;
            var sw = Stopwatch.StartNew();
            try
            {
                if(name.Contains("PublicKeyToken=b88d1754d700e49a")) {
                    var core = GetTypeCore(name, false, false);
                    if(core != null && !cachedTypes.ContainsKey(name)) { 
                        cachedTypes.Add(name, core);
                    }
                    return core;
                }
                if(!name.Contains("PublicKeyToken")) {
                    string assemblyName;
                    bool isNullableType;
                    var shortName = GetShortTypeName(name, out assemblyName, out isNullableType);
                    if(!string.IsNullOrEmpty(assemblyName)) {
                        if(DXAssemblies.Contains(assemblyName)) {
                            var core = GetTypeCore(name, false, false);
                            if(core != null && isNullableType) {
                                core = typeof(Nullable<>).MakeGenericType(core);
                            }
                            if(core != null && !cachedTypes.ContainsKey(name)) {
                                 cachedTypes.Add(name, core);
                            }
                            return core;
                        }
                        return null;                    }
                    // Assemblies are scanned in AppDomain order, and the first new hit is cached
                    // and returned.
                    var assemblies = AppDomain.CurrentDomain.GetAssemblies().Where((Assembly x) => x.FullName.Contains("PublicKeyToken=b88d1754d700e49a") && x.FullName.Contains(".v23.2"));
                    // else DX Assemblies
                    foreach(Assembly assembly in assemblies) {
                        Type type = SafeTypeResolver.GetKnownType(assembly, shortName);
                        if(type != null && isNullableType) {
                            type = typeof(Nullable<>).MakeGenericType(type);
                        }
                        if(type != null && !cachedTypes.ContainsKey(name)) {
                             cachedTypes.Add(name, type);
                            return type;
                        }
                    }
                }
                return null;
            } finally {
                sw.Stop();
                Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetDXType)}({name}): Elapsed: {sw.Elapsed}");
            }
        }

        /// <summary>
        /// Matches the assembly-qualified Nullable form and captures the inner type text between [[
        /// and ]].
        /// </summary>
        static Regex nullableTypeRegex = new Regex(@"^System.Nullable`1\[\[(?<type>.+)\]\]$", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        /// <summary>
        /// Splits a type name into its short name and assembly name, unwrapping Nullable first.
        /// "System.Nullable`1[[System.Int32, mscorlib]]" gives "System.Int32", assemblyName
        /// "mscorlib" and isNullableType true, while "Foo.Bar" alone gives "Foo.Bar" with a null
        /// assemblyName. Commas and spaces both split, empty pieces are dropped, and only the first
        /// two pieces are used.
        /// </summary>
        private static string GetShortTypeName(string name, out string assemblyName, out bool isNullableType)
        {
            var match = nullableTypeRegex.Match(name);
            isNullableType = match.Success;
            if(isNullableType) {
                name = match.Groups["type"].ToString();
            }
            var partes = name.Split(TrimChars, 3, StringSplitOptions.RemoveEmptyEntries);
            assemblyName = partes.Length >= 2 ? partes[1] : null;
            return partes[0];
        }

        /// <summary>
        /// The shorter overloads reach here with throwOnError and ignoreCase defaulting to false.
        /// The cache short-circuits everything, and built-in framework types are tried before any
        /// project or remote search. Names IsKnownSystemType accepts skip the DevExpress and remote
        /// steps, so they never reach the external tool. Only GetTypeCore receives throwOnError and
        /// ignoreCase; the earlier steps ignore both flags.
        /// </summary>
        public Type GetType(string name, bool throwOnError, bool ignoreCase)
        {
            var sw = Stopwatch.StartNew();
            try
            {
                Type type;

                if (cachedTypes.TryGetValue(name, out type))
                {
                    return type;
                }

                type = GetBuiltInType(name);
                if (type != null)
                {
                    return type;
                }

                if (!IsKnownSystemType(name))
                {
                    type = GetDXType(name);
                    if (type != null)
                    {
                        return type;
                    }
                    type = GetRemoteType(name);
                    if (type != null)
                    {
                        return type;
                    }
                }

                type = GetTypeCore(name, throwOnError, ignoreCase);
                if (type != null && !cachedTypes.ContainsKey(name))
                {
                    this.cachedTypes.Add(name, type);
                }
                return type;
            }
            finally {
                // Elapsed time is read while the stopwatch is still running and logged on every
                // exit, including cache hits.
                Logger?.Info($"{nameof(CRTypeResolutionService)}.{nameof(GetType)}({name}, {throwOnError}, {ignoreCase}): Elapsed: {sw.Elapsed}");
            }
        }

        /// <summary>
        /// Searches the allow-listed loaded assemblies first, without throwing. With a
        /// ProjectTypeResolutionService base it tries reference kinds in a fixed order, placing
        /// global objects between Normal and Generated. It then tries the code-model lookup if
        /// SearchInCodeModels is set, and throws TypeLoadException at the end only when
        /// throwOnError is set. With any other base it tries global objects and then delegates,
        /// passing throwOnError on.
        /// </summary>
        private Type GetTypeCore(string name, bool throwOnError, bool ignoreCase)
        {
            Type result = null;
            result = GetTypeFromCurrentDomain(name, throwOnError: false, ignoreCase);
            if(result != null)
                return result;

            ITypeResolutionService resolver = baseResolver;
            if(resolver is ProjectTypeResolutionService) {
                ProjectTypeResolutionService prj = (ProjectTypeResolutionService)resolver;
                result = prj.GetType(name, false, ignoreCase, ReferenceType.Normal);
                if(result != null)
                    return result;
                result = GetTypeFromGlobalObjects(name, false, ignoreCase);
                if(result != null)
                    return result;
                result = prj.GetType(name, false, ignoreCase, ReferenceType.Generated);
                if(result != null)
                    return result;
                result = prj.GetType(name, false, ignoreCase, ReferenceType.Project);
                if(result != null)
                    return result;
                result = prj.GetType(name, false, ignoreCase, ReferenceType.NormalFast);
                if(result != null)
                    return result;
                result = prj.GetType(name, false, ignoreCase, ReferenceType.None);
                if(result != null)
                    return result;
                if(SearchInCodeModels)
                    result = GetTypeFromProject(name, false, ignoreCase);
                if(result == null && throwOnError) {
                    throw new TypeLoadException(string.Format("The type '{0}' could not be found.  Ensure that the assembly containing the type is referenced.  If the assembly is part of the current development project, ensure that the project has been built.", name));
                }
            }
            else {
                result = GetTypeFromGlobalObjects(name, throwOnError, ignoreCase);
                if(result != null)
                    return result;
                result = baseResolver?.GetType(name, throwOnError, ignoreCase);
            }
            return result;
        }

        static readonly char[] TrimChars = new char[] { ',', ' ' };

        /// <summary>
        /// Uses a new CRTypeHelper per call. Exceptions are rethrown only when throwOnError is set
        /// and otherwise become null; GetTypeCore always passes false.
        /// </summary>
        private Type GetTypeFromProject(string name, bool throwOnError, bool ignoreCase)
        {
            Type coreType;
            try {
                CRTypeHelper crTypeHelper = new CRTypeHelper(provider);
                coreType = crTypeHelper.GetCoreType(name);
            }
            catch(Exception) {
                if(throwOnError)
                    throw;
                return null;
            }
            return coreType;
        }

        /// <summary>
        /// Indexes types of loaded assemblies whose simple or full name is in the allow-list.
        /// Assemblies already keyed by full name are skipped, so repeated calls only scan newly
        /// loaded ones. Load failures record an empty list, so a failing assembly is not retried. A
        /// ReflectionTypeLoadException keeps its partial Types array, which can hold null slots.
        /// </summary>
        void BuildAssemblyTypeCache()
        {
            string[] allowedAssemblies = new[] { "System.Drawing", "DevExpress.XtraReports.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a" };
            var assemblies = (AppDomain.CurrentDomain.GetAssemblies()
                .Where<Assembly>(x => allowedAssemblies.Contains(x.GetName().Name) || allowedAssemblies.Contains(x.GetName().FullName))).ToArray<Assembly>();
            domainAssemblyTypes = domainAssemblyTypes ?? new Dictionary<string, List<Type>>();
            foreach(var asm in assemblies) {
                if(!domainAssemblyTypes.Any(x => x.Key == asm.FullName)) {
                    List<Type> exportedTypes = new List<Type>();
                    try {
                        exportedTypes = asm.GetTypes().ToList<Type>();
                    }
                    catch(System.IO.FileNotFoundException) { }
                    catch(System.IO.FileLoadException) { }
                    catch(ArgumentException) { }
                    catch(ReflectionTypeLoadException rtle) {
                        if(rtle.Types != null && rtle.Types.Count() > 0)
                            exportedTypes = rtle.Types.ToList();
                    }
                    AddAssembliesTypesInfo(asm.FullName, exportedTypes);
                }
            }
        }
        /// <summary>
        /// Appends to the existing entry for the assembly name or creates a new one.
        /// </summary>
        void AddAssembliesTypesInfo(string asmName, List<Type> types)
        {
            if(domainAssemblyTypes == null)
                domainAssemblyTypes = new Dictionary<string, List<Type>>();
            List<Type> tmpTypes;
            if(domainAssemblyTypes.TryGetValue(asmName, out tmpTypes))
                tmpTypes.AddRange(types);
            else
                domainAssemblyTypes.Add(asmName, types);
        }

        /// <summary>
        /// Refreshes the index incrementally on every call, then returns the first matching type
        /// from the first assembly that contains one. The null-conditional FullName tolerates null
        /// slots left by partial type loads.
        /// </summary>
        private Type GetTypeFromCurrentDomain(string name, bool throwOnError, bool ignoreCase)
        {
            BuildAssemblyTypeCache();
            Func<Type, bool> searchFunc = (type) => string.Equals(type?.FullName, name, ignoreCase ? StringComparison.InvariantCultureIgnoreCase : StringComparison.InvariantCulture);
            var typeList = domainAssemblyTypes.Where(x => x.Value.Any(searchFunc)).FirstOrDefault().Value;
            if(typeList == null)
                return null;
            return typeList.Where(searchFunc).FirstOrDefault();

        }

        /// <summary>
        /// Returns the first global object's type, then the first global type, whose full name
        /// matches under ordinal comparison (case-insensitive only when ignoreCase is set). Returns
        /// null when the service is missing or nothing matches.
        /// </summary>
        private Type GetTypeFromGlobalObjects(string name, bool throwOnError, bool ignoreCase)
        {
            GlobalObjectService globalObjects = GlobalObjects;
            if(globalObjects != null) {
                var comparison = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
                IList glObjects = globalObjects.GetGlobalObjects();
                foreach(var item in glObjects) {
                    GlobalObject go = (GlobalObject)item;
                    if(string.Equals(go.ObjectType.FullName, name, comparison)) {
                        return go.ObjectType;
                    }
                }
                glObjects = globalObjects.GetGlobalTypes();
                foreach(GlobalType type in glObjects) {
                    if(string.Equals(type.ObjectType.FullName, name, comparison)) {
                        return type.ObjectType;
                    }
                }
            }
            return null;
        }

        public void ReferenceAssembly(AssemblyName name)
        {
            baseResolver.ReferenceAssembly(name);
        }

        /// <summary>
        /// Matches global objects with AssemblyName.ReferenceMatchesDefinition rather than the
        /// equality test GetAssembly uses, returns the matching assembly's Location, and otherwise
        /// defers to the base resolver.
        /// </summary>
        public string GetPathOfAssembly(AssemblyName name)
        {
            GlobalObjectService globalObjects = GlobalObjects;
            if(globalObjects != null) {
                IList globalObjects2 = globalObjects.GetGlobalObjects();
                foreach(var item in globalObjects2) {
                    GlobalObject go = (GlobalObject)item;
                    if(AssemblyName.ReferenceMatchesDefinition(go.ObjectType.Assembly.GetName(), name)) {
                        return go.ObjectType.Assembly.Location;
                    }
                }
                globalObjects2 = globalObjects.GetGlobalTypes();
                foreach(GlobalType type in globalObjects2) {
                    if(AssemblyName.ReferenceMatchesDefinition(type.ObjectType.Assembly.GetName(), name)) {
                        return type.ObjectType.Assembly.Location;
                    }
                }
            }

            return baseResolver.GetPathOfAssembly(name);

        }
    }

}
