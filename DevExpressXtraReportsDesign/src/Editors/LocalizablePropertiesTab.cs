/*
 * Adds a property-grid tab that shows only the localizable properties of report controls, chart
 * elements, FakeComponent instances and report parameters. The constructor refuses to create the
 * tab while the localization service reports the "Default" language, or when that service is
 * missing. GetPropertiesCore picks a path for each component. Charts go through
 * ChartLocalizablePropertiesFilter. Objects that are not localizable themselves show the child
 * properties of the property being expanded. Localizable components keep only the properties whose
 * XRLocalizableAttribute has IsLocalizable set.
 */
using System;
using System.ComponentModel;
using System.Linq;
using DevExpress.XtraCharts;
using DevExpress.XtraCharts.Design;
using DevExpress.XtraReports.Design;
using DevExpress.XtraReports.Localization;
using DevExpress.XtraReports.Localization.Native;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;

namespace DevExpress.XtraReports.Design.Editors {
    public class LocalizablePropertiesTab : XRPropertyTab {
        public override string TabName {
            get { return "Localizable Properties"; }
        }
        protected override string ImageName {
            get { return "LocalizableProperties"; }
        }
        string Language {
            get {
                // A missing localization service counts as the "Default" language.
                return GetService<ILocalizationService>()?.Language ?? "Default";
            }
        }

        public LocalizablePropertiesTab(IServiceProvider serviceProvider) : base(serviceProvider) {
            // Throwing here keeps the tab from existing unless a specific language is selected.
            if(object.Equals(Language, "Default"))
                throw new NotSupportedException();
        }

        public override bool CanExtend(object extendee) {
            return IsLocalizable(extendee);
        }

        protected override PropertyDescriptorCollection GetPropertiesCore(ITypeDescriptorContext context, object component, Attribute[] attributes) {
            // Covers multi-selection: every selected object must be localizable, or the tab shows
            // nothing.
            if(context == null || !IsValidContextInstance(context.Instance))
                return PropertyDescriptorCollection.Empty;
            if(component is XRChart || component is ChartElement || component is FakeComponent) {
                var filter = new ChartLocalizablePropertiesFilter(component);
                return new PropertyDescriptorCollection(filter.GetProperties(attributes));
            }

            // Reached, for example, when a nested property value is expanded. At the top level
            // there is no PropertyDescriptor, so the result is empty.
            if(!IsLocalizable(component)) {
                if(context.PropertyDescriptor == null)
                    return PropertyDescriptorCollection.Empty;
                return context.PropertyDescriptor.GetChildProperties(attributes);
            }
            var properties = TypeDescriptor.GetProperties(component, attributes);
            var properies = properties.OfType<PropertyDescriptor>().Where(x => {
                // Properties without the attribute are excluded, as are those whose attribute has
                // IsLocalizable false.
                var att = x.Attributes[typeof(XRLocalizableAttribute)] as XRLocalizableAttribute;
                return att != null ? att.IsLocalizable : false;
            });
            return new PropertyDescriptorCollection(properies.ToArray());
        }

        static bool IsValidContextInstance(object instance) {
            // For an empty selection array, TrueForAll returns true.
            return instance is Array ? Array.TrueForAll((object[])instance, component => IsLocalizable(component)) : IsLocalizable(instance);
        }

        static bool IsLocalizable(object component) {
            return component is XRControl || component is ChartElement || component is FakeComponent || component is Parameter;
        }
    }
}
