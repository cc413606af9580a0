using System.Collections.Generic;
using DevExpress.XtraReports.Design;
using Xunit;

namespace Design.Tests {
    public class ReportProjectHelperTests {
        static EnvDTE.Project ProjectFor(string moniker, string projectUrl = null) {
            return DteFakes.Project(DteFakes.CSharpProjectKind, new Dictionary<string, object> { { "TargetFrameworkMoniker", moniker }, { "ProjectUrl", projectUrl } });
        }
        [Fact]
        public void FrameworkChecksFollowTheTargetFrameworkMoniker() {
            var net6 = ProjectFor(".NETCoreApp,Version=v6.0");
            var core31 = ProjectFor(".NETCoreApp,Version=v3.1");
            var net48 = ProjectFor(".NETFramework,Version=v4.8");
            Assert.Equal(".NETCoreApp", ReportProjectHelper.GetTargetFramework(net6).Identifier);
            Assert.True(ReportProjectHelper.IsNet5AppSupported(net6));
            Assert.False(ReportProjectHelper.IsNet5AppSupported(core31));
            Assert.True(ReportProjectHelper.IsNetCoreAppSupported(core31));
            Assert.True(ReportProjectHelper.IsNetStandardOrNetCoreAppSupported(ProjectFor(".NETStandard,Version=v2.0")));
            Assert.False(ReportProjectHelper.IsNetStandardOrNetCoreAppSupported(net48));
        }
        [Fact]
        public void FullFrameworkCountsAsAspNetCoreOnlyFrom461WithAProjectUrl() {
            Assert.True(ReportProjectHelper.IsNetStandardOrAspNetCoreSupported(ProjectFor(".NETFramework,Version=v4.7.2", "http://localhost:5000/")));
            Assert.False(ReportProjectHelper.IsNetStandardOrAspNetCoreSupported(ProjectFor(".NETFramework,Version=v4.7.2")));
            Assert.True(ReportProjectHelper.IsAspNetCoreFullFrameworkLowerThenNetStandard2(ProjectFor(".NETFramework,Version=v4.5.2", "http://localhost:5000/")));
        }
    }
}
