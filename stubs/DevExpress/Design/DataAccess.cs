// Stand-in for DevExpress DataAccess, XPO and Data.Entity/Filtering types the report designer part uses: plain data holders and registries.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace DevExpress.Data.Entity {
    public interface IConnectionStringInfo { string Name { get; } string ProviderName { get; } string RunTimeConnectionString { get; } }
    public class ConnectionStringInfo : IConnectionStringInfo {
        public string Name { get; set; }
        public string ProviderName { get; set; }
        public string RunTimeConnectionString { get; set; }
    }
    public interface IConnectionStringsProvider {
        IConnectionStringInfo[] GetConfigFileConnections();
        IConnectionStringInfo GetConnectionStringInfo(string connectionName);
    }
}
namespace DevExpress.Data.Filtering {
    public abstract class CriteriaOperator { }
    public class OperandProperty : CriteriaOperator { public OperandProperty(string propertyName) { PropertyName = propertyName; } public string PropertyName { get; } }
    public class OperandValue : CriteriaOperator { public object Value { get; set; } }
    public class OperandParameter : OperandValue { public string ParameterName { get; set; } }
    public enum FormulaCalculationDirective { Default, WhileReadingRecords, WhilePrintingRecords, BeforeReadingRecords }
    public enum FunctionCategory { DateTime, Logical, Math, String, All }
    public interface ICustomFunctionOperator { string Name { get; } object Evaluate(params object[] operands); Type ResultType(params Type[] operands); }
    public interface ICustomFunctionOperatorBrowsable : ICustomFunctionOperator {
        int MinOperandCount { get; }
        int MaxOperandCount { get; }
        bool IsValidOperandCount(int count);
        bool IsValidOperandType(int operandIndex, int operandCount, Type type);
        string Description { get; }
        FunctionCategory Category { get; }
    }
    public interface ICustomFunctionOperatorFormattable : ICustomFunctionOperator { string Format(Type providerType, params string[] operands); }
    public interface ICustomFunctionDisplayAttributes { string DisplayName { get; } object Image { get; } }
    public interface ICustomFunctionCategory { string FunctionCategory { get; } }
    public interface ICustomAggregate {
        string Name { get; }
        object CreateEvaluationContext();
        bool Process(object context, object[] operands);
        object GetResult(object context);
        Type ResultType(params Type[] operands);
    }
    public interface ICustomAggregateBrowsable : ICustomAggregate {
        int MinOperandCount { get; }
        int MaxOperandCount { get; }
        bool IsValidOperandCount(int count);
        bool IsValidOperandType(int operandIndex, int operandCount, Type type);
        string Description { get; }
    }
    public interface ICustomAggregateFormattable : ICustomAggregate { string Format(Type providerType, params string[] operands); }
}
namespace DevExpress.Xpo.DB {
    public enum AutoCreateOption { DatabaseAndSchema, SchemaOnly, None, SchemaAlreadyExists }
    public interface IDataStore { AutoCreateOption AutoCreateOption { get; } }
    public class DBColumn { public string Name { get; set; } }
    public class DBTable { public string Name { get; set; } public List<DBColumn> Columns { get; } = new List<DBColumn>(); }
    public class DBStoredProcedure { public string Name { get; set; } public List<string> Arguments { get; } = new List<string>(); }
    public class DBStoredProcedureResultSet { public List<DBColumn> Columns { get; } = new List<DBColumn>(); }
}
namespace DevExpress.Xpo.DB.Helpers {
    public delegate IDataStore DataStoreCreationFromStringDelegate(string connectionString, AutoCreateOption autoCreateOption, out IDisposable[] objectsToDisposeOnDisconnect);
}
namespace DevExpress.Xpo.Metadata {
    public class XPDictionary { }
    public class ReflectionDictionary : XPDictionary { }
    public class XPClassInfo {
        public XPClassInfo(Type classType, XPDictionary dictionary) { ClassType = classType; Dictionary = dictionary; }
        public Type ClassType { get; }
        public XPDictionary Dictionary { get; }
        public virtual string AssemblyName => ClassType.Assembly.GetName().Name;
    }
    public class ReflectionClassInfo : XPClassInfo { public ReflectionClassInfo(Type classType, XPDictionary dictionary) : base(classType, dictionary) { } }
}
namespace DevExpress.Xpo {
    using DevExpress.Data.Filtering;
    using DevExpress.Xpo.Metadata;
    public class XPObject { public XPClassInfo EntityType { get; set; } }
    public class XPObjectSourceProperty {
        public string Name { get; set; }
        public bool Fetch { get; set; }
        public bool Group { get; set; }
        public CriteriaOperator Property { get; set; }
    }
    public class XPObjectSourcePropertyCollection : List<XPObjectSourceProperty> { }
    public class XPObjectSource : Component, DataAccess.IDataComponent {
        public XPClassInfo EntityType { get; set; }
        public string EntityTypeString { get; set; }
        public XPObjectSourcePropertyCollection Properties { get; } = new XPObjectSourcePropertyCollection();
        string name; public string Name { get => Site?.Name ?? name; set => name = value; }
        public string DataMember { get; set; }
    }
    public class XPObjectSourceSerializer {
        public XPObjectSourceSerializer(XPObjectSource source) { Source = source; }
        protected XPObjectSource Source { get; }
        protected virtual void SaveEntityType(XElement rootEl) => rootEl.SetAttributeValue("EntityType", Source.EntityType?.ClassType.AssemblyQualifiedName);
        public XElement SaveToXml() { var el = new XElement("XPObjectSource", new XAttribute("Name", Source.Name ?? string.Empty)); SaveEntityType(el); return el; }
    }
    public class XPObjectSourceEntityTypeConverter : TypeConverter {
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context) => true;
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context) => true;
    }
}
namespace DevExpress.DataAccess {
    public interface IDataComponent : IComponent { string Name { get; set; } string DataMember { get; } }
    public abstract class DataSourceParameterBase { public string Name { get; set; } public Type Type { get; set; } public object Value { get; set; } }
}
namespace DevExpress.DataAccess.ConnectionParameters {
    public abstract class DataConnectionParametersBase { }
    public abstract class MongoDBConnectionParametersBase {
        public XElement SaveToXml() => new XElement("MongoDBConnectionParameters", GetType().GetProperties().Where(p => p.CanRead).Select(p => new XAttribute(p.Name, p.GetValue(this) ?? string.Empty)));
    }
    public class MongoDBCustomConnectionParameters : MongoDBConnectionParametersBase {
        public MongoDBCustomConnectionParameters() { }
        public MongoDBCustomConnectionParameters(string connectionString) { ConnectionString = connectionString; }
        public string ConnectionString { get; set; }
    }
    public class CustomStringConnectionParameters : DataConnectionParametersBase {
        public CustomStringConnectionParameters(string connectionString) { ConnectionString = connectionString; }
        public string ConnectionString { get; set; }
    }
}
namespace DevExpress.DataAccess.Native {
    public interface INamedItem { string Name { get; set; } }
    public interface IDataConnection {
        string Name { get; set; }
        bool StoreConnectionNameOnly { get; set; }
        string CreateConnectionString(bool blackoutCredentials);
    }
    public static class AppConfigHelper {
        public static DevExpress.DataAccess.Sql.SqlDataConnection CreateSqlConnection(IServiceProvider serviceProvider, DevExpress.Data.Entity.IConnectionStringInfo info, bool storeNameOnly) =>
            info == null || string.IsNullOrEmpty(info.RunTimeConnectionString) ? null : new DevExpress.DataAccess.Sql.SqlDataConnection(info.ProviderName, info.Name, new ConnectionParameters.CustomStringConnectionParameters(info.RunTimeConnectionString)) { StoreConnectionNameOnly = storeNameOnly };
    }
    public class RuntimeConnectionStringsProvider : DevExpress.Data.Entity.IConnectionStringsProvider {
        public DevExpress.Data.Entity.IConnectionStringInfo[] GetConfigFileConnections() => System.Configuration.ConfigurationManager.ConnectionStrings.Cast<System.Configuration.ConnectionStringSettings>()
            .Select(x => (DevExpress.Data.Entity.IConnectionStringInfo)new DevExpress.Data.Entity.ConnectionStringInfo { Name = x.Name, ProviderName = x.ProviderName, RunTimeConnectionString = x.ConnectionString }).ToArray();
        public DevExpress.Data.Entity.IConnectionStringInfo GetConnectionStringInfo(string connectionName) => GetConfigFileConnections().FirstOrDefault(x => x.Name == connectionName);
    }
}
namespace DevExpress.DataAccess.Native.Data {
    public class ColumnDescription { public string Name { get; set; } public string TypeName { get; set; } }
    public class ColumnarData { public List<ColumnDescription> Columns { get; set; } = new List<ColumnDescription>(); public List<List<object>> Values { get; set; } = new List<List<object>>(); }
}
namespace DevExpress.DataAccess.Native.EntityFramework { class __Ns { } }
namespace DevExpress.DataAccess.Native.Json { class __Ns { } }
namespace DevExpress.DataAccess.Native.ObjectBinding {
    using DevExpress.DataAccess.ObjectBinding;
    public abstract class ObjectDataSourceSerializerBase {
        protected virtual void SaveDataSource(ObjectDataSource data, XElement rootEl, DevExpress.XtraReports.Native.IExtensionsProvider extensionsProvider) => rootEl.SetAttributeValue("DataSource", (data.DataSource as Type)?.AssemblyQualifiedName);
        public XElement SaveToXml(ObjectDataSource data, DevExpress.XtraReports.Native.IExtensionsProvider extensionsProvider) { var el = new XElement("ObjectDataSource", new XAttribute("Name", data.Name ?? string.Empty)); SaveDataSource(data, el, extensionsProvider); return el; }
    }
}
namespace DevExpress.DataAccess.Native.MongoDB {
    using DevExpress.DataAccess.ConnectionParameters;
    public interface IMongoDBDatabase { List<string> ListCollectionNames(); string GetCollectionElementType(string collectionName); }
    public interface IMongoDBClient : IDisposable { void CheckConnection(); List<string> ListDatabaseNames(); IMongoDBDatabase GetDatabase(string name); }
    public interface IMongoDBClientFactory {
        IMongoDBClient GetClient(string connectionString);
        string GetConnectionString(MongoDBConnectionParametersBase parameters);
        string CreateConnectionStringWithBlackoutCredentials(MongoDBConnectionParametersBase parameters);
    }
    public static class MongoDBClientHelper { public static IMongoDBClientFactory Factory { get; set; } }
    public static class MongoDBDatabase { public static Type TypeObjectId { get; set; } }
    public static class MongoDBConfigurationHelper {
        public static List<DataAccess.MongoDB.MongoDBDataConnection> GetConnections(DevExpress.Data.Entity.IConnectionStringInfo[] infos) =>
            infos.Where(x => x.RunTimeConnectionString != null && (x.RunTimeConnectionString.StartsWith("mongodb://") || x.RunTimeConnectionString.StartsWith("mongodb+srv://")))
                .Select(x => new DataAccess.MongoDB.MongoDBDataConnection(x.RunTimeConnectionString) { Name = x.Name, StoreConnectionNameOnly = true }).ToList();
    }
}
namespace DevExpress.DataAccess.Native.Sql {
    using DevExpress.Xpo.DB;
    using DevExpress.Xpo.DB.Helpers;
    public abstract class ProviderFactory { public abstract string ProviderKey { get; } }
    public static class DataConnectionHelper {
        public static Dictionary<string, DataStoreCreationFromStringDelegate> Providers { get; } = new Dictionary<string, DataStoreCreationFromStringDelegate>();
        public static Dictionary<string, ProviderFactory> Factories { get; } = new Dictionary<string, ProviderFactory>();
        public static void RegisterProviders() { }
        public static void RegisterProvider(string providerKey, DataStoreCreationFromStringDelegate provider) => Providers[providerKey] = provider;
        public static void RegisterFactory(ProviderFactory factory) => Factories[factory.ProviderKey] = factory;
        public static string AddDataDirectoryToLocalPathInConnectionString(string connectionString) {
            var dataDirectory = AppDomain.CurrentDomain.GetData("DataDirectory") as string;
            return connectionString == null || dataDirectory == null ? connectionString : connectionString.Replace("|DataDirectory|", dataDirectory.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
        }
    }
}
namespace DevExpress.DataAccess.Native.Sql.ConnectionProviders {
    using DevExpress.DataAccess.Native.Sql;
    using DevExpress.Xpo.DB;
    public abstract class RemoteProviderFactoryBase : ProviderFactory {
        protected RemoteProviderFactoryBase(Func<IServiceProvider> getServiceProvider) { GetServiceProvider = getServiceProvider; }
        public Func<IServiceProvider> GetServiceProvider { get; }
    }
    public class RemotePostgreSqlProviderFactory : RemoteProviderFactoryBase { public RemotePostgreSqlProviderFactory(Func<IServiceProvider> f) : base(f) { } public override string ProviderKey => "Postgres"; }
    public class RemoteOracleProviderFactory : RemoteProviderFactoryBase { public RemoteOracleProviderFactory(Func<IServiceProvider> f) : base(f) { } public override string ProviderKey => "Oracle"; }
    public class RemoteMySqlProviderFactory : RemoteProviderFactoryBase { public RemoteMySqlProviderFactory(Func<IServiceProvider> f) : base(f) { } public override string ProviderKey => "MySql"; }
    public class RemoteHanaProviderFactory : RemoteProviderFactoryBase { public RemoteHanaProviderFactory(Func<IServiceProvider> f) : base(f) { } public override string ProviderKey => "Hana"; }
    public class RemoteDataStore : IDataStore {
        public RemoteDataStore(string connectionString, AutoCreateOption option, Func<IServiceProvider> getServiceProvider) { ConnectionString = connectionString; AutoCreateOption = option; GetServiceProvider = getServiceProvider; }
        public string ConnectionString { get; }
        public AutoCreateOption AutoCreateOption { get; }
        public Func<IServiceProvider> GetServiceProvider { get; }
    }
    public static class RemotePostgreSqlConnectionProvider { public static IDataStore DataAccessCreateProviderFromString(string cs, AutoCreateOption o, out IDisposable[] d, Func<IServiceProvider> f) { d = new IDisposable[0]; return new RemoteDataStore(cs, o, f); } }
    public static class RemoteOracleConnectionProvider { public static IDataStore DataAccessCreateProviderFromString(string cs, AutoCreateOption o, out IDisposable[] d, Func<IServiceProvider> f) { d = new IDisposable[0]; return new RemoteDataStore(cs, o, f); } }
    public static class RemoteMySqlConnectionProvider { public static IDataStore DataAccessCreateProviderFromString(string cs, AutoCreateOption o, out IDisposable[] d, Func<IServiceProvider> f) { d = new IDisposable[0]; return new RemoteDataStore(cs, o, f); } }
    public static class RemoteHanaConnectionProvider { public static IDataStore DataAccessCreateProviderFromString(string cs, AutoCreateOption o, out IDisposable[] d, Func<IServiceProvider> f) { d = new IDisposable[0]; return new RemoteDataStore(cs, o, f); } }
}
namespace DevExpress.DataAccess.Native.Sql.Patchers {
    public interface IDataConnectionFactoryPatcher : IDisposable { IDataConnectionFactoryPatcher GetDataConnectionFactoryPatcher(); }
}
namespace DevExpress.DataAccess.Sql {
    using DevExpress.DataAccess.ConnectionParameters;
    using DevExpress.DataAccess.Native;
    using DevExpress.Xpo.DB;
    public class SqlDataConnection : IDataConnection, INamedItem {
        public SqlDataConnection(string providerKey, string name, DataConnectionParametersBase connectionParameters) { ProviderKey = providerKey; Name = name; ConnectionParameters = connectionParameters; }
        public string ProviderKey { get; set; }
        public string Name { get; set; }
        public bool StoreConnectionNameOnly { get; set; }
        public DataConnectionParametersBase ConnectionParameters { get; set; }
        public string ConnectionString => (ConnectionParameters as CustomStringConnectionParameters)?.ConnectionString;
        public virtual string CreateConnectionString(bool blackoutCredentials) => ConnectionString;
    }
    public enum SchemaLoadingMode { TablesAndViews = 1, StoredProcedures = 2, All = 3 }
    public class DBSchema { public DBTable[] Tables { get; set; } = new DBTable[0]; public DBTable[] Views { get; set; } = new DBTable[0]; public DBStoredProcedure[] StoredProcedures { get; set; } = new DBStoredProcedure[0]; }
    public class ConnectionOptions { public int CommandTimeout { get; set; } public bool CloseConnection { get; set; } = true; }
    public class QueryParameter : DataSourceParameterBase { }
    public class Query { public string Name { get; set; } public string Sql { get; set; } public List<QueryParameter> Parameters { get; } = new List<QueryParameter>(); }
    public interface IDBSchemaProvider { DBSchema GetSchema(SqlDataConnection connection, SchemaLoadingMode schemaLoadingMode); }
    public interface IDBSchemaProviderEx {
        DBTable[] GetTables(SqlDataConnection connection, params string[] tableList);
        DBTable[] GetViews(SqlDataConnection connection, params string[] viewList);
        DBStoredProcedure[] GetProcedures(SqlDataConnection connection, params string[] procedureList);
        void LoadColumns(SqlDataConnection connection, params DBTable[] tables);
    }
    public class DBSchemaProvider : IDBSchemaProvider {
        public DBSchema GetSchema(SqlDataConnection connection, SchemaLoadingMode schemaLoadingMode) => new DBSchema();
    }
    public class DBSchemaProviderEx : IDBSchemaProviderEx {
        public DBTable[] GetTables(SqlDataConnection connection, params string[] tableList) => new DBTable[0];
        public DBTable[] GetViews(SqlDataConnection connection, params string[] viewList) => new DBTable[0];
        public DBStoredProcedure[] GetProcedures(SqlDataConnection connection, params string[] procedureList) => new DBStoredProcedure[0];
        public void LoadColumns(SqlDataConnection connection, params DBTable[] tables) { }
    }
}
namespace DevExpress.DataAccess.Sql.Design { class __Ns { } }
namespace DevExpress.DataAccess.MongoDB {
    public class MongoDBDataConnection : Native.IDataConnection, Native.INamedItem {
        public MongoDBDataConnection(string connectionString) { ConnectionString = connectionString; }
        public MongoDBDataConnection(MongoDBDataConnection other) : this(other.ConnectionString) { Name = other.Name; StoreConnectionNameOnly = other.StoreConnectionNameOnly; }
        public string ConnectionString { get; }
        public string Name { get; set; }
        public bool StoreConnectionNameOnly { get; set; }
        public string CreateConnectionString(bool blackoutCredentials) => ConnectionString;
    }
}
namespace DevExpress.DataAccess.EntityFramework {
    public class BeforeLoadCustomAssemblyEventArgs : EventArgs { public string AssemblyPath { get; set; } public bool AllowLoading { get; set; } }
    public class EFConnectionParameters { public string ConnectionString { get; set; } public string ConnectionStringName { get; set; } public Type Source { get; set; } }
    public class EFDataSource : Component { public static event EventHandler<BeforeLoadCustomAssemblyEventArgs> BeforeLoadCustomAssemblyGlobal; }
}
namespace DevExpress.DataAccess.ObjectBinding {
    public class ObjectDataSource : Component, IDataComponent, IServiceProvider {
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        string name; public string Name { get => Site?.Name ?? name; set => name = value; }
        public Type ResolveType() => DataSource as Type ?? DataSource?.GetType();
        object IServiceProvider.GetService(Type serviceType) => GetService(serviceType);
    }
}
namespace DevExpress.DataAccess.Json { public class JsonDataSource : Component, IDataComponent { string name; public string Name { get => Site?.Name ?? name; set => name = value; } public string DataMember { get; set; } } }
namespace DevExpress.DataAccess.Excel {
    public interface IExcelSchemaProvider { }
    public class ExcelSchemaProvider : IExcelSchemaProvider { }
}
namespace DevExpress.DataAccess.ExpressionEditor { class __Ns { } }
namespace DevExpress.DataAccess.Bindings { class __Ns { } }
namespace DevExpress.Compatibility.System.CodeDom { class __Ns { } }
