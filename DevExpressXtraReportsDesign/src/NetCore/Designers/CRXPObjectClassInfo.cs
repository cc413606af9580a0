/*
 * Class metadata for an XPO type, built on a fresh ReflectionDictionary, whose AssemblyName is
 * derived from the type's assembly-qualified name.
 */
using DevExpress.Xpo.Metadata;
using System;
using System.Reflection;
namespace DevExpress.XtraReports.Design.NetCore.Designers {
    class CRXPObjectClassInfo : ReflectionClassInfo {
        public CRXPObjectClassInfo(Type classType) : base(classType, new ReflectionDictionary()) {
        }
        public override string AssemblyName {
            get {
                return GetAssemblyName();
            }
        }
        string GetAssemblyName() {
            string aqn = ClassType.AssemblyQualifiedName;
            string[] parts = aqn.Split(',');
            // Element 1 is the assembly's simple name: "N.T, Lib, Version=..." gives " Lib",
            // trimmed to "Lib".
            string asn = parts[1];
            return asn.Trim();
        }
    }
}
