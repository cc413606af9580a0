using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DevExpress.XtraReports.Design.NetCore;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.UI;
using Xunit;

namespace Design.Tests {
    public class CRDesignerLoaderTests {
        [Fact]
        public void ARepxLoadsOnADesignSurfaceAndFlushesWithItsDesignerCode() {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) + Path.DirectorySeparatorChar;
            string repx = Path.Combine(dir, "Invoice.repx");
            Directory.CreateDirectory(dir);
            try {
                var band = new DetailBand { Name = "Detail" };
                band.Controls.Add(new XRLabel { Name = "label1" });
                band.Controls.Add(new XRLabel { Name = "label2" });
                var report = new XtraReport();
                report.Controls.Add(band);
                report.SaveLayoutToXml(repx);
                var project = DteFakes.Project(DteFakes.CSharpProjectKind, new Dictionary<string, object> { { "DefaultNamespace", "Acme" }, { "FullPath", dir } });

                using(var surface = new DesignSurface()) {
                    surface.BeginLoad(new CRDesignerLoader(project, repx));
                    Assert.True(surface.IsLoaded, string.Join("; ", surface.LoadErrors.Cast<object>()));
                    var host = (IDesignerHost)surface.GetService(typeof(IDesignerHost));
                    Assert.IsType<CRReportDesigner>(host.GetDesigner(host.RootComponent));
                    var loaded = ((XtraReport)host.RootComponent).AllControls<XRLabel>();
                    Assert.Equal(new[] { "label1", "label2" }, loaded.Select(x => x.Site?.Name));
                    Assert.All(loaded, x => Assert.Equal("Detail", x.Parent.Name));

                    File.Delete(repx);
                    TypeDescriptor.GetProperties(loaded.First())[nameof(XRControl.Dpi)].SetValue(loaded.First(), 96f);
                    surface.Flush();
                }

                var items = XElement.Load(repx).Descendants("Item").Select(x => (string)x.Attribute("Name"));
                Assert.Equal(new[] { "Detail", "label1", "label2" }, items);
                string code = File.ReadAllText(Path.Combine(dir, "Invoice.Designer.cs"));
                Assert.Contains("XRLabel label1;", code);
                Assert.Contains("XRLabel label2;", code);
            } finally {
                Directory.Delete(dir, true);
            }
        }
    }
}
