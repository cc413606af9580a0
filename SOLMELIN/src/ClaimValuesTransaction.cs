namespace SOLMELIN
{
    /// <summary>One fee line of a ClaimValues header (a row of uspGetClaimValuesTransactions).</summary>
    public class ClaimValuesTransaction
    {
        public int ID { get; set; }
        public string FeeID { get; set; }
        public string Description { get; set; }
        public int Section { get; set; }
        public decimal Rate { get; set; }
        public decimal Fee { get; set; }
        public decimal Quantity { get; set; }
        public decimal Total { get; set; }
    }
}
