/*
 * Shapes the reply for a created user: login details, name, email, a set of identifier strings,
 * and organisation or individual details. Both kinds of details share the same Address shape.
 * Every value is a plain string, and nothing is parsed or checked here.
 */
namespace SOLMELIN.HMRC
{
    public class createUserResponse
    {
        public string userId { get; set; }
        public string password { get; set; }
        public string userFullName { get; set; }
        public string emailAddress { get; set; }
        public OrganisationDetails organisationDetails { get; set; }
        public IndividualDetails individualDetails { get; set; }
        public string saUtr { get; set; }
        public string nino { get; set; }
        public string empRef { get; set; }
        public string ctUtr { get; set; }
        public string vrn { get; set; }
        public string mtdItId { get; set; }
        public string lisaManagerReferenceNumber { get; set; }
        public string secureElectronicTransferReferenceNumber { get; set; }
        public string pensionSchemeAdministratorIdentifier { get; set; }
        public string eoriNumber { get; set; }
        public string agentServicesAccountNumber { get; set; }
    }

    public class Address
    {
        public string line1 { get; set; }
        public string line2 { get; set; }
        public string postcode { get; set; }
    }

    public class OrganisationDetails
    {
        public string name { get; set; }
        public Address address { get; set; }
    }

    public class IndividualDetails
    {
        public string firstName { get; set; }
        public string lastName { get; set; }
        /// <summary>
        /// Kept as the raw string; no date parsing is done.
        /// </summary>
        public string dateOfBirth { get; set; }
        public Address address { get; set; }
    }
}
