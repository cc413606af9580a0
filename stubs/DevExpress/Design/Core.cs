// Stand-in for the DevExpress core libraries (Utils, Data, LookAndFeel, XtraEditors, XtraLayout) as the report designer part calls them: plain, state only.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

namespace DevExpress {
    public static class AssemblyInfo {
        public const string Version = "23.2.3.0";
        public const string SRAssemblyUtils = "DevExpress.Utils.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a";
        public const string SRAssemblyReports = "DevExpress.XtraReports.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a";
        public const string SRAssemblyPrinting = "DevExpress.XtraPrinting.v23.2, Version=23.2.3.0, Culture=neutral, PublicKeyToken=b88d1754d700e49a";
    }
    public delegate void Action0();
    public static class ServiceProviderExtensions {
        public static T GetService<T>(this IServiceProvider provider) => provider == null ? default(T) : provider.GetService(typeof(T)) is T t ? t : default(T);
    }
}
namespace DevExpress.Utils {
    public static class Guard {
        public static void ArgumentNotNull(object value, string name) { if(value == null) throw new ArgumentNullException(name); }
        public static void ArgumentMatch<T>(T value, string name, Func<T, bool> predicate) { if(!predicate(value)) throw new ArgumentException(name); }
    }
    public static class SafeXml {
        public static XmlReader CreateReader(Stream stream) => XmlReader.Create(stream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
        public static class Cached {
            public static T Deserialize<T>(Stream stream) { using(var reader = CreateReader(stream)) return (T)new XmlSerializer(typeof(T)).Deserialize(reader); }
            public static void Serialize<T>(Stream stream, T value) => new XmlSerializer(typeof(T)).Serialize(stream, value);
        }
    }
    public static class ResourceImageHelperCore {
        public static Svg.SvgImage CreateSvgImageFromResources(string name, Type type) {
            var stream = type.Assembly.GetManifestResourceStream(type, name);
            return stream == null ? null : Svg.SvgImage.FromStream(stream);
        }
    }
    public interface ISupportLookAndFeel { LookAndFeel.UserLookAndFeel LookAndFeel { get; } }
}
namespace DevExpress.Utils.Svg {
    public class SvgImage {
        public double Width { get; set; }
        public double Height { get; set; }
        public string Source { get; set; }
        public static SvgImage FromStream(Stream stream) {
            var doc = new XmlDocument { XmlResolver = null };
            doc.Load(stream);
            var root = doc.DocumentElement;
            double.TryParse(root?.GetAttribute("width"), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var w);
            double.TryParse(root?.GetAttribute("height"), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var h);
            return new SvgImage { Width = w, Height = h, Source = doc.OuterXml };
        }
    }
}
namespace DevExpress.Utils.DPI {
    public class ScaleHelper {
        public int ScaleDpi { get; private set; } = 96;
        public static ScaleHelper CreateScaleHelperByDPI(Control control) {
            using(var g = control != null && control.IsHandleCreated ? control.CreateGraphics() : Graphics.FromHwnd(IntPtr.Zero)) return new ScaleHelper { ScaleDpi = (int)g.DpiX };
        }
    }
}
namespace DevExpress.Utils.IoC {
    public class IntegrityContainer {
        readonly Dictionary<Type, Type> types = new Dictionary<Type, Type>();
        readonly Dictionary<Type, object> instances = new Dictionary<Type, object>();
        public void RegisterType<TFrom, TTo>() where TTo : TFrom => types[typeof(TFrom)] = typeof(TTo);
        public void RegisterInstance<T>(T instance) => instances[typeof(T)] = instance;
        public object Resolve(Type type) {
            if(instances.TryGetValue(type, out var instance)) return instance;
            if(type.IsValueType) return Activator.CreateInstance(type);
            var impl = types.TryGetValue(type, out var t) ? t : type.IsAbstract || type.IsInterface || type == typeof(string) || type.IsArray ? null : type;
            var ctor = impl?.GetConstructors().OrderByDescending(c => c.GetParameters().Length).FirstOrDefault();
            return ctor?.Invoke(ctor.GetParameters().Select(p => Resolve(p.ParameterType)).ToArray());
        }
        public Type GetRegisteredType(Type type) => types.TryGetValue(type, out var t) ? t : null;
    }
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Constructor)]
    public class DependencyAttribute : Attribute { }
}
namespace DevExpress.Utils.Extensions {
    public static class Extensions {
        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action) { foreach(var item in items) action(item); }
        public static void AddRange<T>(this ICollection<T> collection, IEnumerable<T> items) { foreach(var item in items) collection.Add(item); }
        public static int FindIndex<T>(this IList<T> items, Predicate<T> match) { for(int i = 0; i < items.Count; i++) if(match(items[i])) return i; return -1; }
        public static TValue GetOrAdd<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, Func<TKey, TValue> create) {
            if(!dictionary.TryGetValue(key, out var value)) dictionary[key] = value = create(key);
            return value;
        }
    }
}
namespace DevExpress.Utils.Serializing {
    public enum XtraSerializationVisibility { Hidden, Visible, Collection, Reference, Content, SimpleCollection, NameCollection }
    [Flags] public enum XtraSerializationFlags { None = 0, DeserializeCollectionItemBeforeCallSetIndex = 1, UseAssemblyQualifiedName = 2 }
    [AttributeUsage(AttributeTargets.Property)]
    public class XtraSerializableProperty : Attribute {
        public XtraSerializableProperty() : this(XtraSerializationVisibility.Visible) { }
        public XtraSerializableProperty(XtraSerializationVisibility visibility) { Visibility = visibility; }
        public XtraSerializableProperty(XtraSerializationVisibility visibility, bool useCreateItem, bool useFindItem, bool clearCollection, int order, XtraSerializationFlags flags) : this(visibility) { UseCreateItem = useCreateItem; UseFindItem = useFindItem; ClearCollection = clearCollection; Order = order; Flags = flags; }
        public XtraSerializableProperty(XtraSerializationVisibility visibility, bool useCreateItem, bool useFindItem, bool clearCollection, bool mergeCollection, int order, XtraSerializationFlags flags) : this(visibility, useCreateItem, useFindItem, clearCollection, order, flags) { MergeCollection = mergeCollection; }
        public XtraSerializationVisibility Visibility { get; }
        public bool UseCreateItem { get; }
        public bool UseFindItem { get; }
        public bool ClearCollection { get; }
        public bool MergeCollection { get; }
        public int Order { get; }
        public XtraSerializationFlags Flags { get; }
    }
    public class XtraItemEventArgs : EventArgs { public XtraItemEventArgs(Helpers.XtraPropertyInfo item) { Item = item; } public Helpers.XtraPropertyInfo Item { get; } }
    public class XtraSetItemIndexEventArgs : XtraItemEventArgs { public XtraSetItemIndexEventArgs(Helpers.XtraPropertyInfo item, int newIndex) : base(item) { NewIndex = newIndex; } public int NewIndex { get; } }
    public interface IXtraSupportDeserializeCollectionItem {
        object CreateCollectionItem(string propertyName, XtraItemEventArgs e);
        void SetIndexCollectionItem(string propertyName, XtraSetItemIndexEventArgs e);
    }
}
namespace DevExpress.Utils.Serializing.Helpers {
    public class XtraPropertyInfo {
        public string Name { get; set; }
        public object Value { get; set; }
        public XtraPropertyCollection ChildProperties { get; } = new XtraPropertyCollection();
        public bool TryGetChildPropertyValue<T>(string name, out T value) {
            var child = ChildProperties.Cast<XtraPropertyInfo>().FirstOrDefault(x => x.Name == name);
            value = child?.Value is T t ? t : default(T);
            return child != null;
        }
    }
    public interface IXtraPropertyCollection : ICollection { }
    public class XtraPropertyCollection : List<XtraPropertyInfo>, IXtraPropertyCollection { }
}
namespace DevExpress.Utils.Frames { class __Ns { } }
namespace DevExpress.Utils.Controls {
    public static class ImageHelper {
        public static Image CreateImageFromSvgImage(DevExpress.Utils.Svg.SvgImage svgImage, Size size, LookAndFeel.UserLookAndFeel lookAndFeel) => svgImage == null ? null : new Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height));
    }
}
namespace DevExpress.Utils.UI { class __Ns { } }
namespace DevExpress.Security.Resources { class __Ns { } }
namespace DevExpress.Data {
    public interface IDisplayNameProvider { string GetDataSourceDisplayName(); string GetFieldDisplayName(string[] fieldAccessors); }
}
namespace DevExpress.Data.Utils {
    public static class Helpers {
        public static Assembly LoadWithPartialName(string name, bool throwOnError) {
            var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
            if(loaded != null) return loaded;
            try { return Assembly.Load(name); } catch { if(throwOnError) throw; return null; }
        }
    }
    public static class AssemblyLoadHelper {
        public static void ForceInterop140DesignTimeLoad() { try { System.Reflection.Assembly.Load("Microsoft.VisualStudio.Shell.Interop.14.0.DesignTime"); } catch(IOException) { } }
    }
    public static class SafeProcess {
        public static Process Start(string fileName, string arguments, Action<ProcessStartInfo> setup) {
            var info = new ProcessStartInfo(fileName, arguments ?? string.Empty);
            setup?.Invoke(info);
            return Process.Start(info);
        }
    }
    public interface IConnectionStringsService { void PatchDataDirectory(); void RestoreDataDirectory(); }
    public interface IToolItem : IDisposable {
        Guid Kind { get; }
        void InitTool();
        void UpdateView();
        void Hide();
        void Close();
        void ShowNoActivate();
        void ShowActivate();
    }
    public interface IToolShell : IDisposable {
        void ShowNoActivate();
        void UpdateToolItems();
        void Hide();
    }
    public class ToolShell : IToolShell {
        protected readonly List<IToolItem> toolItems = new List<IToolItem>();
        public virtual void ShowNoActivate() { foreach(var item in toolItems) item.ShowNoActivate(); }
        protected void ShowNoActivate(IToolItem item) => item?.ShowNoActivate();
        public virtual void UpdateToolItems() { foreach(var item in toolItems) item.UpdateView(); }
        public virtual void Hide() { foreach(var item in toolItems) item.Hide(); }
        public virtual void Dispose() { foreach(var item in toolItems) item.Dispose(); toolItems.Clear(); }
    }
    public class ToolShellController {
        public ToolShellController(IServiceProvider serviceProvider) { ServiceProvider = serviceProvider; }
        protected IServiceProvider ServiceProvider { get; }
        protected virtual void ChangeToolVisibility(IToolShell toolShell, IToolShell oldToolShell) { oldToolShell?.Hide(); toolShell?.ShowNoActivate(); }
    }
    public interface IIdleService { }
    public class IdleService : IIdleService {
        bool enabled;
        public event EventHandler Idle;
        public void SetEnabled(bool value) { if(value == enabled) return; enabled = value; if(enabled) Application.Idle += OnIdle; else Application.Idle -= OnIdle; }
        void OnIdle(object sender, EventArgs e) => Idle?.Invoke(this, e);
    }
    public interface ISyncInvoke { void Invoke(Action action); }
    public class SyncInvoke : ISyncInvoke { public void Invoke(Action action) => action(); }
    public class RecurrentInvoker {
        public RecurrentInvoker(int interval, ISyncInvoke syncInvoke) { Interval = interval; SyncInvoke = syncInvoke; }
        public int Interval { get; }
        public ISyncInvoke SyncInvoke { get; }
    }
}
namespace DevExpress.Data.Utils.ServiceModel {
    public interface IServiceClientBase { void Abort(); void CloseAsync(); void SetSynchronizationContext(System.Threading.SynchronizationContext syncContext); }
    public class ScalarOperationCompletedEventArgs<T> : AsyncCompletedEventArgs {
        public ScalarOperationCompletedEventArgs(T result, Exception error, bool cancelled, object userState) : base(error, cancelled, userState) { Result = result; }
        public T Result { get; }
    }
}
namespace DevExpress.Data.Extensions { class __Ns { } }
namespace DevExpress.Data.Internal {
    public static class SafeTypeResolver {
        public static Assembly GetOrLoadAssembly(string name, bool throwOnError = true) {
            try { return Assembly.Load(name); } catch { if(throwOnError) throw; return null; }
        }
        public static Assembly GetOrLoadAssembly(AssemblyName name, bool throwOnError = true) {
            try { return Assembly.Load(name); } catch { if(throwOnError) throw; return null; }
        }
        public static Assembly GetOrLoadAssemblyFile(string path, bool throwOnError = true) {
            try { return Assembly.LoadFrom(path); } catch { if(throwOnError) throw; return null; }
        }
        public static Type GetKnownType(Assembly assembly, string typeName, bool throwOnError = true) => assembly?.GetType(typeName, throwOnError);
        public static Type GetKnownUserType(string typeName, bool throwOnError = true) => Type.GetType(typeName, throwOnError);
    }
}
namespace DevExpress.Data.Access {
    public static class PropertyDescriptorExtensions {
        public static T GetAttribute<T>(this PropertyDescriptor property) where T : Attribute => property.Attributes[typeof(T)] as T;
    }
    public static class DataListDescriptor {
        public static PropertyDescriptorCollection GetFastProperties(PropertyDescriptorCollection properties) => properties;
    }
}
namespace DevExpress.Data.Browsing {
    public static class ListTypeHelper {
        public static bool IsListType(Type type) => type != typeof(string) && typeof(IEnumerable).IsAssignableFrom(type);
    }
}
namespace DevExpress.LookAndFeel {
    public class UserLookAndFeel { public UserLookAndFeel ParentLookAndFeel { get; set; } }
}
namespace DevExpress.LookAndFeel.DesignService {
    public interface ILookAndFeelService { UserLookAndFeel LookAndFeel { get; } void InitializeRootLookAndFeel(UserLookAndFeel lookAndFeel); }
    public static class DesignLookAndFeelHelper {
        public static void SetParentLookAndFeel(Utils.ISupportLookAndFeel control, IServiceProvider serviceProvider) {
            var service = serviceProvider?.GetService(typeof(ILookAndFeelService)) as ILookAndFeelService;
            if(control?.LookAndFeel != null && service != null) control.LookAndFeel.ParentLookAndFeel = service.LookAndFeel;
        }
    }
}
namespace DevExpress.XtraEditors {
    public enum ImageAlignToText { None, LeftCenter, TopCenter }
    public class XtraForm : Form, Utils.ISupportLookAndFeel { public LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new LookAndFeel.UserLookAndFeel(); }
    public class XtraUserControl : UserControl, Utils.ISupportLookAndFeel { public LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new LookAndFeel.UserLookAndFeel(); }
    public class AppearanceObject { public Image Image { get; set; } }
    public class LabelControl : Label {
        public ImageAlignToText ImageAlignToText { get; set; }
        public int IndentBetweenImageAndText { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }
}
namespace DevExpress.XtraLayout {
    public class LayoutControlItem { public bool TextVisible { get; set; } = true; public Control Control { get; set; } public LayoutControlItem Next { get; set; } }
}
namespace DevExpress.XtraLayout.Utils {
    public enum MoveType { MoveToAnotherGroup, InsertAfter, InsertBefore }
    public enum InsertLocation { After, Before }
    public enum LayoutType { Horizontal, Vertical }
}
namespace DevExpress.XtraLayout.Customization {
    public class LayoutItemDragController {
        readonly LayoutControlItem item, target;
        public LayoutItemDragController(LayoutControlItem item, LayoutControlItem target, Utils.MoveType moveType, Utils.InsertLocation location, Utils.LayoutType layoutType) { this.item = item; this.target = target; }
        public void DragWildItem() { if(target != null) { item.Next = target.Next; target.Next = item; } }
    }
}
