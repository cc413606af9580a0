using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using DevExpress.XtraReports.Design.NetCore;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using Xunit;

namespace Design.Tests {
    public class FileGeneratorTests {
        [Fact]
        public void WritesTheDesignerFileBesideTheRepx() {
            string projectDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) + Path.DirectorySeparatorChar;
            string repx = Path.Combine(projectDir, "Reports", "Sales Report.repx");
            Directory.CreateDirectory(Path.GetDirectoryName(repx));
            try {
                var project = DteFakes.Project(DteFakes.CSharpProjectKind, new Dictionary<string, object> { { "DefaultNamespace", "Acme.App" }, { "FullPath", projectDir } });
                var container = new Container();
                container.Add(new XtraReport(), "Sales_Report");
                container.Add(new XRLabel(), "label1");
                container.Add(new Parameter(), "pYear");
                container.Add(new XRControlStyle(), "Title");

                FileGenerator.CreateInstance(project, null, repx).CreateDesignerCodeFile(null, container.Components);

                string code = File.ReadAllText(Path.Combine(projectDir, "Reports", "Sales Report.Designer.cs"));
                Assert.Contains("namespace Acme.App.Reports", code);
                Assert.Contains("partial class Sales_Report", code);
                Assert.Contains("\"Acme.App.Reports.Sales Report.repx\"", code);
                Assert.Contains("this.label1 = reportInitializer.GetControl<DevExpress.XtraReports.UI.XRLabel>(\"label1\");", code);
                Assert.Contains("this.pYear = reportInitializer.GetParameter(\"pYear\");", code);
                Assert.Contains("this.Title = reportInitializer.GetStyle(\"Title\");", code);
                Assert.DoesNotContain("Sales_Report =", code);
            } finally {
                Directory.Delete(projectDir, true);
            }
        }
        [Fact]
        public void VisualBasicProjectsGetAVbDesignerFileWithoutNamespace() {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            try {
                var project = DteFakes.Project("{F184B08F-C81C-45F6-A57F-5ABD9991F28F}", new Dictionary<string, object> { { "DefaultNamespace", "Acme" }, { "FullPath", dir } });
                var container = new Container();
                container.Add(new XRLabel(), "label1");

                FileGenerator.CreateInstance(project, null, Path.Combine(dir, "Invoice.repx")).CreateDesignerCodeFile(null, container.Components);

                string code = File.ReadAllText(Path.Combine(dir, "Invoice.Designer.vb"));
                Assert.Contains("Partial Public Class Invoice", code);
                Assert.DoesNotContain("Namespace", code);
                Assert.Contains("\"Acme.Invoice.repx\"", code);
            } finally {
                Directory.Delete(dir, true);
            }
        }
    }
}
