/*
 * Error reply variant whose content is plain text, not an object.
 */
namespace SOLMELIN.OIC.Responses
{
    public class error1
    {
        public string code { get; set; }
        public string description { get; set; }
        public string content { get; set; }
    }
}
