/*
 * Reply of every OICAPI POST except submitClaim: a single ActionStatus string.
 */
namespace SOLMELIN.OIC.Responses
{
    public class actionStatusResponse
    {
        public string ActionStatus { get; set; }
    }
}
