/*
 * Shows any non-null value as its property's display name in parentheses; for example, a property
 * named Data displays "(Data)".
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    class XRControlStubExpandableObjectConverter : ExpandableObjectConverter {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
            if(destinationType == typeof(string) && value != null) {
                return "(" + context.PropertyDescriptor.DisplayName + ")";
            } else {
                // Null values and non-string targets use the standard expandable conversion.
                return base.ConvertTo(context, culture, value, destinationType);
            }
        }
    }
}
