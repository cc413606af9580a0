/*
 * Groups one defendant's details on a case with related ThirdParty, Insurance and CaseVehicle
 * objects, and each related object sits beside its own Loaded flag.
 */
namespace SOLMELIN
{
    /// <summary>
    /// As a struct, assigning it or passing it to a method makes a separate copy, so setting a
    /// property on the copy leaves the original unchanged.
    /// </summary>
    public struct DefendantInfo
    {
        public string DefendantID { get; set; }
        public bool PrimaryDefendant { get; set; }
        public char Uninsured { get; set; }
        public string Description { get; set; }
        public int ApproxAge { get; set; }
        public string HowDetailsObtained { get; set; }
        public bool Responsibility { get; set; }
        public string WhyResponsible { get; set; }
        public ThirdParty Defendant { get; set; }
        public bool DefendantLoaded { get; set; }
        public bool DefendantDeleted { get; set; }
        public Insurance DefendantInsurance { get; set; }
        public bool InsuranceLoaded { get; set; }
        public CaseVehicle DefendantVehicle { get; set; }
        public bool VehicleLoaded { get; set; }
        public ThirdParty DNS { get; set; }
        public bool DNSLoaded { get; set; }
    }
}
