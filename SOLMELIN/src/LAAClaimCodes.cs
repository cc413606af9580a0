using System.Data.SqlClient;
using NorteVo;

namespace SOLMELIN
{
    //  This is a naughty little struct containing the actual definitions of FeeCategory and FeeCategory2
    //  from the LAA Guide to Completion
    public struct LAAFeeCategory
    {
       public string CategoryCode { get; set; }

       public string ParentCategory { get; set; }

       public int Categorylevel { get; set; }

       public string Description { get; set; }

       public string ClaimCodeRule { get; set; }

       public string CanBeReportedAsClaimCodeRule { get; set; }

       public int DateRange { get; set; }

       public string ArmedForces { get; set; }

       public int Sequence { get; set; }

       public string CaseTypeList { get; set; }

    }

    public struct LAAFee
    {
        public int ID { get; set; }
        public string Category2Code { get; set; }

        public string Description { get; set; }

        public string UnitType { get; set; }

        public string UnitOfWorkType { get; set; }

        public decimal DefaultQuantity { get; set; }

        public decimal RateNet { get; set; }

        public bool VATable { get; set; }

        public bool EnhancedRate { get; set; }
    }

    /// <summary>
    /// Contains one set of fees and conditions for the FeeCode and AreaofLaw
    /// </summary>
    public struct LAAFeeSet
    {
        public int ID { get; set; }

        public string Category2Code { get; set; }

        public string AreaCode { get; set; }

        public int DateRange { get; set; }

        public System.Collections.Generic.List<LAAFee> LAAFees { get; set; }
    }
}
