/*
 * Hides selected properties from the designer's property grid by type, layered over an optional
 * inner filter. Events go straight to the inner filter. Properties are first filtered by the inner
 * filter, then each registered type that the component is an instance of (base types and
 * interfaces included) marks its listed names as not browsable.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace DevExpress.XtraReports.Design.NetCore.Services {
    class CRPropertyFilterService : IPropertyFilterService {
        IPropertyFilterService baseFilter;
        /// <summary>
        /// Names to hide, with one list per registered type; duplicate names are kept as added.
        /// </summary>
        Dictionary<Type, List<string>> propertyNames = new Dictionary<Type, List<string>>();
        public CRPropertyFilterService(IPropertyFilterService baseFilter, params Tuple<Type, string>[] filterProperties) {
            this.baseFilter = baseFilter;
            foreach(var tuple in filterProperties) {
                AddFilterProperty(tuple.Item1, tuple.Item2);
            }
        }
        public void FilterEvents(IDictionary events, object component) {
            if(baseFilter != null) {
                baseFilter.FilterEvents(events, component);
            }
        }

        /// <summary>
        /// Creates the list for a type on first use, so names can still be added after
        /// construction.
        /// </summary>
        public void AddFilterProperty(Type type, string name) {
            List<string> names;
            if(!propertyNames.TryGetValue(type, out names)) {
                names = new List<string>();
                propertyNames.Add(type, names);
            }
            names.Add(name);
        }

        public void FilterProperties(IDictionary properties, object component) {
            if(baseFilter != null) {
                baseFilter.FilterProperties(properties, component);
            }
            foreach(var kvp in propertyNames) {
                if(kvp.Key.IsInstanceOfType(component)) {
                    HideProperties(properties, kvp.Value);
                }
            }
        }

        static void HideProperties(IDictionary properties, IList<string> names) {
            foreach(string name in names.Where(x => properties.Contains(x))) {
                PropertyDescriptor pd = (PropertyDescriptor)properties[name];
                // The descriptor is replaced by a copy carrying Browsable(false) rather than
                // removed. Names absent from the dictionary were already skipped by the Where
                // above.
                properties[name] = TypeDescriptor.CreateProperty(pd.ComponentType, pd, new Attribute[] { BrowsableAttribute.No } );
            }
        }
    }
}
