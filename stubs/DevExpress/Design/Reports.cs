// Stand-in for the DevExpress XtraReports/XtraPrinting object model (report, controls, parameters, serialization, storage, diagnostics) as the report designer part uses it: plain components that keep state; the code generator base writes real source.
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DevExpress.Utils.Serializing.Helpers;

namespace DevExpress.XtraReports {
    public enum ScriptLanguage { CSharp, VisualBasic, JScript }
    public class ReportInitializer {
        public ReportInitializer(UI.XtraReport report, string resourceName) { Report = report; ResourceName = resourceName; }
        public UI.XtraReport Report { get; }
        public string ResourceName { get; }
        public T GetControl<T>(string name) where T : UI.XRControl => Report.AllControls<T>().FirstOrDefault(x => x.Name == name);
        public Parameters.Parameter GetParameter(string name) => Report.Parameters.FirstOrDefault(x => x.Name == name);
    }
    public interface IReport : IComponent { }
}
namespace DevExpress.XtraReports.UI {
    using DevExpress.XtraPrinting;
    using DevExpress.XtraReports.Parameters;
    public enum DataBindingMode { Bindings, Expressions, ExpressionsAdvanced }
    public static class DataBindingModeExtensions {
        public static bool HasExpressions(this DataBindingMode mode) => mode != DataBindingMode.Bindings;
        public static bool HasBindings(this DataBindingMode mode) => mode == DataBindingMode.Bindings;
    }
    public enum BandKind { None, TopMargin, ReportHeader, PageHeader, GroupHeader, Detail, DetailReport, GroupFooter, ReportFooter, PageFooter, BottomMargin, SubBand }
    public enum ReportUnit { HundredthsOfAnInch, TenthsOfAMillimeter, Pixels }
    public class BasicExpressionBinding {
        public BasicExpressionBinding() { }
        public BasicExpressionBinding(string propertyName, string expression) { PropertyName = propertyName; Expression = expression; }
        public string PropertyName { get; set; }
        public string Expression { get; set; }
    }
    public class ExpressionBinding : BasicExpressionBinding {
        public ExpressionBinding(string eventName, string propertyName, string expression) : base(propertyName, expression) { EventName = eventName; }
        public string EventName { get; set; }
    }
    public class ExpressionBindingCollection : Collection<ExpressionBinding> {
        public void AddExpression(string eventName, string propertyName, string expression) => Add(new ExpressionBinding(eventName, propertyName, expression));
        public void RemoveExpression(string eventName, string propertyName) { foreach(var item in this.Where(x => x.EventName == eventName && x.PropertyName == propertyName).ToList()) Remove(item); }
    }
    public class BasicExpressionBindingCollection : Collection<BasicExpressionBinding> {
        public void RemoveExpression(string propertyName) { foreach(var item in this.Where(x => x.PropertyName == propertyName).ToList()) Remove(item); }
    }
    public class XRControlStyle : Component { string name; public string Name { get => Site?.Name ?? name; set => name = value; } }
    public class FormattingRule : Component { string name; public string Name { get => Site?.Name ?? name; set => name = value; } }
    public class CalculatedField : Component { string name; public string Name { get => Site?.Name ?? name; set => name = value; } }
    public class XRControlCollection : Collection<XRControl> {
        readonly XRControl owner;
        public XRControlCollection(XRControl owner) { this.owner = owner; }
        protected override void InsertItem(int index, XRControl item) { item.Parent = owner; base.InsertItem(index, item); }
    }
    public class XRControl : Component, IBrickOwner {
        public XRControl() { Controls = new XRControlCollection(this); }
        string name; public string Name { get => Site?.Name ?? name; set => name = value; }
        public virtual string ControlType => GetType().FullName;
        public XRControl Parent { get; internal set; }
        public XRControlCollection Controls { get; }
        public ExpressionBindingCollection ExpressionBindings { get; } = new ExpressionBindingCollection();
        public XRControlStyle Style { get; set; }
        public float Dpi { get; set; } = 100f;
        public RectangleF BoundsF { get; set; } = new RectangleF(0, 0, 100, 25);
        public int Width { get => (int)BoundsF.Width; set => BoundsF = new RectangleF(BoundsF.Location, new SizeF(value, BoundsF.Height)); }
        public int Height { get => (int)BoundsF.Height; set => BoundsF = new RectangleF(BoundsF.Location, new SizeF(BoundsF.Width, value)); }
        public Band Band => this as Band ?? Parent?.Band;
        public XtraReportBase Report => this as XtraReportBase ?? Parent?.Report;
        public XtraReport RootReport => Parent?.RootReport ?? this as XtraReport;
        public bool ReportIsLoading => RootReport?.Loading ?? false;
        public XRControlStyle GetEffectiveStyle() => Style ?? Parent?.GetEffectiveStyle() ?? new XRControlStyle();
        public IEnumerable<XRControl> AllControls() => Controls.SelectMany(x => new[] { x }.Concat(x.AllControls()));
        public IEnumerable<T> AllControls<T>() where T : XRControl => AllControls().OfType<T>();
        protected virtual VisualBrick CreateBrick(VisualBrick[] childrenBricks) => new VisualBrick(this);
        protected virtual void PutStateToBrick(VisualBrick brick, PrintingSystemBase ps) => brick.Owner = this;
    }
    public class XRLabel : XRControl { }
    public class XRCharacterComb : XRLabel { }
    public class XRCheckBox : XRControl { }
    public class XRRichText : XRControl { }
    public class XRPictureBox : XRControl { }
    public class XRPanel : XRControl { }
    public class XRTable : XRControl { }
    public class XRLine : XRControl { }
    public class XRShape : XRControl { }
    public class XRBarCode : XRControl { }
    public class XRChart : XRControl { }
    public class XRCrossTab : XRControl { }
    public class XRPivotGrid : XRControl { }
    public class XRGauge : XRControl { }
    public class XRSparkline : XRControl { }
    public class XRTableOfContents : XRControl { }
    public class XRPageInfo : XRControl { }
    public class XRPageBreak : XRControl { }
    public class XRCrossBandLine : XRControl { }
    public class XRCrossBandBox : XRControl { }
    public class XRPdfContent : XRControl { }
    public class XRPdfSignature : XRControl { }
    public class SubreportBase : XRControl { public XtraReport ReportSource { get; set; } public string ReportSourceUrl { get; set; } }
    public class XRSubreport : SubreportBase { }
    public class Band : XRControl { public virtual BandKind BandKind => BandKind.None; }
    public class DetailBand : Band { public override BandKind BandKind => BandKind.Detail; }
    public class XtraReportBase : Band { public PrintingSystemBase GetPrintingSystem() => RootReport?.PrintingSystem; }
    public class XtraReport : XtraReportBase, IReport, IServiceProvider {
        readonly ServiceContainer services = new ServiceContainer();
        public XtraReport() { PrintingSystem = new PrintingSystemBase(); }
        internal bool Loading { get; set; }
        public PrintingSystemBase PrintingSystem { get; }
        public ReportUnit ReportUnit { get; set; }
        public ScriptLanguage ScriptLanguage { get; set; }
        public string ScriptsSource { get; set; }
        public string ScriptReferences { get; set; }
        public Collection<Parameter> Parameters { get; } = new Collection<Parameter>();
        public void AddService<T>(T service) => services.AddService(typeof(T), service);
        object IServiceProvider.GetService(Type serviceType) => services.GetService(serviceType) ?? GetService(serviceType);
        public void ValidateScripts(string[] references, Diagnostics.IErrorContainer errorContainer) { }
        public XElement SaveLayoutToXElement() => new XElement("XtraReportsLayoutSerializer",
            new XAttribute("ControlType", ControlType), new XAttribute("Name", Name ?? string.Empty), new XAttribute("ScriptLanguage", ScriptLanguage),
            ControlsElement(this));
        static XElement ControlsElement(XRControl parent) => new XElement("Controls", parent.Controls.Select(c => new XElement("Item", new XAttribute("ControlType", c.ControlType), new XAttribute("Name", c.Name ?? string.Empty), ControlsElement(c))));
        static void LoadControls(XRControl parent, XElement element, bool ignoreErrors) {
            foreach(var item in element.Elements("Controls").Elements("Item")) {
                var type = typeof(XRControl).Assembly.GetType((string)item.Attribute("ControlType"), !ignoreErrors);
                if(type == null) continue;
                var control = (XRControl)Activator.CreateInstance(type);
                control.Name = (string)item.Attribute("Name");
                parent.Controls.Add(control);
                LoadControls(control, item, ignoreErrors);
            }
        }
        public void SaveLayoutToXml(string fileName) => SaveLayoutToXElement().Save(fileName);
        public void SaveLayoutToXml(Stream stream) => SaveLayoutToXElement().Save(stream);
        public void LoadLayoutInternal(Stream stream, bool ignoreErrors) {
            Loading = true;
            try {
                var root = XElement.Load(stream);
                Name = (string)root.Attribute("Name");
                if(Enum.TryParse((string)root.Attribute("ScriptLanguage"), out ScriptLanguage language)) ScriptLanguage = language;
                LoadControls(this, root, ignoreErrors);
            } finally { Loading = false; }
        }
        public static XtraReport FromStreamInternal(Stream stream, bool loadState, bool ignoreErrors) { var report = new XtraReport(); report.LoadLayoutInternal(stream, ignoreErrors); return report; }
    }
}
namespace DevExpress.XtraReports.UI.Native { class __Ns { } }
namespace DevExpress.XtraReports.UI.PivotGrid {
    public interface IPivotGridDataContainerCore { object Data { get; } }
    public class XRPivotGridData { public XRPivotGridData(UI.XRPivotGrid pivotGrid) { XRPivotGrid = pivotGrid; } public UI.XRPivotGrid XRPivotGrid { get; } }
    public class XRPivotGridField : Component, IPivotGridDataContainerCore {
        public XRPivotGridField(UI.XRPivotGrid pivotGrid) { Data = new XRPivotGridData(pivotGrid); }
        string name; public string Name { get => Site?.Name ?? name; set => name = value; }
        public object Data { get; }
    }
}
namespace DevExpress.XtraReports.Parameters {
    public class Parameter : Component {
        string name; public string Name { get => Site?.Name ?? name; set => name = value; }
        public Type Type { get; set; } = typeof(string);
        public object Value { get; set; }
        public UI.BasicExpressionBindingCollection ExpressionBindings { get; } = new UI.BasicExpressionBindingCollection();
    }
}
namespace DevExpress.XtraReports.Native {
    using DevExpress.XtraReports.UI;
    using System.Globalization;
    public static class ParameterHelper {
        public static object GetDefaultValue(Type type) => type == null || !type.IsValueType ? null : Activator.CreateInstance(type);
        public static bool TryConvertValue(object value, out object result, Type type, CultureInfo culture) {
            result = null;
            try {
                if(value == null || type == null) return false;
                var target = Nullable.GetUnderlyingType(type) ?? type;
                result = target.IsEnum ? Enum.Parse(target, value.ToString()) : target.IsInstanceOfType(value) ? value : TypeDescriptor.GetConverter(target).ConvertFrom(null, culture, value.ToString());
                return true;
            } catch { return false; }
        }
    }
    public interface IDesignerSettingsService { void LoadSettings(); void SaveSettings(); }
    public interface IExtensionsProvider { IDictionary<string, string> Extensions { get; } }
    public interface IReportStorageTool {
        bool CanSetData(string url);
        byte[] GetData(string url);
        bool IsValidUrl(string url);
        void SetData(XtraReport report, string url);
        void SetData(XtraReport report, Stream stream);
    }
    public interface IReportStorageTool2 { void AfterGetData(string url, XtraReport report); }
    public interface IReportStorageToolInteractive {
        string GetNewUrl();
        string[] GetStandardUrls(ITypeDescriptorContext context);
        bool GetStandardUrlsSupported(ITypeDescriptorContext context);
        string SetNewData(XtraReport report, string defaultUrl);
    }
    public class ReportStorageTool : IReportStorageTool {
        public bool CanSetData(string url) => !string.IsNullOrEmpty(url) && Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(url)));
        public byte[] GetData(string url) => File.Exists(url) ? File.ReadAllBytes(url) : null;
        public bool IsValidUrl(string url) => File.Exists(url);
        public void SetData(XtraReport report, string url) => report.SaveLayoutToXml(url);
        public void SetData(XtraReport report, Stream stream) => report.SaveLayoutToXml(stream);
    }
    public static class ReportStorageService { public static IReportStorageTool Tool { get; private set; } public static void RegisterTool(IReportStorageTool tool) => Tool = tool; }
    public static class ReportStorageServiceInteractive { public static IReportStorageToolInteractive Tool { get; private set; } public static void RegisterTool(IReportStorageToolInteractive tool) => Tool = tool; }
    public static class ReportEnvironment {
        public static string GetFolderPath() => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DevExpress", "XtraReports");
    }
    public static class ProjectTypeGuids {
        public const string VisualBasic = "{F184B08F-C81C-45F6-A57F-5ABD9991F28F}";
        public const string VisualBasicCps = "{778DAE3C-4631-46EA-AA77-85C1314464D9}";
        public static ScriptLanguage GetLanguage(string projectKind) =>
            string.Equals(projectKind, VisualBasic, StringComparison.OrdinalIgnoreCase) || string.Equals(projectKind, VisualBasicCps, StringComparison.OrdinalIgnoreCase) ? ScriptLanguage.VisualBasic : ScriptLanguage.CSharp;
    }
    public static class ScriptLanguageExtensions {
        public static string GetFileExtension(this ScriptLanguage language) => language == ScriptLanguage.VisualBasic ? ".vb" : language == ScriptLanguage.JScript ? ".js" : ".cs";
        public static string GetProviderName(this ScriptLanguage language) => language == ScriptLanguage.VisualBasic ? "VisualBasic" : "CSharp";
    }
    public interface IObject { string Name { get; } }
    public class ObjectStorageInfo : IObject { public string Name { get; set; } public object Content { get; set; } }
    public static class SerializationService {
        public static bool SerializeObject(object value, out string result, IExtensionsProvider extensionsProvider) {
            result = null;
            if(value == null) return false;
            var converter = TypeDescriptor.GetConverter(value);
            if(!converter.CanConvertTo(typeof(string)) || !converter.CanConvertFrom(typeof(string))) return false;
            result = converter.ConvertToInvariantString(value);
            return true;
        }
    }
    public abstract class ReportCodeGeneratorBase {
        readonly List<KeyValuePair<string, Type>> variables = new List<KeyValuePair<string, Type>>();
        protected abstract string ClassName { get; }
        protected abstract string NamespaceName { get; }
        protected abstract Type BaseType { get; }
        public ScriptLanguage Language { get; set; }
        protected void AddVariable(string name, IComponent component) => variables.Add(new KeyValuePair<string, Type>(name, component.GetType()));
        protected virtual void AfterGenerateCodeTree(CodeTypeDeclaration type) { }
        public string GenerateSource() {
            var type = new CodeTypeDeclaration(ClassName) { IsClass = true };
            type.BaseTypes.Add(new CodeTypeReference(BaseType, CodeTypeReferenceOptions.GlobalReference));
            foreach(var v in variables)
                type.Members.Add(new CodeMemberField(new CodeTypeReference(v.Value, CodeTypeReferenceOptions.GlobalReference), v.Key) { Attributes = MemberAttributes.Private });
            AfterGenerateCodeTree(type);
            var ns = new CodeNamespace(NamespaceName ?? string.Empty);
            ns.Types.Add(type);
            var unit = new CodeCompileUnit();
            unit.Namespaces.Add(ns);
            using(var provider = CodeDomProvider.CreateProvider(Language.GetProviderName()))
            using(var writer = new StringWriter(CultureInfo.InvariantCulture)) {
                provider.GenerateCodeFromCompileUnit(unit, writer, new CodeGeneratorOptions { BracingStyle = "C", BlankLinesBetweenMembers = false });
                return writer.ToString();
            }
        }
    }
}
namespace DevExpress.XtraReports.Native.Data { class __Ns { } }
namespace DevExpress.XtraReports.Native.Services { class __Ns { } }
namespace DevExpress.XtraReports.Services {
    using DevExpress.XtraReports.UI;
    public interface IReportProvider { XtraReport GetReport(string id, ReportProviderContext context); }
    public class ReportProviderContext { public XtraReport ReportSource { get; set; } public string Id { get; set; } }
    public class DefaultReportProvider : IReportProvider {
        public XtraReport GetReport(string id, ReportProviderContext context) {
            var data = Native.ReportStorageService.Tool?.GetData(id);
            return data == null ? null : LoadLayout(context, data);
        }
        protected virtual XtraReport LoadLayout(ReportProviderContext context, byte[] layout) { using(var s = new MemoryStream(layout)) return XtraReport.FromStreamInternal(s, true, true); }
    }
}
namespace DevExpress.XtraReports.Serialization {
    [AttributeUsage(AttributeTargets.Class)]
    public class SerializationContextAttribute : Attribute { public SerializationContextAttribute(Type contextType) { ContextType = contextType; } public Type ContextType { get; } }
    public interface ISupportGetSerializationProperties { PropertyDescriptorCollection GetProperties(object obj, IXtraPropertyCollection store); }
    public interface IRootXmlObject {
        void PerformAsLoad(Action0 action);
        bool ShouldSerializeLocalization { get; }
        Collection<Native.IObject> ObjectStorage { get; }
    }
    public class RootXmlObject : IRootXmlObject {
        public RootXmlObject(IComponent[] components) { Controls = components; }
        public IComponent[] Controls { get; }
        public void PerformAsLoad(Action0 action) => action();
        public bool ShouldSerializeLocalization => false;
        public Collection<Native.IObject> ObjectStorage { get; } = new Collection<Native.IObject>();
    }
    public class XtraReportsSerializationContext { public IRootXmlObject RootObject { get; set; } }
    public interface IDesignEventProvider { IEventBindingService EventBindingService { get; } }
    public class DesignEventProvider : IDesignEventProvider { public DesignEventProvider(IEventBindingService service) { EventBindingService = service; } public IEventBindingService EventBindingService { get; } }
    public abstract class XtraReportsXmlSerializerBase {
        protected XtraReportsXmlSerializerBase(XtraReportsSerializationContext context) { Context = context; }
        public XtraReportsSerializationContext Context { get; }
        public void SerializeRootObject(IRootXmlObject root, Stream stream) {
            var components = (root as RootXmlObject)?.Controls ?? new IComponent[0];
            new XElement("XtraReportsLayoutSerializer", components.Where(c => c != null).Select(c => new XElement("Item", new XAttribute("ControlType", c.GetType().FullName),
                TypeDescriptor.GetProperties(c).Cast<PropertyDescriptor>().Where(p => p.PropertyType.IsPrimitive || p.PropertyType == typeof(string)).Select(p => new XAttribute(p.Name, p.GetValue(c) ?? string.Empty))))).Save(stream);
        }
        public void DeserializeObject(IRootXmlObject root, Stream stream, string rootTypeName) => root.PerformAsLoad(() => XElement.Load(stream));
    }
    public class XRControlXmlSerializer : XtraReportsXmlSerializerBase { public XRControlXmlSerializer(XtraReportsSerializationContext context) : base(context) { } }
}
namespace DevExpress.XtraReports.Diagnostics {
    using DevExpress.XtraReports.UI;
    public enum ErrorSource { ReportCreator, DesignTime, Export, Scripts }
    public enum ErrorType { Error, Warning, Information, Message = Information }
    public interface IScriptData { int Line { get; } int Column { get; } }
    public class ScriptData : IScriptData { public int Line { get; set; } public int Column { get; set; } public string Error { get; set; } }
    public interface IErrorData {
        string Code { get; }
        string Message { get; }
        string Description { get; }
        object Data { get; }
        ErrorSource ErrorSource { get; }
        ErrorType ErrorType { get; }
    }
    public class ErrorData : IErrorData {
        public string Code { get; set; }
        public string Message { get; set; }
        public string Description { get; set; }
        public object Data { get; set; }
        public ErrorSource ErrorSource { get; set; }
        public ErrorType ErrorType { get; set; }
    }
    public class ControlErrorData : ErrorData { public ControlErrorData(XRControl control) { Data = control; } public XRControl Control => (XRControl)Data; }
    public static class ErrorDataExtensions {
        public static string GetHelpLink(this IErrorData data) => string.IsNullOrEmpty(data?.Code) ? null : "https://docs.example/reports/" + data.Code;
        public static string GetToolTip(this IErrorData data) => data?.Description ?? data?.Message;
    }
    public class ErrorCollectionChangedEventArgs : EventArgs {
        public ErrorCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction action, IList<IErrorData> items) { Action = action; Items = items; }
        public System.Collections.Specialized.NotifyCollectionChangedAction Action { get; }
        public IList<IErrorData> Items { get; }
    }
    public interface IErrorContainer {
        event EventHandler<ErrorCollectionChangedEventArgs> DataChanged;
        void Add(IErrorData data);
        void RemoveRange(ErrorSource source);
    }
}
namespace DevExpress.XtraReports.ErrorPanel.Native {
    using System.Collections.Specialized;
    using DevExpress.Data.Utils;
    using DevExpress.XtraReports.Diagnostics;
    public interface IErrorEntry { int Line { get; set; } int Column { get; set; } }
    public static class ErrorPanelHelper { public static string GetDisplayName(ErrorSource source) => source == ErrorSource.ReportCreator ? "Report Creation" : source == ErrorSource.DesignTime ? "Preview" : source.ToString(); }
    public abstract class ErrorDataSync<T> : IDisposable {
        readonly IList list;
        readonly ISyncInvoke syncInvoke;
        protected ErrorDataSync(IList list, ISyncInvoke syncInvoke, RecurrentInvoker invoker) { this.list = list; this.syncInvoke = syncInvoke; Invoker = invoker; }
        protected RecurrentInvoker Invoker { get; }
        protected abstract T CreateItem(IErrorData error);
        protected abstract IErrorData GetError(T item);
        protected abstract void BeginUpdate(NotifyCollectionChangedAction action);
        protected abstract void EndUpdate(NotifyCollectionChangedAction action);
        public void BeginSync(ErrorCollectionChangedEventArgs e) => syncInvoke.Invoke(() => Sync(e));
        void Sync(ErrorCollectionChangedEventArgs e) {
            BeginUpdate(e.Action);
            try {
                if(e.Action == NotifyCollectionChangedAction.Add) foreach(var error in e.Items) list.Add(CreateItem(error));
                else if(e.Action == NotifyCollectionChangedAction.Remove) foreach(var item in list.OfType<T>().Where(x => e.Items.Contains(GetError(x))).ToList()) list.Remove(item);
                else if(e.Action == NotifyCollectionChangedAction.Reset) list.Clear();
            } finally { EndUpdate(e.Action); }
        }
        public virtual void Dispose() { }
    }
}
namespace DevExpress.XtraReports.Design.ErrorList {
    using DevExpress.XtraReports.Diagnostics;
    public class ErrorNavigator {
        readonly IServiceProvider serviceProvider;
        public ErrorNavigator(IServiceProvider serviceProvider) { this.serviceProvider = serviceProvider; }
        public void Navigate(IErrorData data) {
            var selection = serviceProvider?.GetService(typeof(ISelectionService)) as ISelectionService;
            if(data?.Data is UI.XRControl control) selection?.SetSelectedComponents(new[] { control });
        }
    }
}
namespace DevExpress.XtraReports.Expressions {
    public class ExpressionBindingDescription {
        public ExpressionBindingDescription(bool bindable) { Bindable = bindable; BindableProperties = new string[0]; EventNames = new string[0]; }
        public ExpressionBindingDescription(string[] eventNames, int position, string[] bindableProperties, string scopeName) { Bindable = true; EventNames = eventNames; Position = position; BindableProperties = bindableProperties ?? new string[0]; ScopeName = scopeName; }
        public ExpressionBindingDescription(string[] eventNames, int position, Type surrogateType, string scopeName) : this(eventNames, position, new string[0], scopeName) { SurrogateType = surrogateType; }
        public bool Bindable { get; }
        public string[] EventNames { get; }
        public int Position { get; }
        public string[] BindableProperties { get; }
        public Type SurrogateType { get; }
        public string ScopeName { get; }
    }
    public static class ExpressionBindingDescriptor {
        static readonly Dictionary<Type, Dictionary<string, ExpressionBindingDescription>> descriptions = new Dictionary<Type, Dictionary<string, ExpressionBindingDescription>>();
        public static void SetPropertyDescription(Type type, string propertyName, ExpressionBindingDescription description) {
            if(!descriptions.TryGetValue(type, out var map)) descriptions[type] = map = new Dictionary<string, ExpressionBindingDescription>();
            map[propertyName] = description;
        }
        public static ExpressionBindingDescription GetPropertyDescription(Type type, string propertyName) {
            for(var t = type; t != null; t = t.BaseType)
                if(descriptions.TryGetValue(t, out var map) && map.TryGetValue(propertyName, out var d)) return d;
            return null;
        }
    }
}
namespace DevExpress.XtraReports.Expressions.Native {
    using DevExpress.XtraReports.UI;
    public static class ExpressionHelper { public static bool SupportExpression(DataBindingMode mode, object instance) => mode.HasExpressions() && (instance is XRControl || instance is Parameters.Parameter); }
    public class PropertyPathInfo { public string Path { get; set; } public string Pattern { get; set; } }
    public class PropsProcessorBase {
        readonly object owner;
        PropsProcessorBase(object owner) { this.owner = owner; }
        public static PropsProcessorBase CreatePropsProcessor(object owner) => new PropsProcessorBase(owner);
        public PropertyPathInfo FindControlElementFullPropertyPath(object element, XRControl control, string propertyPath) {
            var name = TypeDescriptor.GetProperties(control).Cast<PropertyDescriptor>().FirstOrDefault(p => ReferenceEquals(p.GetValue(control), element))?.Name;
            return name == null ? null : new PropertyPathInfo { Path = name + "." + propertyPath, Pattern = name + "." + propertyPath };
        }
    }
}
namespace DevExpress.XtraReports.Expressions.Native.Design {
    using DevExpress.XtraReports.Expressions;
    using DevExpress.XtraReports.Parameters;
    public static class PropertyGridExpressionHelper {
        public static Tuple<Parameter, string> GetParameterData(Parameter parameter, string propertyPath) => Tuple.Create(parameter, propertyPath);
        public static ExpressionBindingDescription GetExpressionBindingDescription(IComponent component, ref string propertyPath) =>
            component == null ? null : ExpressionBindingDescriptor.GetPropertyDescription(component.GetType(), propertyPath) ?? new ExpressionBindingDescription(new[] { "BeforePrint" }, 0, new string[0], null);
    }
}
namespace DevExpress.XtraReports.Localization {
    [AttributeUsage(AttributeTargets.Property)]
    public class XRLocalizableAttribute : Attribute { public XRLocalizableAttribute(bool isLocalizable) { IsLocalizable = isLocalizable; } public bool IsLocalizable { get; } }
}
namespace DevExpress.XtraReports.Localization.Native { public interface ILocalizationService { string Language { get; set; } } }
namespace DevExpress.XtraReports.UserDesigner {
    public enum ReportCommand { NewReport, NewReportWizard, OpenFile, SaveFile, SaveFileAs, SaveAll, Exit, VerbImport, VerbReportWizard }
    public enum CommandVisibility { None, Verb, Toolbar, All }
}
namespace DevExpress.XtraReports.UserDesigner.Native {
    using DevExpress.XtraReports.UI;
    public interface IDataBindingService { DataBindingMode Mode { get; } }
    public interface IPropertyGridService { void RestoreItemState(); }
    public class MethodInvokeHelper {
        bool pending;
        public bool CanInvoke => !pending;
        public void BeginInvoke(Action action) {
            pending = true;
            System.Windows.Forms.Application.Idle += Handler;
            void Handler(object s, EventArgs e) { System.Windows.Forms.Application.Idle -= Handler; pending = false; action(); }
        }
    }
}
namespace DevExpress.XtraReports.ReportGallery {
    public class GalleryItem { public string Id { get; set; } public string Name { get; set; } }
    public class Gallery { public List<GalleryItem> Items { get; } = new List<GalleryItem>(); }
}
namespace DevExpress.XtraReports.Converter { class __Ns { } }
namespace DevExpress.XtraReports.Extensions { class __Ns { } }
namespace DevExpress.XtraReports.ScriptGenerator { class __Ns { } }
namespace DevExpress.XtraReports.Soap.Native { class __Ns { } }
namespace DevExpress.XtraReports.Import.ReportingServices {
    public class DataPair { }
    public class UnitConverter { }
    public class CrystalConverterSubreportGeneratedEventArgs : EventArgs { }
}
namespace DevExpress.XtraReports.Import.ReportingServices.Expressions { public class ExpressionParserResult { } }
namespace DevExpress.XtraPrinting {
    public interface IBrickOwner { }
    public enum ImageSizeMode { Normal, StretchImage, ZoomImage, AutoSize }
    public enum ImageAlignment { TopLeft, TopCenter, MiddleCenter }
    public class PageSettings { public int PaperKind { get; set; } public void SaveToStream(Stream stream) { var w = new StreamWriter(stream); w.Write(PaperKind); w.Flush(); } }
    public class PrintingSystemBase : IServiceContainer {
        readonly ServiceContainer services = new ServiceContainer();
        public PageSettings PageSettings { get; } = new PageSettings();
        public Document Document { get; } = new Document();
        public void AddService(Type serviceType, object serviceInstance) => services.AddService(serviceType, serviceInstance);
        public void AddService(Type serviceType, object serviceInstance, bool promote) => services.AddService(serviceType, serviceInstance, promote);
        public void AddService(Type serviceType, ServiceCreatorCallback callback) => services.AddService(serviceType, callback);
        public void AddService(Type serviceType, ServiceCreatorCallback callback, bool promote) => services.AddService(serviceType, callback, promote);
        public void RemoveService(Type serviceType) => services.RemoveService(serviceType);
        public void RemoveService(Type serviceType, bool promote) => services.RemoveService(serviceType, promote);
        public object GetService(Type serviceType) => services.GetService(serviceType);
    }
    public class Document { public bool IsCreating { get; set; } }
    public class VisualBrick { public VisualBrick() { } public VisualBrick(IBrickOwner owner) { Owner = owner; } public IBrickOwner Owner { get; set; } }
    public class ImageBrick : VisualBrick {
        public ImageBrick(IBrickOwner owner) : base(owner) { }
        public ImageBrick(IBrickOwner owner, object unused) : base(owner) { }
        public ImageSizeMode SizeMode { get; set; }
        public ImageAlignment ImageAlignment { get; set; }
        public Drawing.ImageSource ImageSource { get; set; }
        public bool UseImageResolution { get; set; }
    }
    public static class Accessor { public static PropertyDescriptor GetPropertyDescriptor(object component, string name) => TypeDescriptor.GetProperties(component)[name]; }
    public static class GraphicsUnitConverter { public static RectangleF Convert(RectangleF rect, float fromDpi, float toDpi) => new RectangleF(rect.X * toDpi / fromDpi, rect.Y * toDpi / fromDpi, rect.Width * toDpi / fromDpi, rect.Height * toDpi / fromDpi); }
}
namespace DevExpress.XtraPrinting.Drawing {
    public class DXImage { public DXImage(Image image) { Image = image; } public Image Image { get; } }
    public class ImageSource {
        public ImageSource(DXImage image) { Image = image?.Image; }
        public ImageSource(Image image) { Image = image; }
        public Image Image { get; }
        public static ImageSource FromBytes(byte[] bytes) { if(bytes == null) return null; using(var s = new MemoryStream(bytes)) return new ImageSource(new Bitmap(Image.FromStream(s))); }
    }
    public static class DXImageExtensions { public static DXImage ToDXImage(this Image image) => new DXImage((Image)image.Clone()); }
}
namespace DevExpress.XtraPrinting.Native {
    using System.Diagnostics;
    public static class Helper { public static TValue GetValueOrDefault<TKey, TValue>(IDictionary<TKey, TValue> dictionary, TKey key, TValue defaultValue) => dictionary.TryGetValue(key, out var v) ? v : defaultValue; }
    public class Locker {
        int count;
        public bool IsLocked => count > 0;
        public void Lock() => count++;
        public void Unlock() => count--;
    }
    public static class TaskHelper { public static System.Threading.Tasks.Task CompletedTask => System.Threading.Tasks.Task.FromResult(true); }
    public static class Tracer { public static void TraceError(string category, Exception exception) => Trace.TraceError("{0}: {1}", category, exception); }
    public static class ProcessLaunchHelper { public static void Start(string fileName) => Process.Start(new ProcessStartInfo(fileName) { UseShellExecute = true }); }
    public class GdiGraphics { public GdiGraphics(Graphics graphics, PrintingSystemBase ps) { Graphics = graphics; PrintingSystem = ps; } public Graphics Graphics { get; } public PrintingSystemBase PrintingSystem { get; } }
    public static class PSBrickPaint {
        public static void DrawWarningRect(GdiGraphics graphics, RectangleF rect) { using(var pen = new Pen(Color.Red)) graphics.Graphics.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height); }
    }
    public static class ServiceContainerExtensions {
        public static void AddService<T>(this IServiceContainer container, T instance) => container.AddService(typeof(T), instance);
        public static void RemoveService<T>(this IServiceContainer container) => container.RemoveService(typeof(T));
        public static void ReplaceService(this IServiceContainer container, Type serviceType, ServiceCreatorCallback callback) { container.RemoveService(serviceType); container.AddService(serviceType, callback); }
        public static void ReplaceService(this IServiceContainer container, Type serviceType, object instance) { container.RemoveService(serviceType); container.AddService(serviceType, instance); }
    }
}
namespace DevExpress.XtraPrinting.Native.Extensions { class __Ns { } }
namespace DevExpress.XtraPrinting.Native.Controls.InfoBar { class __Ns { } }
namespace DevExpress.XtraPrinting.Preview {
    public interface IBackgroundService { void Invoke(Action action); }
    public class BackgroundService : IBackgroundService { public void Invoke(Action action) => System.Threading.Tasks.Task.Run(action); }
}
namespace DevExpress.Printing.Utils { class __Ns { } }
namespace DevExpress.XtraCharts { public class ChartElement { } }
namespace DevExpress.XtraCharts.Design {
    public class FakeComponent : Component { public FakeComponent(object parent, object obj) { Parent = parent; Object = obj; } public object Parent { get; } public object Object { get; } }
    public class ChartLocalizablePropertiesFilter {
        readonly object component;
        public ChartLocalizablePropertiesFilter(object component) { this.component = component; }
        public PropertyDescriptor[] GetProperties(Attribute[] attributes) => TypeDescriptor.GetProperties(component, attributes).Cast<PropertyDescriptor>()
            .Where(p => (p.Attributes[typeof(DevExpress.XtraReports.Localization.XRLocalizableAttribute)] as DevExpress.XtraReports.Localization.XRLocalizableAttribute)?.IsLocalizable == true || p.PropertyType == typeof(string)).ToArray();
    }
}
namespace DevExpress.PivotGrid.Design { class __Ns { } }
namespace DevExpress.XtraReports.Parameters.Native { class __Ns { } }
