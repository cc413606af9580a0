// Stand-in for the DevExpress report designer surface (XtraReports.Design: designers, tab controls, tool items, commands, mouse targets, user designer form): plain, state only, nothing rendered.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Drawing;
using System.Drawing.Design;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DevExpress.XtraReports.UI;

namespace DevExpress.Utils {
    public class AttributeProvider<T> {
        readonly Attribute attribute;
        bool provided;
        public AttributeProvider(Attribute attribute) { this.attribute = attribute; }
        public void ProvideAttribute() { if(provided) return; TypeDescriptor.AddAttributes(typeof(T), attribute); provided = true; }
    }
}
namespace DevExpress.Data.Access {
    public class CustomTypeDescriptorBase : CustomTypeDescriptor { }
}
namespace DevExpress.XtraReports.Design {
    using DevExpress.Data.Utils;
    using DevExpress.Utils.Design;
    public static class ReportToolItemKindHelper {
        public static readonly Guid FieldList = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A01");
        public static readonly Guid GroupAndSort = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A02");
        public static readonly Guid ReportExplorer = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A03");
        public static readonly Guid ReportGallery = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A04");
        public static readonly Guid ErrorList = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A05");
        public static readonly Guid FormattingBar = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A06");
        public static readonly Guid Menu = new Guid("A5C4E0C1-6B8E-4E4C-9B0B-1C8C3D2F7A07");
    }
    public interface IReportToolItem : IToolItem { void Disable(); void Enable(); }
    public interface IReportToolShell : IToolShell { void Disable(); void Enable(); }
    public interface IPropertyFilterService { void FilterProperties(IDictionary properties, object component); void FilterEvents(IDictionary events, object component); }
    public interface IVSInfoBarService {
        void ShowInfoBar(Microsoft.VisualStudio.Shell.InfoBarModel infoBar, InfoBarLocation location = InfoBarLocation.Document, string key = null);
        void CloseInfoBar(string key);
        bool HasInfoBar(string key);
        void ShowPendingBars();
    }
    public enum InfoBarLocation { MainWindow = -9069, Document = -5030 }
    [AttributeUsage(AttributeTargets.Class)]
    public class MouseTargetAttribute : Attribute { public MouseTargetAttribute(Type targetType) { TargetType = targetType; } public Type TargetType { get; } }
    public static class DesignSR { public const string Verb_Import = "Import..."; public const string DataGridNoneString = "(none)"; }
    public class VSIconLoader {
        readonly IServiceProvider serviceProvider;
        readonly string name;
        public VSIconLoader(IServiceProvider serviceProvider, string name) { this.serviceProvider = serviceProvider; this.name = name; }
        public Bitmap Load() {
            var stream = typeof(VSIconLoader).Assembly.GetManifestResourceStream("Images." + name + ".png");
            return stream == null ? new Bitmap(16, 16) : new Bitmap(stream);
        }
    }
    public class VSReportLookAndFeelService : LookAndFeel.DesignService.ILookAndFeelService {
        public VSReportLookAndFeelService(IServiceProvider serviceProvider) { }
        public LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new LookAndFeel.UserLookAndFeel();
        public void InitializeRootLookAndFeel(LookAndFeel.UserLookAndFeel lookAndFeel) => lookAndFeel.ParentLookAndFeel = LookAndFeel;
    }
    public class ZoomService { float zoom = 1f; public float ZoomFactor { get => zoom; set { zoom = value; ZoomChanged?.Invoke(this, EventArgs.Empty); } } public event EventHandler ZoomChanged; }
    public class XRControlCodeDomSerializer : CodeDomSerializer { }
    public class ImageSourceEditor : UITypeEditor { }
    public class FieldListUserControl : XtraEditors.XtraUserControl { public FieldListUserControl(IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; } public IServiceProvider ServiceProvider { get; } }
    public class ReportExplorerUserControl : XtraEditors.XtraUserControl { }
    public class InheritanceHelperService { public InheritanceHelperService(IDesignerHost host) { Host = host; } protected IDesignerHost Host { get; } }
    public class ReportSourceEditor : UITypeEditor {
        protected virtual object CreateValue(IServiceProvider provider, string typeName) => typeName;
        protected virtual string GetTypeName(object value) => value?.GetType().FullName ?? string.Empty;
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) => UITypeEditorEditStyle.DropDown;
    }
    public class TypePickerBase : UITypeEditor {
        protected ITypeDescriptorContext context;
        protected IServiceProvider provider;
        protected Type RootType { get; }
        public TypePickerBase(Type rootType) { RootType = rootType; }
        protected object GetService(Type type) => context?.GetService(type) ?? provider?.GetService(type);
        protected virtual string[] GetTypeNames() => new string[0];
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) => UITypeEditorEditStyle.DropDown;
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) { this.context = context; this.provider = provider; return value; }
    }
    public class ReportSourcePicker : TypePickerBase { public ReportSourcePicker() : base(typeof(XtraReport)) { } public ReportSourcePicker(Type rootType) : base(rootType) { } public string[] TypeNames => GetTypeNames(); }
    public class ReportSourcePickerVS : ReportSourcePicker {
        public ReportSourcePickerVS(Type rootType) : base(rootType) { }
        protected virtual string[] GetIgnoreClassNames(IDesignerHost host) => new string[0];
    }
    public class TabPageInfo { public string Text { get; set; } public bool Visible { get; set; } = true; }
    public abstract class ReportTabControlBase : UserControl {
        protected readonly ReportDesignerBase reportDesigner;
        protected IDesignerHost host;
        protected XtraReport report;
        protected ReportTabControlBase(ReportDesignerBase reportDesigner) {
            this.reportDesigner = reportDesigner;
            host = reportDesigner?.DesignerHost;
            report = host?.RootComponent as XtraReport;
            Pages.AddRange(new[] { new TabPageInfo { Text = "Designer" }, new TabPageInfo { Text = "Preview" } });
        }
        public List<TabPageInfo> Pages { get; } = new List<TabPageInfo>();
        public int SelectedIndex { get; set; }
        public XtraPrinting.PrintingSystemBase PrintingSystem { get; protected set; } = new XtraPrinting.PrintingSystemBase();
        public T GetService<T>() => host == null ? default(T) : host.GetService(typeof(T)) is T t ? t : default(T);
        protected virtual void BeforeCreateDocument() { }
        protected virtual IReport CloneReport() => report;
        protected virtual void HandleSelectedTabIndexChanged() { }
        internal virtual void ValidateScripts(Diagnostics.IErrorContainer errorContainer) => report?.ValidateScripts(new string[0], errorContainer);
    }
    public class ReportTabControl : ReportTabControlBase {
        protected IServiceProvider serviceProvider;
        public ReportTabControl(ReportDesignerBase reportDesigner) : base(reportDesigner) { serviceProvider = reportDesigner?.DesignerHost; AddScriptsPage(); }
        protected virtual void AddScriptsPage() => Pages.Add(new TabPageInfo { Text = "Scripts" });
    }
    public abstract class RemoteReportTabControlBase : ReportTabControlBase {
        protected RemoteReportTabControlBase(ReportDesignerBase reportDesigner) : base(reportDesigner) { PrintingSystem = new ReportServer.Printing.RemotePrintingSystem(); Pages.Add(new TabPageInfo { Text = "Scripts" }); }
        public IReport PreviewReport { get; protected set; }
        protected virtual void OnReportServiceClientDemanded(object sender, ReportServer.Printing.ReportServiceClientDemandedEventArgs e) { }
        protected virtual DocumentServices.ServiceModel.DataContracts.InstanceIdentity CreateReportIdentity() => null;
        protected virtual void DisposePreviewReport() => PreviewReport = null;
        protected override IReport CloneReport() => PreviewReport = base.CloneReport();
    }
    public abstract class ReportDesignerBase : ComponentDesigner, IRootDesigner, IToolboxUser {
        public interface IServiceHelper {
            void AddService(Type serviceType, ServiceCreatorCallback callback);
            void ReplaceService(Type serviceType, ServiceCreatorCallback callback);
        }
        protected class ServiceHelper : IServiceHelper {
            readonly IServiceContainer container;
            public ServiceHelper(IServiceContainer container) { this.container = container; }
            public void AddService(Type serviceType, ServiceCreatorCallback callback) => container.AddService(serviceType, callback);
            public void ReplaceService(Type serviceType, ServiceCreatorCallback callback) { container.RemoveService(serviceType); container.AddService(serviceType, callback); }
            public void ReplaceService(Type serviceType, object instance) { container.RemoveService(serviceType); container.AddService(serviceType, instance); }
        }
        protected ServiceHelper servHelper;
        public IDesignerHost DesignerHost => Component?.Site?.GetService(typeof(IDesignerHost)) as IDesignerHost;
        public ReportTabControlBase ReportTabControl { get; protected set; }
        public bool IsActive { get; private set; }
        protected T GetService<T>() => GetService(typeof(T)) is T t ? t : default(T);
        protected abstract ReportTabControlBase CreateReportTabControl();
        protected virtual bool GetIsEmbeddedLocalizationMode(IDictionary properties = null) => false;
        protected virtual void OnDesignerActivate(object sender, EventArgs e) => IsActive = true;
        protected virtual void OnResetToolbox() { }
        public virtual bool GetToolSupported(ToolboxItem tool) => tool != null;
        public void ToolPicked(ToolboxItem tool) { }
        protected virtual void InitializeServiceHelper() { if(DesignerHost != null) servHelper = new ServiceHelper(DesignerHost); }
        protected virtual void InitializeWizardServices(IServiceHelper servHelper) { }
        protected virtual void ActivateMenuCommands() { }
        public virtual TypePickerBase CreateReportSourcePicker() => new ReportSourcePickerVS(typeof(XtraReport));
        protected virtual void OnComponentAdding(object source, ComponentEventArgs e) { }
        protected virtual IPropertyFilterService CreatePropertyFilterService() => null;
        protected virtual void OnLoadComplete(object sender, EventArgs e) { }
        protected virtual InheritanceHelperService GetInheritanceHelperService() => new InheritanceHelperService(DesignerHost);
        public override void Initialize(IComponent component) {
            base.Initialize(component);
            InitializeServiceHelper();
            if(servHelper != null) {
                InitializeWizardServices(servHelper);
                var propertyFilter = CreatePropertyFilterService();
                if(propertyFilter != null) servHelper.ReplaceService(typeof(IPropertyFilterService), propertyFilter);
                servHelper.ReplaceService(typeof(InheritanceHelperService), GetInheritanceHelperService());
                servHelper.ReplaceService(typeof(TypePickerBase), (container, type) => CreateReportSourcePicker());
            }
            ActivateMenuCommands();
            if(DesignerHost != null) {
                DesignerHost.LoadComplete += OnLoadComplete;
                if(DesignerHost.GetService(typeof(IComponentChangeService)) is IComponentChangeService changes) changes.ComponentAdding += OnComponentAdding;
            }
        }
        ViewTechnology[] IRootDesigner.SupportedTechnologies => new[] { ViewTechnology.Default };
        object IRootDesigner.GetView(ViewTechnology technology) => ReportTabControl ?? (ReportTabControl = CreateReportTabControl());
    }
    public class VSReportDesigner : ReportDesignerBase { protected override ReportTabControlBase CreateReportTabControl() => new ReportTabControl(this); }
    public class XRComponentDesigner : ComponentDesigner {
        public static string GetStylePropertyName(string name) => name;
        protected T GetService<T>() => GetService(typeof(T)) is T t ? t : default(T);
        public IDesignerHost DesignerHost => GetService(typeof(IDesignerHost)) as IDesignerHost;
    }
    public class XRControlDesignerBase : XRComponentDesigner {
        protected virtual void OnLoadComplete(EventArgs e) { }
        protected virtual SelectionRules GetSelectionRulesCore() => SelectionRules.Visible | SelectionRules.AllSizeable | SelectionRules.Moveable;
        public SelectionRules SelectionRules => GetSelectionRulesCore();
        protected virtual void GetFilteredProperties(List<string> names) { }
        protected virtual void RegisterActionLists(DesignerActionListCollection list) { }
        public override DesignerActionListCollection ActionLists { get { var list = new DesignerActionListCollection(); RegisterActionLists(list); return list; } }
        public override void Initialize(IComponent component) { base.Initialize(component); if(DesignerHost != null) DesignerHost.LoadComplete += (s, e) => OnLoadComplete(e); }
        protected override void PreFilterProperties(IDictionary properties) {
            base.PreFilterProperties(properties);
            var names = new List<string>();
            GetFilteredProperties(names);
            foreach(var name in names.Where(properties.Contains)) properties[name] = TypeDescriptor.CreateProperty(Component.GetType(), (PropertyDescriptor)properties[name], BrowsableAttribute.No);
        }
    }
    public class XRControlDesigner : XRControlDesignerBase { }
    public class _XRControlDesigner : XRControlDesigner { }
    public class _XRLabelDesigner : XRControlDesigner { }
    public class _XRCharacterCombDesigner : XRControlDesigner { }
    public class _XRCheckBoxDesigner : XRControlDesigner { }
    public class _XRRichTextDesigner : XRControlDesigner { }
    public class _XRPictureBoxDesigner : XRControlDesigner { }
    public class _XRPanelDesigner : XRControlDesigner { }
    public class _XRTableDesigner : XRControlDesigner { }
    public class _XRLineDesigner : XRControlDesigner { }
    public class _XRShapeDesigner : XRControlDesigner { }
    public class _XRBarCodeDesigner : XRControlDesigner { }
    public class _XRChartDesigner : XRControlDesigner { }
    public class _XRCrossTabDesigner : XRControlDesigner { }
    public class _XRPivotGridDesigner : XRControlDesigner { }
    public class _XRGaugeDesigner : XRControlDesigner { }
    public class _XRSparklineDesigner : XRControlDesigner { }
    public class _XRTableOfContentsDesigner : XRControlDesigner { }
    public class _XRPageInfoDesigner : XRControlDesigner { }
    public class _XRPageBreakDesigner : XRControlDesigner { }
    public class _XRCrossBandLineDesigner : XRControlDesigner { }
    public class _XRCrossBandBoxDesigner : XRControlDesigner { }
    public class _XRPdfContentDesigner : XRControlDesigner { }
    public class _XRPdfSignatureDesigner : XRControlDesigner { }
    public class _XRSubreportDesigner : XRControlDesigner {
        internal virtual XtraReport GetReportSourceInstance() => (Component as SubreportBase)?.ReportSource;
    }
    public class XRControlBaseDesignerActionList : DesignerActionList {
        public XRControlBaseDesignerActionList(XRControlDesigner designer) : base(designer.Component) { ControlDesigner = designer; }
        protected XRControlDesigner ControlDesigner { get; }
        protected void SetPropertyValue(object component, string name, object value) => TypeDescriptor.GetProperties(component)[name]?.SetValue(component, value);
        protected virtual void FillActionItemCollection(DesignerActionItemCollection actionItems) { }
        protected void AddPropertyItem(DesignerActionItemCollection actionItems, string memberName, string displayName) => actionItems.Add(new DesignerActionPropertyItem(memberName, displayName));
        public override DesignerActionItemCollection GetSortedActionItems() { var items = new DesignerActionItemCollection(); FillActionItemCollection(items); return items; }
    }
    public class XRFormattingControlDesignerActionList : XRControlBaseDesignerActionList { public XRFormattingControlDesignerActionList(XRControlDesigner designer) : base(designer) { } }
    public class XRSubReportDesignerActionList2 : XRControlBaseDesignerActionList { public XRSubReportDesignerActionList2(XRControlDesigner designer) : base(designer) { } }
    public static class PropInfoAccessor {
        public static PropertyDescriptor CreateProperty(object owner, string name, Attribute attribute) {
            var property = TypeDescriptor.GetProperties(owner)[name];
            return property == null ? null : TypeDescriptor.CreateProperty(owner.GetType(), property, attribute);
        }
    }
    public static class SubreportDesignerHelper {
        public static EnvDTE.CodeElement GetCodeElement(string typeName, IServiceProvider provider) {
            var item = provider?.GetService(typeof(EnvDTE.ProjectItem)) as EnvDTE.ProjectItem;
            var codeModel = item?.ContainingProject?.CodeModel;
            try { return codeModel?.CodeTypeFromFullName(typeName) as EnvDTE.CodeElement; } catch { return null; }
        }
    }
}
namespace DevExpress.XtraReports.Design.MouseTargets {
    using DevExpress.XtraPrinting;
    public class BandMouseEventArgs : MouseEventArgs { public BandMouseEventArgs(MouseButtons button, int clicks, int x, int y) : base(button, clicks, x, y, 0) { } }
    public class MouseTarget {
        public MouseTarget(XRControl xrControl, IServiceProvider servProvider) { XRControl = xrControl; ServiceProvider = servProvider; }
        public XRControl XRControl { get; }
        protected IServiceProvider ServiceProvider { get; }
        protected IDesignerHost Host => ServiceProvider?.GetService(typeof(IDesignerHost)) as IDesignerHost;
        public virtual void HandleDoubleClick(object sender, BandMouseEventArgs e) { }
    }
    public class SubreportMouseTarget : MouseTarget { public SubreportMouseTarget(XRControl xrControl, IServiceProvider servProvider) : base(xrControl, servProvider) { } }
}
namespace DevExpress.XtraReports.Design.Commands {
    public class FontServiceBase { }
    public class CommandBarFontService : FontServiceBase, IDisposable {
        public CommandBarFontService(IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; }
        public IServiceProvider ServiceProvider { get; }
        public bool Active { get; private set; }
        public bool CommandBarVisible { get; private set; } = true;
        public void Activate() => Active = true;
        public void Deactivate() => Active = false;
        public void Close() => Active = false;
        public void ToggleCommandBarVisibility() => CommandBarVisible = !CommandBarVisible;
        public void Dispose() => Active = false;
    }
}
namespace DevExpress.XtraReports.Design.GroupSort {
    public class GroupSortUserControl : XtraEditors.XtraUserControl {
        public void SetLookAndFeel(IServiceProvider serviceProvider) => DevExpress.LookAndFeel.DesignService.DesignLookAndFeelHelper.SetParentLookAndFeel(this, serviceProvider);
    }
}
namespace DevExpress.XtraReports.Design.Tools {
    public class TreeListController : IDisposable {
        public Control TreeList { get; private set; }
        public void CaptureTreeList(Control control) => TreeList = control;
        public void UpdateTreeList() => TreeList?.Refresh();
        public void ClearTreeList() => TreeList = null;
        public void Dispose() => TreeList = null;
    }
    public interface ISupportController { TreeListController ActiveController { get; } TreeListController CreateController(IServiceProvider serviceProvider); }
}
namespace DevExpress.XtraReports.Design.ReportGallery {
    using DevExpress.XtraReports.ReportGallery;
    public class ServiceResolveEventArgs : EventArgs { public ServiceResolveEventArgs(Type serviceType) { ServiceType = serviceType; } public Type ServiceType { get; } }
    public delegate object ServiceResolveEventHandler(object sender, ServiceResolveEventArgs args);
    public class XRDesignReportGallery : XtraEditors.XtraUserControl { }
    public class GalleryImageContainer { }
    public interface IReportGalleryController {
        event ServiceResolveEventHandler ServiceResolve;
        void SaveState();
        void LoadState();
        void SetSelectedItem(string id);
        void ChangeGallery(Action<Gallery> action);
        IList<GalleryItem> GetGalleryItems();
        GalleryItem GetSelectedItem();
        void RenameGalleryItem(Action<Gallery> afterRename);
    }
    public class GalleryTreeListController : IReportGalleryController {
        readonly Gallery gallery = new Gallery();
        string selectedId, savedId;
        public GalleryTreeListController(XRDesignReportGallery control, GalleryImageContainer images) { Control = control; }
        public XRDesignReportGallery Control { get; }
        public event ServiceResolveEventHandler ServiceResolve;
        public void SaveState() => savedId = selectedId;
        public void LoadState() => selectedId = savedId;
        public void SetSelectedItem(string id) => selectedId = id;
        public void ChangeGallery(Action<Gallery> action) => action(gallery);
        public IList<GalleryItem> GetGalleryItems() => gallery.Items;
        public GalleryItem GetSelectedItem() => gallery.Items.FirstOrDefault(x => x.Id == selectedId);
        public void RenameGalleryItem(Action<Gallery> afterRename) => afterRename(gallery);
    }
}
namespace DevExpress.XtraReports.Design.Toolbox {
    public interface IToolboxItemService { IComponent[] CreateComponents(ToolboxItem item, IDesignerHost host); Type GetComponentType(ToolboxItem item); }
    public static class XRToolboxService { public static Type GetComponentType(ToolboxItem item) => item == null ? null : Type.GetType(item.TypeName + ", " + item.AssemblyName?.FullName, false) ?? typeof(XRControl).Assembly.GetType(item.TypeName, false); }
}
namespace DevExpress.XtraReports.Design.Expressions {
    using DevExpress.XtraReports.UI;
    public class ReflectExpressionPropertyDescriptor : PropertyDescriptor {
        public ReflectExpressionPropertyDescriptor(string name) : base(name, new Attribute[0]) { }
        public override Type ComponentType => typeof(XRControl);
        public override bool IsReadOnly => false;
        public override Type PropertyType => typeof(string);
        public override bool CanResetValue(object component) => true;
        public override object GetValue(object component) => (component as XRControl)?.ExpressionBindings.FirstOrDefault(x => x.PropertyName == Name)?.Expression;
        public override void ResetValue(object component) => (component as XRControl)?.ExpressionBindings.RemoveExpression("BeforePrint", Name);
        public override void SetValue(object component, object value) { ResetValue(component); if(value != null) (component as XRControl)?.ExpressionBindings.AddExpression("BeforePrint", Name, value.ToString()); }
        public override bool ShouldSerializeValue(object component) => GetValue(component) != null;
    }
    public class ParameterExpressionPropertyDescriptor : ReflectExpressionPropertyDescriptor { public ParameterExpressionPropertyDescriptor(string name) : base(name) { } }
    public class ExpressionPropertyProviderBase {
        ExpressionPropertyProviderBase() { }
        public static ExpressionPropertyProviderBase CreateInstance(DataBindingMode mode) => new ExpressionPropertyProviderBase();
        public PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object component) =>
            new PropertyDescriptorCollection(TypeDescriptor.GetProperties(component).Cast<PropertyDescriptor>().Where(p => p.IsBrowsable && !p.IsReadOnly).Select(p => (PropertyDescriptor)new ReflectExpressionPropertyDescriptor(p.Name)).ToArray());
    }
    public class ExpressionValueCollectionEditor : UITypeEditor { public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) => UITypeEditorEditStyle.Modal; }
}
namespace DevExpress.XtraReports.Design.CodeCompletion { class __Ns { } }
namespace DevExpress.XtraReports.Design.Extensibility { class __Ns { } }
namespace DevExpress.XtraReports.Design.SchemaHandlers { class __Ns { } }
namespace DevExpress.XtraReports.Design.Services { class __Ns { } }
namespace DevExpress.XtraReports.Design.ReportExtensions { class __Ns { } }
namespace DevExpress.XtraReports.Design.CodeAnalysis {
    using System.Reflection;
    using System.Threading;
    public class SyntaxNode {
        readonly object node;
        public SyntaxNode(object node) { this.node = node; }
        public IEnumerable<object> DescendantNodes() => ((IEnumerable)node.GetType().GetMethod("DescendantNodes", new[] { typeof(Func<,>).MakeGenericType(node.GetType().Assembly.GetType("Microsoft.CodeAnalysis.SyntaxNode") ?? typeof(object), typeof(bool)), typeof(bool) })?.Invoke(node, new object[] { null, false }) ?? new object[0]).Cast<object>();
    }
    public class SyntaxTree {
        readonly object tree;
        public SyntaxTree(object tree) { this.tree = tree; }
        public SyntaxNode GetRoot() => new SyntaxNode(tree.GetType().GetMethod("GetRoot", new[] { typeof(CancellationToken) }).Invoke(tree, new object[] { CancellationToken.None }));
    }
    public class SyntaxFactory {
        readonly ScriptLanguage language;
        public SyntaxFactory(ScriptLanguage language, Assembly codeAnalysisAssembly) { this.language = language; }
        static Type TreeType(ScriptLanguage language) => language == ScriptLanguage.VisualBasic
            ? Type.GetType("Microsoft.CodeAnalysis.VisualBasic.VisualBasicSyntaxTree, Microsoft.CodeAnalysis.VisualBasic", true)
            : Type.GetType("Microsoft.CodeAnalysis.CSharp.CSharpSyntaxTree, Microsoft.CodeAnalysis.CSharp", true);
        public SyntaxTree ParseSyntaxTree(string text, object options, string path, System.Text.Encoding encoding, CancellationToken cancellationToken) {
            var parse = TreeType(language).GetMethods().First(m => m.Name == "ParseText" && m.GetParameters().FirstOrDefault()?.ParameterType == typeof(string));
            var args = parse.GetParameters().Select((p, i) => i == 0 ? text : p.ParameterType == typeof(string) ? path : p.ParameterType == typeof(CancellationToken) ? (object)cancellationToken : p.HasDefaultValue ? p.DefaultValue : null).ToArray();
            return new SyntaxTree(parse.Invoke(null, args));
        }
    }
    public class AssignmentExpressionSyntax {
        readonly Type type;
        readonly object node;
        public AssignmentExpressionSyntax(Type sourceType, object node) { type = sourceType; this.node = node; }
        public static Type GetSourceType(ScriptLanguage language) => language == ScriptLanguage.VisualBasic
            ? Type.GetType("Microsoft.CodeAnalysis.VisualBasic.Syntax.AssignmentStatementSyntax, Microsoft.CodeAnalysis.VisualBasic", true)
            : Type.GetType("Microsoft.CodeAnalysis.CSharp.Syntax.AssignmentExpressionSyntax, Microsoft.CodeAnalysis.CSharp", true);
        public object Left => type.GetProperty("Left").GetValue(node);
        public object Right => type.GetProperty("Right").GetValue(node);
    }
}
namespace DevExpress.XtraReports.UserDesigner {
    using DevExpress.XtraReports.UI;
    public class DesignerLoadedEventArgs : EventArgs { public DesignerLoadedEventArgs(IDesignerHost host) { DesignerHost = host; } public IDesignerHost DesignerHost { get; } }
    public delegate void DesignerLoadedEventHandler(object sender, DesignerLoadedEventArgs e);
    public interface IReportGalleryService {
        void SetSelectedItem(string id);
        void ChangeGallery(Action<ReportGallery.Gallery> action);
        IList<ReportGallery.GalleryItem> GetGalleryItems();
        ReportGallery.GalleryItem GetSelectedItem();
        void RenameGalleryItem(Action<ReportGallery.Gallery> afterRename);
        void SaveState();
        void LoadState();
    }
    public class XRDesignPanel : Panel {
        readonly Dictionary<ReportCommand, CommandVisibility> visibility = new Dictionary<ReportCommand, CommandVisibility>();
        public XtraReport Report { get; set; }
        public event EventHandler DesignerHostLoading;
        public event DesignerLoadedEventHandler DesignerHostLoaded;
        public void SetCommandVisibility(ReportCommand command, CommandVisibility value) => visibility[command] = value;
    }
    public class XRDesignFormEx : XtraEditors.XtraForm { public XRDesignPanel DesignPanel { get; } = new XRDesignPanel(); }
    public class XRDesignerVerb : DesignerVerb {
        public XRDesignerVerb(XRDesignPanel panel, string text, ReportCommand command, bool visible, bool enabled) : base(text, (s, e) => { }) { Panel = panel; Command = command; Visible = visible; Enabled = enabled; }
        public XRDesignPanel Panel { get; }
        public ReportCommand Command { get; }
    }
}
namespace DevExpress.XtraReports.UserDesigner.Native {
    public static class ReportObjectImageStorage {
        static readonly Dictionary<string, Func<XtraPrinting.Drawing.ImageSource>> images = new Dictionary<string, Func<XtraPrinting.Drawing.ImageSource>>();
        public static bool TryAddImage(string key, Func<XtraPrinting.Drawing.ImageSource> getImage) { if(key == null || images.ContainsKey(key)) return false; images[key] = getImage; return true; }
    }
}
namespace DevExpress.XtraReports.Wizards {
    using DevExpress.DataAccess.UI.Wizard;
    using DevExpress.DataAccess.Wizard;
    using DevExpress.DataAccess.Wizard.Model;
    using DevExpress.DataAccess.Wizard.Services;
    public enum ReportType { Empty, Standard, Label, Inherited, AnotherInheritedReport, CrossTab }
    public static class XRDataSourceType {
        public const DataSourceType NoData = DataSourceType.NoData;
        public static DataSourceTypes AllEx => new DataSourceTypes(Enum.GetValues(typeof(DataSourceType)).Cast<DataSourceType>());
    }
    public class ReportWizardSettings { public bool EnableInheritedReportWizard { get; set; } }
    public class XtraReportModel : DataSourceModel {
        public XtraReportModel() { }
        public XtraReportModel(XtraReportModel model) : base(model) { ReportType = model.ReportType; }
        public ReportType ReportType { get; set; }
        public override object Clone() => new XtraReportModel(this);
    }
    public interface IWizardCustomizationService {
        void CustomizeDataSourceWizard(IWizardCustomization<XtraReportModel> tool);
        void CustomizeReportWizard(IWizardCustomization<XtraReportModel> tool);
        bool TryCreateDataSource(IDataSourceModel model, out object dataSource, out string dataMember);
        bool TryCreateReport(IDesignerHost designerHost, XtraReportModel model, object dataSource, string dataMember);
    }
    public class XtraReportWizardClient<TModel> : IDataSourceWizardClient<TModel> where TModel : XtraReportModel {
        public XtraReportWizardClient(IConnectionStorageService connectionStorageService, IParameterService parameterService, Entity.ProjectModel.ISolutionTypesProvider solutionTypesProvider, Data.Entity.IConnectionStringsProvider connectionStringsProvider) {
            ConnectionStorageService = connectionStorageService; ParameterService = parameterService; SolutionTypesProvider = solutionTypesProvider; ConnectionStringsProvider = connectionStringsProvider;
        }
        public XtraReportWizardClient(IConnectionStorageService connectionStorageService, IParameterService parameterService, Entity.ProjectModel.ISolutionTypesProvider solutionTypesProvider, Data.Entity.IConnectionStringsProvider connectionStringsProvider,
            DataAccess.Sql.IDBSchemaProvider dbSchemaProvider, DataAccess.Sql.IDBSchemaProviderEx dbSchemaProviderEx, IDataSourceNameCreationService dataSourceNameCreationService, IServiceProvider propertyGridServices, OperationMode operationMode,
            DataSourceWizardSettings wizardSettings, Data.IDisplayNameProvider displayNameProvider, DataAccess.Excel.IExcelSchemaProvider excelSchemaProvider, DataSourceTypes dataSourceTypes, ICustomQueryValidator customQueryValidator, IDataDirectoryPatchingService dataDirectoryPatchingService)
            : this(connectionStorageService, parameterService, solutionTypesProvider, connectionStringsProvider) {
            DBSchemaProvider = dbSchemaProvider; DBSchemaProviderEx = dbSchemaProviderEx; DataSourceNameCreationService = dataSourceNameCreationService; PropertyGridServices = propertyGridServices; OperationMode = operationMode;
            WizardSettings = wizardSettings; DisplayNameProvider = displayNameProvider; ExcelSchemaProvider = excelSchemaProvider; DataSourceTypes = dataSourceTypes; CustomQueryValidator = customQueryValidator; DataDirectoryPatchingService = dataDirectoryPatchingService;
        }
        public IConnectionStorageService ConnectionStorageService { get; set; }
        public IParameterService ParameterService { get; set; }
        public Entity.ProjectModel.ISolutionTypesProvider SolutionTypesProvider { get; set; }
        public Data.Entity.IConnectionStringsProvider ConnectionStringsProvider { get; set; }
        public DataAccess.Sql.IDBSchemaProvider DBSchemaProvider { get; set; }
        public DataAccess.Sql.IDBSchemaProviderEx DBSchemaProviderEx { get; set; }
        public IDataSourceNameCreationService DataSourceNameCreationService { get; set; }
        public IServiceProvider PropertyGridServices { get; set; }
        public OperationMode OperationMode { get; set; }
        public DataSourceWizardSettings WizardSettings { get; set; }
        public Data.IDisplayNameProvider DisplayNameProvider { get; set; }
        public DataAccess.Excel.IExcelSchemaProvider ExcelSchemaProvider { get; set; }
        public DataSourceTypes DataSourceTypes { get; set; }
        public ICustomQueryValidator CustomQueryValidator { get; set; }
        public IDataDirectoryPatchingService DataDirectoryPatchingService { get; set; }
        public DataAccess.UI.Native.DataFederation.DesignFederatedDataSourceProvider DataSourcesProvider { get; set; }
        public DataAccess.UI.Wizard.Services.IRepositoryItemsProvider RepositoryItemsProvider { get; set; }
        public IJsonConnectionStorageService JsonConnectionStorageService { get; set; }
        public IMongoDBConnectionStorageService MongoDBConnectionStorageService { get; set; }
        public SqlWizardOptions Options { get; set; }
        public EFWizardOptions EFOptions { get; set; }
        public Native.DataSourceFactory DataSourceFactory { get; set; }
        public SensitiveInfoSavingBehavior DatabaseCredentialsSavingBehavior { get; set; }
        public ReportWizardSettings ReportWizardSettings { get; set; }
        public event Action<XtraReportWizardClient<TModel>, Utils.IoC.IntegrityContainer> DependenciesRegistered;
        public virtual void RegisterDependencies(Utils.IoC.IntegrityContainer container) {
            if(ConnectionStorageService != null) container.RegisterInstance(ConnectionStorageService);
            if(SolutionTypesProvider != null) container.RegisterInstance(SolutionTypesProvider);
            if(DataSourceTypes != null) container.RegisterInstance(DataSourceTypes);
            container.RegisterInstance(Options);
            DependenciesRegistered?.Invoke(this, container);
        }
    }
}
namespace DevExpress.XtraReports.Wizards.Native {
    using DevExpress.DataAccess.UI.Wizard;
    using DevExpress.DataAccess.Wizard;
    using DevExpress.DataAccess.Wizard.Services;
    public class DataSourceFactory { public DataSourceFactory(IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; } public IServiceProvider ServiceProvider { get; } }
    public static class ServiceProviderWizardExtensions {
        public static SqlWizardOptions GetSqlWizardOptions(this IServiceProvider provider) {
            var settings = (provider?.GetService(typeof(ISqlWizardSettingsProvider)) as ISqlWizardSettingsProvider)?.SqlWizardSettings;
            return settings == null ? SqlWizardOptions.AllowSetParameters : settings.EnableCustomSql ? SqlWizardOptions.AllowSetCustomSql | SqlWizardOptions.AllowSetParameters | SqlWizardOptions.AllowTablesRelations : SqlWizardOptions.AllowSetParameters | SqlWizardOptions.AllowTablesRelations;
        }
        public static DataSourceWizardSettings GetDataSourceWizardSettings(this IServiceProvider provider) => provider?.GetService(typeof(DataSourceWizardSettings)) as DataSourceWizardSettings ?? new DataSourceWizardSettings();
    }
    public abstract class XtraReportModelUIBase<TModel> where TModel : XtraReportModel {
        protected readonly IServiceProvider serviceProvider;
        protected XtraReportModelUIBase(IServiceProvider serviceProvider, DevExpress.XtraReports.UI.XtraReport report) { this.serviceProvider = serviceProvider; Report = report; }
        public DevExpress.XtraReports.UI.XtraReport Report { get; }
        protected virtual XtraReportWizardClient<TModel> CreateClient() => new XtraReportWizardClient<TModel>(serviceProvider?.GetService(typeof(IConnectionStorageService)) as IConnectionStorageService, serviceProvider?.GetService(typeof(IParameterService)) as IParameterService, CreateDefaultRuntimeSolutionTypesProvider(), null);
        protected virtual void CustomizeBuildReportModel(IWizardCustomization<TModel> customization, IWizardCustomizationService customizationService) { }
        protected Entity.ProjectModel.ISolutionTypesProvider CreateDefaultRuntimeSolutionTypesProvider() => new Entity.ProjectModel.RuntimeSolutionTypesProvider(() => Report?.GetType().Assembly);
    }
    public class XtraReportModelUIFull<TModel> : XtraReportModelUIBase<TModel> where TModel : XtraReportModel {
        public XtraReportModelUIFull(IServiceProvider serviceProvider, IConnectionStorageService connectionStorageService, DevExpress.XtraReports.UI.XtraReport report) : base(serviceProvider, report) { ConnectionStorageService = connectionStorageService; }
        public IConnectionStorageService ConnectionStorageService { get; }
    }
    public class XtraReportModelUIWithDataSource<TModel> : XtraReportModelUIBase<TModel> where TModel : XtraReportModel {
        public XtraReportModelUIWithDataSource(IServiceProvider serviceProvider, object dataSource, DevExpress.XtraReports.UI.XtraReport report) : base(serviceProvider, report) { DataSource = dataSource; }
        public object DataSource { get; }
    }
}
namespace DevExpress.XtraReports.Wizards.Presenters {
    using DevExpress.DataAccess.Wizard;
    using DevExpress.DataAccess.Wizard.Model;
    using DevExpress.DataAccess.Wizard.Presenters;
    using DevExpress.DataAccess.Wizard.Services;
    using DevExpress.DataAccess.Wizard.Views;
    using DevExpress.Entity.ProjectModel;
    public class ChooseDataSourceTypePageEx<TModel> : ChooseDataSourceTypePage<TModel> where TModel : XtraReportModel {
        public ChooseDataSourceTypePageEx(IChooseDataSourceTypePageView view, IWizardRunnerContext context, IConnectionStorageService connectionStorageService, ISolutionTypesProvider solutionTypesProvider, SqlWizardOptions options, DataSourceTypes dataSourceTypes, IJsonConnectionStorageService jsonConnectionStorageService)
            : base(view, context, connectionStorageService, solutionTypesProvider, options, jsonConnectionStorageService) { DataSourceTypes = dataSourceTypes; }
        protected DataSourceTypes DataSourceTypes { get; }
        protected override bool ValidateDataSourceType(DataSourceType dataSourceType) => (DataSourceTypes == null || DataSourceTypes.Contains(dataSourceType)) && base.ValidateDataSourceType(dataSourceType);
    }
    public class ChooseReportTypePage<TModel> : Data.WizardFramework.WizardPageBase<Views.IChooseReportTypePageView, TModel> where TModel : XtraReportModel {
        public ChooseReportTypePage(Views.IChooseReportTypePageView view, IConnectionStorageService connectionStorageService, DataSourceTypes dataSourceTypes, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider) : base(view) {
            ConnectionStorageService = connectionStorageService; DataSourceTypes = dataSourceTypes; Context = context; SolutionTypesProvider = solutionTypesProvider;
        }
        protected IConnectionStorageService ConnectionStorageService { get; }
        protected DataSourceTypes DataSourceTypes { get; }
        protected IWizardRunnerContext Context { get; }
        protected ISolutionTypesProvider SolutionTypesProvider { get; }
        public override void Commit() => Model.ReportType = View.ReportType;
    }
}
namespace DevExpress.XtraReports.Wizards.Views { public interface IChooseReportTypePageView : DataAccess.Wizard.Views.IWizardPageView { ReportType ReportType { get; } } }
namespace DevExpress.XtraReports.Wizards.UI { class __Ns { } }
namespace DevExpress.XtraReports.Wizards.DataAccessServices { class __Ns { } }
namespace DevExpress.XtraReports.Wizards3.Services { class __Ns { } }
namespace DevExpress.XtraReports.Wizard { class __Ns { } }
namespace DevExpress.XtraReports.ServiceModel.DataContracts { class __Ns { } }
namespace DevExpress.UI.Native { class __Ns { } }
namespace DevExpress.UI.ReportDocument { class __Ns { } }
namespace DevExpress.DocumentServices.ServiceModel.DataContracts {
    public class InstanceIdentity { }
    public class ReportLayoutIdentity : InstanceIdentity { public ReportLayoutIdentity(string reportTypeName, byte[] layout) { ReportTypeName = reportTypeName; Layout = layout; } public string ReportTypeName { get; } public byte[] Layout { get; } }
    public class DocumentId { }
    public class ExportId { }
    public class PrintId { }
    public class BuildStatus { }
    public class ExportStatus { }
    public class PrintStatus { }
    public class DocumentData { }
    public class DocumentExportArgs { }
    public class ReportBuildArgs { }
    public class ReportParameter { }
    public class ReportParameterContainer { }
    public class ParameterLookUpValues { }
    public class DrillThroughDetailReportIdentityData { }
    public enum PageCompatibility { Prnx, WinRT, HTML }
}
namespace DevExpress.DocumentServices.ServiceModel.DataContracts.Native { class __Ns { } }
namespace DevExpress.DocumentServices.ServiceModel.Client {
    using DevExpress.Data.Utils.ServiceModel;
    using DevExpress.DocumentServices.ServiceModel.DataContracts;
    public interface IReportServiceClient : IServiceClientBase {
        event EventHandler<ScalarOperationCompletedEventArgs<ReportParameterContainer>> GetReportParametersCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<ParameterLookUpValues[]>> GetLookUpValuesCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<DocumentId>> StartBuildCompleted;
        event EventHandler<AsyncCompletedEventArgs> StopBuildCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<BuildStatus>> GetBuildStatusCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> GetPagesCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<DocumentData>> GetDocumentDataCompleted;
        event EventHandler<AsyncCompletedEventArgs> ClearDocumentCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<ExportId>> StartExportCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<ExportStatus>> GetExportStatusCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> GetExportedDocumentCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<DrillThroughDetailReportIdentityData>> GetDrillThroughDetailReportCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<PrintId>> StartPrintCompleted;
        event EventHandler<AsyncCompletedEventArgs> StopPrintCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<PrintStatus>> GetPrintStatusCompleted;
        event EventHandler<ScalarOperationCompletedEventArgs<byte[]>> GetPrintDocumentCompleted;
        void StartBuildAsync(InstanceIdentity identity, ReportBuildArgs buildArgs, object asyncState);
        void GetBuildStatusAsync(DocumentId documentId, object asyncState);
        void StopBuildAsync(DocumentId documentId, object asyncState);
        void GetDocumentDataAsync(DocumentId documentId, object asyncState);
        void GetReportParametersAsync(InstanceIdentity identity, object asyncState);
        void GetLookUpValuesAsync(InstanceIdentity identity, ReportParameter[] parameterValues, string[] requiredParameterPaths, object asyncState);
        void GetPagesAsync(DocumentId documentId, int[] pageIndexes, PageCompatibility compatibility, object asyncState);
        void ClearDocumentAsync(DocumentId documentId, object asyncState);
        void StartExportAsync(DocumentId documentId, DocumentExportArgs exportArgs, object asyncState);
        void GetExportStatusAsync(ExportId exportId, object asyncState);
        void GetExportedDocumentAsync(ExportId exportId, object asyncState);
        void GetDrillThroughDetailReportAsync(InstanceIdentity identity, string data, object asyncState);
        void StartPrintAsync(DocumentId documentId, PageCompatibility compatibility, object asyncState);
        void GetPrintStatusAsync(PrintId printId, object asyncState);
        void GetPrintDocumentAsync(PrintId printId, object asyncState);
        void StopPrintAsync(PrintId printId, object asyncState);
    }
}
namespace DevExpress.ReportServer.Printing {
    public class RemotePrintingSystem : XtraPrinting.PrintingSystemBase { public int DeferredPageRequestDelay { get; set; } }
    public class ReportServiceClientDemandedEventArgs : EventArgs { public DocumentServices.ServiceModel.Client.IReportServiceClient Client { get; set; } }
}
