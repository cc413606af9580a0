/*
 * Flat response with only string properties; any key not present stays null.
 */
namespace SOLMELIN.beA
{
    public class BasicResponse
    {
        public string info { get; set; }
        public string deleteMessage { get; set; }
        public string token { get; set; }
        public string messageId { get; set; }
        public string error { get; set; }
    }
}
