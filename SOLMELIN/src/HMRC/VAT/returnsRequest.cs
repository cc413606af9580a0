/*
 * Return figures that submitVATReturn serializes as the POST body and viewVATReturn reads back.
 * JavaScriptSerializer uses these property names as the JSON keys, so renaming one changes the
 * wire format.
 */
namespace SOLMELIN.HMRC.VAT
{
    public class returnsRequest
    {
        public string periodKey { get; set; }
        public double vatDueSales { get; set; }
        public double vatDueAcquisitions { get; set; }
        public double totalVatDue { get; set; }
        public double vatReclaimedCurrPeriod { get; set; }
        public double netVatDue { get; set; }
        public int totalValueSalesExVAT { get; set; }
        public int totalValuePurchasesExVAT { get; set; }
        public int totalValueGoodsSuppliedExVAT { get; set; }
        public int totalAcquisitionsExVAT { get; set; }
        public bool finalised { get; set; }
    }
}
