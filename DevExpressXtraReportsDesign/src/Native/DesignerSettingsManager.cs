/*
 * Persists designer settings as DesignerSettings.xml in the report environment folder, and
 * supplies a type converter for editing them in a property grid. LoadSettings replaces Settings
 * with the deserialized file when the file exists. SaveSettings creates the folder if needed and
 * overwrites the file. DesignerSettingsConverter lists the DesignerSettings properties and makes
 * one of them read-only when the edited instance's binding mode has bindings.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using DevExpress.Utils.Extensions;
using static DevExpress.Utils.SafeXml;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.UI;
using DevExpress.Data.Extensions;

namespace DevExpress.XtraReports.Design.Native {
    public class DesignerSettingsManager : IDesignerSettingsService {
        string path;
        string Path {
            get {
                // The path is built on first use and then cached; an empty cached value is
                // rebuilt.
                if(string.IsNullOrEmpty(path)) {
                    path = System.IO.Path.Combine(ReportEnvironment.GetFolderPath(), "DesignerSettings.xml");
                }
                return path;
            }
        }
        private DesignerSettings settings = new DesignerSettings();
        public DesignerSettings Settings {
            get { return settings; }
            set { settings = value; }
        }
        public void LoadSettings() {
            if(File.Exists(Path)) {
                using(FileStream stream = File.Open(Path, FileMode.Open)) {
                    try {
                        Settings = Cached.Deserialize<DesignerSettings>(stream);
                    } catch { }
                }
            }
        }
        public void SaveSettings() {
            string dir = System.IO.Path.GetDirectoryName(Path);
            if(!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            // File.Create truncates an existing file, so every save rewrites the whole settings
            // object.
            using(FileStream stream = File.Create(Path)) {
                Cached.Serialize<DesignerSettings>(stream, Settings);
            }
        }
        public void CopyTo(DesignerSettings settings) { }
    }
    class DesignerSettingsConverter : TypeConverter {
        public override bool GetPropertiesSupported(ITypeDescriptorContext context) {
            return true;
        }
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
            var properties = TypeDescriptor.GetProperties(typeof(DesignerSettings), attributes)
                .Cast<PropertyDescriptor>()
                .ToArray();
            var settings = context.Instance as DesignerSettings;
            if(settings != null && settings.DataBindingMode.HasBindings()) {
                int index = properties.FindIndex(x => x.Name == nameof(DesignerSettings.ConvertBindingsToExpressions));
                var original = properties[index];
                // The descriptor is replaced with a copy that carries ReadOnlyAttribute(true), so
                // ConvertBindingsToExpressions stays visible but cannot be edited while bindings
                // are in use.
                properties[index] = TypeDescriptor.CreateProperty(original.ComponentType, original, new ReadOnlyAttribute(true));
            }
            return new PropertyDescriptorCollection(properties);
        }
    }
}
