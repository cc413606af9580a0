using System.IO;
using System.Text;
using DevExpress.XtraReports.Design.NetCore;
using Xunit;

namespace Design.Tests {
    public class CRReportStorageToolTests : System.IDisposable {
        readonly string projectDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        public void Dispose() {
            Directory.Delete(projectDir, true);
        }
        string Write(string relativePath, string content) {
            string path = Path.Combine(projectDir, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, content);
            return path;
        }
        [Fact]
        public void ResolvesAResourceUrlToTheFileInTheProjectFolders() {
            Write(Path.Combine("Reports", "Monthly.Sales.repx"), "<report 1/>");
            var tool = new CRReportStorageTool("Acme.App", projectDir, new FileProxy());

            Assert.Equal("<report 1/>", Encoding.UTF8.GetString(tool.GetData("Acme.App.Reports.Monthly.Sales.repx")));
            Assert.Null(tool.GetData("Other.App.Reports.Monthly.Sales.repx"));
            Assert.Null(tool.GetData("Acme.App.Reports.Missing.repx"));
        }
        [Fact]
        public void ReadsAnExistingFilePathDirectly() {
            string path = Write("Direct.repx", "<direct/>");
            var tool = new CRReportStorageTool("Acme.App", projectDir, new FileProxy());

            Assert.True(tool.IsValidUrl(path));
            Assert.Equal("<direct/>", Encoding.UTF8.GetString(tool.GetData(path)));
        }
    }
}
