/*
 * Plain data holder linking a function to a system id and access type.
 */
namespace SOLMELIN
{
    public class UserFunctionAccess
    {
        public int FunctionID { get; set; }
        public string FunctionName { get; set; }
        public string SystemID { get; set; }
        public string AccessType { get; set; }
    }
}
