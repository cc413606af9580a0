/*
 * Holds one labelled field value with an ID, an error type and a flag, and no behaviour.
 */
namespace SOLMELIN
{   
    public class DynamicFieldInfo
    {
        public int ID { get; set; }
        public string FieldLabel { get; set; }
        public string FieldValue { get; set; }
        public int ErrorType { get; set; }

        public bool OnlyCheckIfAvailable { get; set; }

        public DynamicFieldInfo()
        {
        }
    }
}
