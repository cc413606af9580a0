namespace DevExpress.XtraReports.Design.InfoBar {
    static class XRInfoBarBuilderExtensions {
        public static XRInfoBarBuilder AddText(this XRInfoBarBuilder builder, string text, bool isBold, bool isHyperLink, bool addSpaceAfter) {
            string value = addSpaceAfter ? text + " " : text;
            return isHyperLink ? builder.AddHyperLink(value, text) : builder.AddText(value, isBold);
        }
    }
}
