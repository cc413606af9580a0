/*
 * Plain data holder for a user's id, name parts, title, role flags, revoked flag and charging
 * rate; it has no database methods.
 */
namespace SOLMELIN
{
    public class UserBasicDetails
    {
        public string ID { get; set; }
        public string Surname { get; set; }
        public string Forename { get; set; }
        public string MiddleName { get; set; }
        public string Title { get; set; }
        public bool FeeEarner { get; set; }
        public bool Supervisor { get; set; }
        public bool Revoked { get; set; }
        public decimal ChargingRate { get; set; }
    }
}
