namespace DevExpress.XtraReports.Design {
    public class ResFinder {
    }
}
