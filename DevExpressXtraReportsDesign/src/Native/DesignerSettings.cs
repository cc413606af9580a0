using System.ComponentModel;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.Native {
    [TypeConverter(typeof(DesignerSettingsConverter))]
    public class DesignerSettings {
        [DefaultValue(DataBindingMode.Expressions)]
        public DataBindingMode DataBindingMode { get; set; } = DataBindingMode.Expressions;
        [DefaultValue(false)]
        public bool ConvertBindingsToExpressions { get; set; }
        [DefaultValue(true)]
        public bool UseReportDesignerWithExternalProcess { get; set; } = true;
        [DefaultValue(30)]
        public int DataSourceRequestTimeout { get; set; } = 30;
    }
}
