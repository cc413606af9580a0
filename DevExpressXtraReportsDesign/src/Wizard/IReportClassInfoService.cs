/*
 * Provides a class name as a read-only string.
 */
namespace DevExpress.XtraReports.Design.Wizard
{
    interface IReportClassInfoService
    {
        string ClassName { get; }
    }
}
