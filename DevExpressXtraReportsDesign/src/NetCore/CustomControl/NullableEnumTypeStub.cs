/*
 * Wraps a Nullable<TEnum> type so that reflection still sees a Nullable<> generic over the same
 * enum, but without custom attributes. The constructor registers a description provider for the
 * wrapper, so TypeDescriptor lookups on it return a descriptor with a NullableConverter and no
 * editor.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using DevExpress.Utils;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    class NullableEnumTypeStub : TypeDelegator {
        public override bool IsGenericType { get { return typeImpl.IsGenericType; } }

        public NullableEnumTypeStub(Type type)
            : base(type) {
            // The check passes only when the type is Nullable<T> with an enum T. For example, int?
            // yields int, which is not an enum, and a plain enum yields null, so both fall to
            // false and throw.
            Guard.ArgumentMatch(type, "type", x => Nullable.GetUnderlyingType(type)?.IsEnum ?? false);
            // Because this is a Type, the Type overload of AddProvider is chosen, so the provider
            // is tied to this delegator as a type.
            TypeDescriptor.AddProvider(new NullableEnumTypeDescriptionProvider(), this);
        }

        public override Type GetGenericTypeDefinition() {
            // Returned directly rather than delegated, so callers comparing against
            // typeof(Nullable<>) match.
            return typeof(Nullable<>);
        }
        public override Type[] GetGenericArguments() {
            return typeImpl.GetGenericArguments();
        }
        public override object[] GetCustomAttributes(Type attributeType, bool inherit) {
            return customAttributes;
        }
        public override object[] GetCustomAttributes(bool inherit) {
            return customAttributes;
        }

        private static readonly object[] customAttributes = new object[0];

        class NullableEnumTypeDescriptor : CustomTypeDescriptor {
            private readonly TypeConverter typeConverter;
            public NullableEnumTypeDescriptor(Type objectType) {
                // NullableConverter needs a Nullable<T> type, and objectType is the one the
                // provider is asked about.
                typeConverter = new NullableConverter(objectType);
            }

            public override object GetEditor(Type editorBaseType) {
                return null;
            }
            public override TypeConverter GetConverter() {
                return typeConverter;
            }
        }
        class NullableEnumTypeDescriptionProvider : TypeDescriptionProvider {
            public override ICustomTypeDescriptor GetTypeDescriptor(Type objectType, object instance) {
                return new NullableEnumTypeDescriptor(objectType);
            }
        }
    }
}
