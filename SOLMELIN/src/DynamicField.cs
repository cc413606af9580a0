/*
 * Describes one field of a form whose layout comes from data: its type, name and label, value
 * limits, display size and control, edit mask, current value, mandatory case types and message,
 * and key, hidden and read-only settings. As a struct it is copied whole on assignment, so a
 * change made to a copy never reaches the variable or list it came from.
 */
namespace SOLMELIN
{
    public struct DynamicField
    {
        public int ID;

        public string FieldType { get; set; }

        public string FieldName { get; set; }

        public string FieldLabel { get; set; }

        public string FieldMinValue { get; set; }

        public string FieldMaxvalue { get; set; }

        public int FieldDisplayWidth { get; set; }

        public int FieldDisplayHeight { get; set; }

        public int FieldParmCodeListID { get; set; }

        public string FieldDisplayControlType { get; set; }

        public string FieldEditMask { get; set; }

        public string FieldMaskType { get; set; }

        public string FieldValue { get; set; }

        public int FieldValueID { get; set; }

        public int FieldMaxLength { get; set; }

        public bool FieldUpdated { get; set; }

        public string FieldMandatoryCaseTypes { get; set; }

        public string FieldMandatoryMessage { get; set; }

        public bool FieldKeyField { get; set; }

        public string FieldURLString { get; set; }

        public int DetailsIndex { get; set; }

        public string FieldCalculation { get; set; }

        public bool HiddenField { get; set; }

        public bool FieldReadOnly { get; set; }
    }
}
