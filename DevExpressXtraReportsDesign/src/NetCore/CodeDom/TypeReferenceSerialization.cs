/*
 * Supplies wrapper CodeDom serializers so that designer code assigning `Type` values can be read
 * and written as `typeof` expressions. CRSerializationProvider picks a wrapper from the object
 * type and the requested serializer kind. It returns an existing wrapper as is, so the same
 * serializer is not wrapped twice, and returns null when it has nothing to offer. For
 * `Type`-valued members, TypeOfAssignCodeDomSerializer writes `typeof(global::...)` on the right
 * side. On reading, CRTypeReferenceCodeDomSerializer and CRXPObjectSourceCodeDomSerializer take
 * the type-name statements out of the collection, let the wrapped serializer build the object, and
 * then resolve the names and apply them to that object.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Collections.Generic;
using System.Linq;

using DevExpress.DataAccess;
using DevExpress.DataAccess.EntityFramework;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Utils;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.Design.NetCore.Services;
using DevExpress.XtraReports.Parameters;
using DevExpress.Xpo;
using DevExpress.Xpo.Metadata;

namespace DevExpress.XtraReports.Design.NetCore.CodeDom {
    class CRSerializationProvider : IDesignerSerializationProvider {
        /// <summary>
        /// Matched with IsAssignableFrom, so subclasses of these types get the same type-reference
        /// handling.
        /// </summary>
        static readonly Type[] typeReferenceTypes = new[] { typeof(EFConnectionParameters), typeof(ObjectDataSource), typeof(Parameter), typeof(DataSourceParameterBase) };
    
        public object GetSerializer(IDesignerSerializationManager manager, object currentSerializer, Type objectType, Type serializerType) {
            if(currentSerializer == null || objectType == null)
                return null;
            // Member serializers are requested for property descriptors; this branch wraps only
            // the member serializer used for reflected properties, matched by full type name.
            if(objectType.FullName == "System.ComponentModel.ReflectPropertyDescriptor" && serializerType == typeof(MemberCodeDomSerializer)) {
                return currentSerializer is TypeOfAssignCodeDomSerializer ? currentSerializer : new TypeOfAssignCodeDomSerializer(currentSerializer as MemberCodeDomSerializer);
            }
            // Apart from the member case, only CodeDom serializers are wrapped; other serializer
            // kinds get no provider answer.
            if(!typeof(CodeDomSerializer).IsAssignableFrom(serializerType))
                return null;
            var baseSerializer = (CodeDomSerializer)currentSerializer;
            if(typeReferenceTypes.Any(t => t.IsAssignableFrom(objectType))) {
                return currentSerializer is CRTypeReferenceCodeDomSerializer ? currentSerializer : new CRTypeReferenceCodeDomSerializer(baseSerializer, objectType);
            }
            if(typeof(XPObjectSource).IsAssignableFrom(objectType)) {
                return currentSerializer is CRXPObjectSourceCodeDomSerializer ? currentSerializer : new CRXPObjectSourceCodeDomSerializer(baseSerializer);
            }
            return null;
        }
    }

    class CRXPObjectSourceCodeDomSerializer : CodeDomSerializer {
        readonly CodeDomSerializer baseSerializer;

        public CRXPObjectSourceCodeDomSerializer(CodeDomSerializer baseSerializer) {
            this.baseSerializer = baseSerializer;

        }
        /// <summary>
        /// Order matters: the EntityTypeString value is read and its statement removed before base
        /// deserialization, so the wrapped serializer never applies it, and the entity type is set
        /// afterwards from the resolved type.
        /// </summary>
        public override object Deserialize(IDesignerSerializationManager manager, object codeObject) {
            var codeStatements = (CodeStatementCollection)codeObject;
            var resolutionService = manager.GetService<ITypeResolutionService>();
            var entityTypeAssignment = FindEntityTypeAssignment(codeStatements);
            if(entityTypeAssignment != null && resolutionService != null) {
                // Evaluates the right side of the assignment; any result that is not a string
                // becomes null.
                string serializedTypeName = DeserializeExpression(manager, null, entityTypeAssignment.Right) as string;
                codeStatements.Remove(entityTypeAssignment);
                var deserializedObject = baseSerializer.Deserialize(manager, codeObject);
                PatchXPObjectSource(deserializedObject, serializedTypeName, resolutionService);
                return deserializedObject;
            }
            return baseSerializer.Deserialize(manager, codeObject);
        }

        /// <summary>
        /// Properties are copied to an array before EntityType is replaced and added back
        /// afterwards, so the deserialized property list is still on the source after the entity
        /// type changes.
        /// </summary>
        void PatchXPObjectSource(object deserializedObject, string serializedTypeName, ITypeResolutionService resolutionService) {
            var source = deserializedObject as XPObjectSource;
            var properties = source.Properties.Cast<XPObjectSourceProperty>().ToArray();
            var type = resolutionService.GetType(serializedTypeName);
            source.EntityType = new CRXPObjectClassInfo(type);
            source.Properties.AddRange(properties);
        }

        CodeAssignStatement FindEntityTypeAssignment(CodeStatementCollection codeStatements) {
            // SingleOrDefault yields null when no EntityTypeString assignment exists and throws
            // when there is more than one.
            return codeStatements.OfType<CodeAssignStatement>().SingleOrDefault(x => (x.Left as CodePropertyReferenceExpression)?.PropertyName == "EntityTypeString");
        }
    }

    class CRTypeReferenceCodeDomSerializer : CodeDomSerializer {
        readonly CodeDomSerializer baseSerializer;
        readonly Type objectType;

        public CRTypeReferenceCodeDomSerializer(CodeDomSerializer baseSerializer, Type objectType) {
            this.baseSerializer = baseSerializer;
            this.objectType = objectType;
        }

        /// <summary>
        /// Type-reference handling runs only with a CRTypeResolutionService; any other resolution
        /// service, or none, falls back to plain base deserialization.
        /// </summary>
        public override object Deserialize(IDesignerSerializationManager manager, object codeObject) {
            var resolutionService = manager.GetService<ITypeResolutionService>() as CRTypeResolutionService;
            if(resolutionService == null)
                return baseSerializer.Deserialize(manager, codeObject);
            var statements = (CodeStatementCollection)codeObject;
            var infos = CollectTypeReferenceStatements(manager.Context, statements);
            // The collected statements are removed before the base serializer runs, so it never
            // evaluates those typeof expressions itself.
            infos.ForEach(info => statements.Remove(info.Statement));
            var instance = baseSerializer.Deserialize(manager, codeObject);
            infos.ForEach(info => {
                var type = resolutionService?.GetType(info.TypeName);
                // The resolved type is set through the property descriptor after construction; a
                // name the service cannot resolve sets null.
                info.Property.SetValue(instance, type);
            });
            return instance;
        }

        /// <summary>
        /// Collects each assignment of the form `obj.Prop = typeof(T)`. The descriptor is looked up
        /// by name on objectType and is null if no such property exists. TypeName is the
        /// reference's BaseType, so `typeof(global::A.B)` yields "A.B".
        /// </summary>
        List<TypeReferenceAssignmentInfo> CollectTypeReferenceStatements(ContextStack context, CodeStatementCollection statements) {
            var properties = TypeDescriptor.GetProperties(objectType);
            var infos = new List<TypeReferenceAssignmentInfo>();
            foreach(var statement in statements.OfType<CodeAssignStatement>()) {
                var left = statement.Left as CodePropertyReferenceExpression;
                var right = statement.Right as CodeTypeOfExpression;
                if(left != null && right != null) {
                    infos.Add(new TypeReferenceAssignmentInfo {
                        Statement = statement,
                        Property = properties[left.PropertyName],
                        TypeName = right.Type.BaseType
                    });
                }
            }
            return infos;
        }

        /// <summary>
        /// Serialization passes straight through; typeof output comes from the member-level wrapper
        /// instead.
        /// </summary>
        public override object Serialize(IDesignerSerializationManager manager, object value) {
            return baseSerializer.Serialize(manager, value);
        }

        class TypeReferenceAssignmentInfo {
            public CodeAssignStatement Statement { get; set; }
            public PropertyDescriptor Property { get; set; }
            public string TypeName { get; set; }
        }
    }

    class TypeOfAssignCodeDomSerializer : MemberCodeDomSerializer {
        readonly MemberCodeDomSerializer inner;

        public TypeOfAssignCodeDomSerializer(MemberCodeDomSerializer inner) {
            this.inner = inner;
        }

        /// <summary>
        /// If the property currently holds a Type, the inner serializer writes into a scratch
        /// collection and only its first statement is kept. When that statement is an assignment,
        /// its right side becomes typeof of the type's full name, so a value of `A.B` is written as
        /// `x.Prop = typeof(global::A.B)`. Otherwise the inner serializer writes directly.
        /// </summary>
        public override void Serialize(IDesignerSerializationManager manager, object value, MemberDescriptor descriptor, CodeStatementCollection statements) {
            var valueType = (descriptor as PropertyDescriptor)?.GetValue(value) as Type;
            if(valueType != null) {
                var innerStatements = new CodeStatementCollection();
                inner.Serialize(manager, value, descriptor, innerStatements);
                var assignStatement = innerStatements[0] as CodeAssignStatement;
                if(assignStatement != null) {
                    var rightExpr = new CodeTypeOfExpression(valueType.FullName);
                    // GlobalReference emits a `global::` prefix, so the name resolves the same way
                    // whatever namespaces and usings surround the generated code.
                    rightExpr.Type.Options |= CodeTypeReferenceOptions.GlobalReference;
                    assignStatement.Right = rightExpr;
                    statements.Add(assignStatement);
                    return;
                }
            }
            inner.Serialize(manager, value, descriptor, statements);
        }

        public override bool ShouldSerialize(IDesignerSerializationManager manager, object value, MemberDescriptor descriptor) {
            return inner.ShouldSerialize(manager, value, descriptor);
        }
    }
}
