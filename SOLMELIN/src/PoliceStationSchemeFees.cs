using System;

namespace SOLMELIN
{
    /// <summary>
    /// Provides methods and properties for getting/setting information about Police Station Scheme Fees
    /// </summary>
    #region PoliceStationSchemeFees

    public struct PoliceStationSchemeFees
    {
        //ID of police station scheme (PoliceStationScheme.ID)
        public String PoliceStationSchemeID { get; set; }
        public Int32 DateRange { get; set; }
        public decimal FixedFeeNet { get; set; }
        public decimal FixedFeeVAT { get; set; }
        public decimal FixedFeeGross { get; set; }
        public decimal EscapeFeeThresholdNet { get; set; }
    }

    #endregion PoliceStationSchemeFees
}
