namespace NorteVo
{
    /// <summary>The batch's WebClient: the same client as VELRIDEXWebClient.</summary>
    public class RMRWebClient : VELRIDEXWebClient { }
}
