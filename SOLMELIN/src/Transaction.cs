namespace SOLMELIN
{
    /// <summary>A posted unit of work (time, travel, waiting or disbursement) that a billing stage claims.</summary>
    public class Transaction
    {
        public int ID { get; set; }
        public string CodeUnitOfWorkType { get; set; }
        public decimal ValueNET { get; set; }
        public decimal ValueVAT { get; set; }
        public decimal ValueGross { get; set; }
    }
}
