using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.IO;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.NetCore {
    class CRDesignerLoader : BasicDesignerLoader, IRootClassNameProvider {
        readonly EnvDTE.Project project;
        readonly string repxPath;
        readonly FileGeneratorHelper helper;
        public CRDesignerLoader(EnvDTE.Project project, string repxPath) {
            this.project = project;
            this.repxPath = repxPath;
            helper = new FileGeneratorHelper(project, repxPath);
        }
        public string ClassName { get { return helper.ReportClassName; } }
        public string Namespace { get { return null; } }
        protected override void PerformLoad(IDesignerSerializationManager serializationManager) {
            XtraReport report;
            if(File.Exists(repxPath)) {
                using(var stream = File.OpenRead(repxPath))
                    report = XtraReport.FromStreamInternal(stream, true, true);
            } else
                report = new XtraReport();
            TypeDescriptor.AddAttributes(report, new DesignerAttribute(typeof(CRReportDesigner), typeof(IRootDesigner)));
            LoaderHost.Container.Add(report, ClassName);
            foreach(var control in report.AllControls())
                LoaderHost.Container.Add(control, control.Name);
            LoaderHost.AddService(typeof(IRootClassNameProvider), this);
        }
        protected override void PerformFlush(IDesignerSerializationManager serializationManager) {
            (LoaderHost.RootComponent as XtraReport)?.SaveLayoutToXml(repxPath);
            FileGenerator.CreateInstance(project, LoaderHost, helper).CreateDesignerCodeFile(LoaderHost.GetService(typeof(EnvDTE.ProjectItem)) as EnvDTE.ProjectItem, LoaderHost.Container.Components);
        }
    }
}
