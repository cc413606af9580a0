using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using SOLMELIN;
using SOLMELIN.DevEx;
using Xunit;

namespace CSharp.Tests.DevEx
{
    // D1: the report layouts dialog shown under Xvfb over the database (stubs/start.sh), each test with its own report ID.
    // The stand-in grid has a 20-pixel header and 20-pixel rows; Delete is the first column (49 wide), Report Type the next (233) where shown.
    [Collection("Forms")]
    public class ReportLayoutsTests : IDisposable
    {
        private static readonly string Conn = TestDb.Conn;
        private readonly string reportID = "T" + Guid.NewGuid().ToString("N").Substring(0, 9);
        private frmReportLayouts form;

        public void Dispose()
        {
            form?.Dispose();
            Layouts().ForEach(r => r.Delete(Conn));
        }

        private List<SavedReport> Layouts() => new SavedReport().ReadByReportID(Conn, reportID, false, false, false, false);

        private SavedReport Saved(string pName)
        {
            SavedReport report = new SavedReport { ReportID = reportID, ReportName = pName, UserGroup = "SALES", UserDescription = "", ReportData = new byte[] { 1, 2 } };
            report.AddUpdate(Conn, "tester");
            return report;
        }

        private void Open(string pMode, SavedReport pReport, bool pShowAddNew = false)
        {
            form = new frmReportLayouts { thisMode = pMode, thisConn = Conn, thisUserID = "tester", thisSavedReport = pReport, thisShowAddNewOnList = pShowAddNew };
            form.Show();
        }

        private T Find<T>(string pName) where T : Control => (T)form.Controls.Find(pName, true).Single();

        private void Mouse(string pOn, int x, int y) =>
            typeof(Control).GetMethod(pOn, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(Find<GridControl>("gcSavedReports"), new object[] { new MouseEventArgs(MouseButtons.Left, 2, x, y, 0) });

        [Fact]
        public void Select_DoubleClickOnARowReturnsThatLayout()
        {
            SavedReport b = Saved("B layout");
            Saved("A layout");
            Open("Select", new SavedReport { ReportID = reportID, ReportType = "Invoice" });
            Mouse("OnMouseDown", 100, 50);
            Mouse("OnMouseDoubleClick", 100, 50);

            Assert.True(form.IsDisposed);
            Assert.False(form.thisCancelEdit);
            Assert.Equal(b.ID, form.thisSavedReport.ID);
            Assert.Equal("B layout", form.thisSavedReport.ReportName);
            Assert.Equal(new byte[] { 1, 2 }, form.thisSavedReport.ReportData);
        }

        [Fact]
        public void Select_TheGridDrawsTheLayoutsInRowsWithTheFocusedRowMarked()
        {
            Saved("A layout");
            Open("Select", new SavedReport { ReportID = reportID });
            GridControl grid = Find<GridControl>("gcSavedReports");
            using (Bitmap shot = new Bitmap(grid.Width, grid.Height))
            {
                grid.DrawToBitmap(shot, new Rectangle(Point.Empty, shot.Size));
                Func<int, int, int> pixel = (x, y) => shot.GetPixel(x, y).ToArgb();
                Assert.Equal(SystemColors.Highlight.ToArgb(), pixel(grid.Width - 2, 30));
                Assert.Equal(SystemColors.Window.ToArgb(), pixel(grid.Width - 2, 50));
                Assert.Contains(Enumerable.Range(50, 100), x => pixel(x, 30) != SystemColors.Highlight.ToArgb());
            }
        }

        [Fact]
        public void Select_AddNewClosesTheListForANewLayout()
        {
            Saved("A layout");
            Open("Select", new SavedReport { ReportID = reportID }, true);
            Find<SimpleButton>("btnAddNew").PerformClick();

            Assert.True(form.IsDisposed);
            Assert.False(form.thisCancelEdit);
            Assert.Equal(0, form.thisSavedReport.ID);
        }

        [Fact]
        public void AddUpdate_SaveUpdatesTheLayoutBeingEdited()
        {
            SavedReport a = Saved("A layout");
            Open("AddUpdate", new SavedReport { ID = a.ID, ReportID = reportID, ReportName = a.ReportName, UserGroup = "SALES", ReportData = new byte[] { 9 } });
            Assert.Equal("Update", Find<SimpleButton>("btnSave").Text);
            Find<TextEdit>("txtReportName").Text = "A renamed ";
            Find<SimpleButton>("btnSave").PerformClick();

            SavedReport read = new SavedReport { ID = a.ID };
            read.Read(Conn, "tester");
            Assert.True(form.IsDisposed);
            Assert.Equal(a.ID, form.thisSavedReport.ID);
            Assert.Equal("A renamed", read.ReportName);
            Assert.Equal(new byte[] { 9 }, read.ReportData);
            Assert.Single(Layouts());
        }

        [Fact]
        public void AddUpdate_SaveAsNewAddsACopyAndKeepsTheOriginal()
        {
            SavedReport a = Saved("A layout");
            Open("AddUpdate", new SavedReport { ID = a.ID, ReportID = reportID, ReportName = a.ReportName, ReportData = new byte[] { 9 } });
            Find<TextEdit>("txtReportName").Text = "A copy";
            Find<SimpleButton>("btnSaveAs").PerformClick();

            Assert.True(form.IsDisposed);
            Assert.NotEqual(a.ID, form.thisSavedReport.ID);
            Assert.Equal(new[] { "A copy", "A layout" }, Layouts().Select(r => r.ReportName).OrderBy(n => n));
            Assert.Equal(new byte[] { 9 }, Layouts().Single(r => r.ID == form.thisSavedReport.ID).ReportData);
        }

        [Fact]
        public void Maintain_RenameInTheGridDeleteAndSave()
        {
            SavedReport a = Saved("A layout");
            Saved("B layout");
            Open("MaintainAll", new SavedReport { ReportID = reportID });
            Mouse("OnMouseDown", 300, 30);
            Find<GridControl>("gcSavedReports").Controls.OfType<TextBox>().Single().Text = "A renamed";
            Mouse("OnMouseDown", 10, 50);
            Assert.Equal(2, Layouts().Count);
            form.Controls.OfType<BarDockControl>().First().Manager.Items.Single(i => i.Name == "tbSave").PerformClick();

            Assert.True(form.IsDisposed);
            Assert.Equal(new[] { (a.ID, "A renamed") }, Layouts().Select(r => (r.ID, r.ReportName)));
        }

        [Fact]
        public void AddUpdate_SaveWithoutANameSavesNothingAndStaysOpen()
        {
            Open("AddUpdate", new SavedReport { ReportID = reportID, ReportType = "Invoice" });
            Assert.Equal("Invoice", Find<TextEdit>("txtReportName").Text);
            Assert.False(Find<SimpleButton>("btnSaveAs").Visible);
            Find<TextEdit>("txtReportName").Text = "";
            Find<SimpleButton>("btnSave").PerformClick();

            Assert.False(form.IsDisposed);
            Assert.True(form.thisCancelEdit);
            Assert.Empty(Layouts());
        }
    }
}
