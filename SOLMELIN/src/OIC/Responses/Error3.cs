namespace SOLMELIN.OIC.Responses
{
    /// <summary>
    /// Error reply variant that carries only one error string.
    /// </summary>
    public class error3
    {
        public string error { get; set; }
    }
}
