using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using DevExpress.XtraReports.Design.NetCore;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.UI;
using Xunit;

namespace Design.Tests {
    public class CRPropertyFilterServiceTests {
        static Hashtable PropertiesOf(object component) {
            var result = new Hashtable();
            foreach(PropertyDescriptor property in TypeDescriptor.GetProperties(component))
                result[property.Name] = property;
            return result;
        }
        [Fact]
        public void HidesTheListedPropertiesOfMatchingComponentsOnly() {
            var filter = new CRPropertyFilterService(null, Tuple.Create(typeof(XRSubreport), nameof(XRSubreport.ReportSource)));
            var subreportProperties = PropertiesOf(new XRSubreport());
            var labelProperties = PropertiesOf(new XRLabel());

            filter.FilterProperties(subreportProperties, new XRSubreport());
            filter.FilterProperties(labelProperties, new XRLabel());

            Assert.False(((PropertyDescriptor)subreportProperties[nameof(XRSubreport.ReportSource)]).IsBrowsable);
            Assert.True(((PropertyDescriptor)subreportProperties[nameof(XRSubreport.ReportSourceUrl)]).IsBrowsable);
            Assert.True(((PropertyDescriptor)labelProperties[nameof(XRControl.Name)]).IsBrowsable);
        }
        [Fact]
        public void TheBaseFilterRunsFirst() {
            var baseFilter = new CRPropertyFilterService(null, Tuple.Create(typeof(XRControl), nameof(XRControl.Name)));
            var filter = new CRPropertyFilterService(baseFilter, Tuple.Create(typeof(XtraReport), nameof(XtraReport.ScriptsSource)));
            var properties = PropertiesOf(new XtraReport());

            filter.FilterProperties(properties, new XtraReport());

            Assert.False(((PropertyDescriptor)properties[nameof(XRControl.Name)]).IsBrowsable);
            Assert.False(((PropertyDescriptor)properties[nameof(XtraReport.ScriptsSource)]).IsBrowsable);
        }
        [Fact]
        public void AHostedReportDesignerHidesWhatItsFilterFilters() {
            using(var surface = new DesignSurface()) {
                surface.BeginLoad(new CRDesignerLoader(null, Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".repx")));
                var report = ((IDesignerHost)surface.GetService(typeof(IDesignerHost))).RootComponent;
                var properties = TypeDescriptor.GetProperties(report);

                Assert.False(properties[nameof(XtraReport.ScriptLanguage)].IsBrowsable);
                Assert.False(properties[nameof(XtraReport.ScriptReferences)].IsBrowsable);
                Assert.True(properties[nameof(XtraReport.ScriptsSource)].IsBrowsable);
            }
        }
    }
}
