/*
 * Error reply variant wrapping the structured Content object under content.
 */
namespace SOLMELIN.OIC.Responses
{
    public class error2
    {
        public Content content { get; set; }
    }
}
