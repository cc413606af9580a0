namespace SOLMELIN
{
    /// <summary>The LAA limit for a claim code rule in an area and fee-limits date range; Type is FixedFee, ActualCosts, PSFees or MagCourtFees.</summary>
    public class LaaClaimCodeLimit
    {
        public string ClaimCodeRule { get; set; }
        public string Area { get; set; }
        public int DateRange { get; set; }
        public string Type { get; set; }
        public decimal Limit { get; set; }
    }
}
