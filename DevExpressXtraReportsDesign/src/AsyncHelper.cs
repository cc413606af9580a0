namespace DevExpress.XtraReports.Design {
    static class AsyncHelper {
    }
}
