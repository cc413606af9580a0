/*
 * Carries one entity's identifying and descriptive text as a value type, and every member is a
 * settable string.
 */
namespace SOLMELIN
{
    public struct DynamicEntityDetails
    {
        public string OrgID { get; set; }
        public string Name { get; set; }
        public string Ref { get;  set; }
        public string GroupCode { get;  set; }
        public string SubType { get;  set; }
        public string AlternativeID { get;  set; }
        public string AlternativeID2 { get; set; }
    }
}
