using System.ComponentModel;
using System.IO;
using DevExpress.XtraReports.Design.Native;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.UI;
using Xunit;

namespace Design.Tests {
    public class DesignerSettingsManagerTests : System.IDisposable {
        readonly string path = Path.Combine(ReportEnvironment.GetFolderPath(), "DesignerSettings.xml");
        readonly byte[] saved;
        public DesignerSettingsManagerTests() {
            saved = File.Exists(path) ? File.ReadAllBytes(path) : null;
        }
        public void Dispose() {
            if(saved != null)
                File.WriteAllBytes(path, saved);
            else if(File.Exists(path))
                File.Delete(path);
        }
        [Fact]
        public void SavedSettingsAreLoadedBack() {
            var manager = new DesignerSettingsManager();
            manager.Settings.DataSourceRequestTimeout = 75;
            manager.Settings.UseReportDesignerWithExternalProcess = false;
            manager.Settings.DataBindingMode = DataBindingMode.Bindings;
            manager.SaveSettings();

            var loaded = new DesignerSettingsManager();
            loaded.LoadSettings();
            Assert.Equal(75, loaded.Settings.DataSourceRequestTimeout);
            Assert.False(loaded.Settings.UseReportDesignerWithExternalProcess);
            Assert.Equal(DataBindingMode.Bindings, loaded.Settings.DataBindingMode);
        }
        [Fact]
        public void AnUnreadableSettingsFileLeavesTheDefaults() {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, "<DesignerSettings><DataSourceRequestTimeout>not a number");
            var manager = new DesignerSettingsManager();
            manager.LoadSettings();
            Assert.Equal(30, manager.Settings.DataSourceRequestTimeout);
            Assert.True(manager.Settings.UseReportDesignerWithExternalProcess);
        }
        [Fact]
        public void ConvertBindingsToExpressionsIsReadOnlyInBindingsMode() {
            var settings = new DesignerSettings { DataBindingMode = DataBindingMode.Bindings };
            var properties = new DesignerSettingsConverter().GetProperties(new Context(settings), settings, null);
            Assert.True(properties[nameof(DesignerSettings.ConvertBindingsToExpressions)].IsReadOnly);
            settings.DataBindingMode = DataBindingMode.Expressions;
            properties = new DesignerSettingsConverter().GetProperties(new Context(settings), settings, null);
            Assert.False(properties[nameof(DesignerSettings.ConvertBindingsToExpressions)].IsReadOnly);
        }
        class Context : ITypeDescriptorContext {
            public Context(object instance) { Instance = instance; }
            public object Instance { get; }
            public IContainer Container { get { return null; } }
            public PropertyDescriptor PropertyDescriptor { get { return null; } }
            public object GetService(System.Type serviceType) { return null; }
            public void OnComponentChanged() { }
            public bool OnComponentChanging() { return true; }
        }
    }
}
