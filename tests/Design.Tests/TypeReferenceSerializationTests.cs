using System;
using System.CodeDom;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.XtraReports.Design.NetCore.CodeDom;
using DevExpress.XtraReports.Design.NetCore.Services;
using Xunit;

namespace Design.Tests {
    public class TypeReferenceSerializationTests {
        class AssignMemberSerializer : MemberCodeDomSerializer {
            public override void Serialize(IDesignerSerializationManager manager, object value, MemberDescriptor descriptor, CodeStatementCollection statements) {
                statements.Add(new CodeAssignStatement(new CodePropertyReferenceExpression(new CodeThisReferenceExpression(), descriptor.Name), new CodePrimitiveExpression(null)));
            }
            public override bool ShouldSerialize(IDesignerSerializationManager manager, object value, MemberDescriptor descriptor) { return true; }
        }
        class CreatingSerializer : CodeDomSerializer {
            public override object Deserialize(IDesignerSerializationManager manager, object codeObject) { return new ObjectDataSource(); }
        }
        [Fact]
        public void TypeValuedPropertiesAreWrittenAsGlobalTypeOf() {
            var dataSource = new ObjectDataSource { DataSource = typeof(Version) };
            var property = TypeDescriptor.GetProperties(dataSource)[nameof(ObjectDataSource.DataSource)];
            var serializer = (MemberCodeDomSerializer)new CRSerializationProvider().GetSerializer(null, new AssignMemberSerializer(), property.GetType(), typeof(MemberCodeDomSerializer));
            var statements = new CodeStatementCollection();

            serializer.Serialize(null, dataSource, property, statements);

            var typeOf = Assert.IsType<CodeTypeOfExpression>(((CodeAssignStatement)statements[0]).Right);
            Assert.Equal("System.Version", typeOf.Type.BaseType);
            Assert.True((typeOf.Type.Options & CodeTypeReferenceOptions.GlobalReference) != 0);
        }
        [Fact]
        public void TypeOfAssignmentsAreResolvedThroughTheDesignerTypeResolution() {
            var services = new ServiceContainer();
            services.AddService(typeof(ITypeResolutionService), new CRTypeResolutionService(services, null));
            var manager = new DesignerSerializationManager(services);
            var statements = new CodeStatementCollection {
                new CodeAssignStatement(new CodePropertyReferenceExpression(new CodeThisReferenceExpression(), nameof(ObjectDataSource.DataSource)), new CodeTypeOfExpression("System.String"))
            };
            var serializer = (CodeDomSerializer)new CRSerializationProvider().GetSerializer(manager, new CreatingSerializer(), typeof(ObjectDataSource), typeof(CodeDomSerializer));

            ObjectDataSource result;
            using(manager.CreateSession())
                result = (ObjectDataSource)serializer.Deserialize(manager, statements);

            Assert.Equal(typeof(string), result.DataSource);
            Assert.Empty(statements);
        }
    }
}
