namespace DevExpress.XtraReports.Design {
    public enum XRDType {
        XRD101, XRD102, XRD103, XRD104, XRD105, XRD106,
        BUILD = XRD101, CONNECTIONERROR = XRD102, OBSOLETE = XRD103, DXERROR = XRD106, Version = XRD105, RichTextPreview = XRD105
    }
    public interface IXRDNotificationService {
        void ShowXRDMessage(XRDType type, string dxRefVersion = null);
        void ShowXRDMessage(XRDType type);
    }
}
