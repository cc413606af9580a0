/*
 * Builds a CodeDOM report class whose generated InitializeComponent method declares a
 * reportInitializer, created from the report instance and a resource name, and then sets each
 * designer component into a same-named field of this by fetching it from that initializer by name.
 * The constructor sorts the container's components by kind into six name/component lists.
 * AfterGenerateCodeTree then emits one commented group of statements per non-empty list, in the
 * fixed order controls, parameters, data sources, calculated fields, formatting rules and styles.
 * Some fields get one extra statement: subreports a ReportSource instance, object data sources a
 * DataSource value or type, and XPO sources an entity type string.
 */
using DevExpress.DataAccess;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.PivotGrid.Design;
using DevExpress.XtraReports;
using DevExpress.XtraReports.Design.NetCore.Designers;
using DevExpress.XtraReports.Native;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;
using DevExpress.Xpo;
using DevExpress.XtraReports.Native.Data;
using DevExpress.XtraReports.UI.PivotGrid;
using System;
using System.CodeDom;
using System.ComponentModel;
using System.ComponentModel.Design;
namespace DevExpress.XtraReports.Design.NetCore {
	public class CRReportCodeGenerator : ReportCodeGeneratorBase {
		/// <summary>
		/// Name of the local variable declared first in the generated method; every Get* call built
		/// below references it, so it must match the declaration made in
		/// GenerateNewReportInitializerStatement.
		/// </summary>
		const string initializerName = "reportInitializer";
		readonly string className;
		readonly string namespaceName;
		/// <summary>
		/// Passed as the second ReportInitializer constructor argument in the generated code, after
		/// the report instance.
		/// </summary>
		readonly string resourceName;
		protected override string ClassName {
			get { return this.className; }
		}
		protected override string NamespaceName {
			get { return this.namespaceName; }
		}
		protected override Type BaseType {
			get { return typeof(XtraReport); }
		}
		/// <summary>
		/// Each list keeps the container's enumeration order, so assignments within a group come
		/// out in that same order.
		/// </summary>
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, IComponent>> components = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, IComponent>>();
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, Parameter>> parameters = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, Parameter>>();
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, IDataComponent>> dataSources = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, IDataComponent>>();
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, CalculatedField>> calculatedFields = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, CalculatedField>>();
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, FormattingRule>> formattingRules = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, FormattingRule>>();
		readonly System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, XRControlStyle>> styles = new System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, XRControlStyle>>();
		/// <summary>
		/// Every component except the XtraReport itself must be sited, because its Site.Name
		/// becomes both the variable name and the field name in the generated assignments.
		/// </summary>
		public CRReportCodeGenerator(System.ComponentModel.ComponentCollection components, string className, string namespaceName, string resourceName, ScriptLanguage language) {
			this.className = className;
			this.namespaceName = namespaceName;
			this.resourceName = resourceName;
			Language = language;
			foreach(IComponent component in components) {
				if(component is XtraReport)
					continue;
				string name = component.Site.Name;
				// AddVariable runs for every non-report component, even one that matches none of
				// the lists below; such a component gets no assignment statement.
				AddVariable(name, component);
				// The checks run as an else-if chain, so a component matching several kinds goes
				// only into the first matching list, tested in the order styles, formatting rules,
				// calculated fields, parameters, data sources, then controls and pivot fields.
				if(component is XRControlStyle)
					styles.Add(CreatePair(name, (XRControlStyle)component));
				else if(component is FormattingRule)
					formattingRules.Add(CreatePair(name, (FormattingRule)component));
				else if(component is CalculatedField)
					calculatedFields.Add(CreatePair(name, (CalculatedField)component));
				else if(component is Parameter)
					parameters.Add(CreatePair(name, (Parameter)component));
				else if(component is IDataComponent)
					dataSources.Add(CreatePair(name, (IDataComponent)component));
				else if(component is XRControl || component is XRPivotGridField)
					this.components.Add(CreatePair(name, component));
			}
		}
		static System.Collections.Generic.KeyValuePair<string, T> CreatePair<T>(string key, T value) {
			return new System.Collections.Generic.KeyValuePair<string, T>(key, value);
		}
		/// <summary>
		/// Marking the type partial lets it merge with another declaration of the same class.
		/// </summary>
		protected override void AfterGenerateCodeTree(CodeTypeDeclaration type) {
			type.IsPartial = true;
			var statements = new CodeStatementCollection();
			// The initializer declaration has to come first, since every statement added after it
			// calls a method on that local variable.
			statements.Add(GenerateNewReportInitializerStatement());
			// Controls take the statement-collection overload because a subreport can need a
			// second statement; the other groups each map an item to one expression.
			statements.AddRange(GenerateCodeStatements("Controls", components, GenerateComponentCodeAssignments));
			statements.AddRange(GenerateCodeStatements("Parameters", parameters, (Parameter x) => GenerateParameterAssignment(x)));
			statements.AddRange(GenerateCodeStatements("Data Sources", dataSources, GenerateDataSourceAssignments));
			statements.AddRange(GenerateCodeStatements("Calculated Fields", calculatedFields, (CalculatedField x) => GenerateCalculatedFieldAssignment(x.Name)));
			statements.AddRange(GenerateCodeStatements("Formatting Rules", formattingRules, (FormattingRule x) => GenerateFormattingRuleAssignment(x.Name)));
			statements.AddRange(GenerateCodeStatements("Styles", styles, (XRControlStyle x) => GenerateStyleAssignment(x.Name)));
			var constructorMethod = new CodeMemberMethod() { Name = "InitializeComponent" };
			constructorMethod.Statements.AddRange(statements);
			// Insert(0) places the generated method ahead of all other members already in the
			// type.
			type.Members.Insert(0, constructorMethod);
		}
		/// <summary>
		/// For an empty list nothing is returned, so no header shows up for that group. Otherwise a
		/// blank snippet line and a comment with the group name come first; for example, two
		/// parameters p1 and p2 give a blank line, a Parameters comment and two assignments.
		/// </summary>
		static CodeStatementCollection GenerateCodeStatements<T>(string regionName, System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, T>> list, Func<string, T, CodeStatementCollection> expressionFunc) {
			CodeStatementCollection result = new CodeStatementCollection();
			if(list.Count == 0)
				return result;
			result.Add(new CodeSnippetStatement());
			result.Add(new CodeCommentStatement(regionName));
			foreach(System.Collections.Generic.KeyValuePair<string, T> item in list) {
				result.AddRange(expressionFunc(item.Key, item.Value));
			}
			return result;
		}
		/// <summary>
		/// Adapts a one-expression generator to the collection form by wrapping its result in a
		/// this.name assignment; when the generator returns null, no statement is added for that
		/// item.
		/// </summary>
		static CodeStatementCollection GenerateCodeStatements<T>(string regionName, System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, T>> list, Func<T, CodeExpression> expressionFunc) {
			return GenerateCodeStatements(regionName, list, (name, item) => {
				var statements = new CodeStatementCollection();
				var expression = expressionFunc(item);
				if(expression != null)
					statements.Add(GenerateFieldAssignment(name, expression));
				return statements;
			});
		}
		/// <summary>
		/// The constructor adds only XRControl and XRPivotGridField instances to this list, so one
		/// of the two branches below applies to each item.
		/// </summary>
		CodeStatementCollection GenerateComponentCodeAssignments(string name, IComponent component) {
			var control = component as XRControl;
			if(control != null)
				return GenerateControlAssignmentCodeStatement(name, control);
			var result = new CodeStatementCollection();
			var field = component as XRPivotGridField;
			if(field != null)
				result.Add(GenerateFieldAssignment(name, GeneratePivotGridFieldAssignment(field)));
			return result;
		}
		/// <summary>
		/// Emits the field assignment first, then, for a subreport, the ReportSource assignment,
		/// which depends on that field already holding the fetched control.
		/// </summary>
		static CodeStatementCollection GenerateControlAssignmentCodeStatement(string name, XRControl control) {
			CodeStatementCollection result = new CodeStatementCollection();
			result.Add(GenerateFieldAssignment(name, GenerateControlAssignment(control)));
			var subreport = control as XRSubreport;
			if(subreport != null) {
				CodeStatement subreportAssignment = GenerateSubreportAssignment(name, subreport);
				if(subreportAssignment != null)
					result.Add(subreportAssignment);
			}
			return result;
		}
		static CodeStatement GenerateSubreportAssignment(string name, XRSubreport subreport) {
			// Assumes the subreport's site container is an IDesignerHost; the hard cast throws an
			// InvalidCastException if it is not.
			IDesignerHost host = (IDesignerHost)subreport.Site.Container;
			var designer = host.GetDesigner(subreport) as CRSubreportDesigner;
			if(designer != null) {
				string reportSourceTypeName = designer.ReportSourceTypeName;
				// When there is no CRSubreportDesigner or its type name is null or empty, null
				// comes back and the caller adds no statement.
				if(!string.IsNullOrEmpty(reportSourceTypeName)) {
					return GenerateSubreportReportSourceAssignment(name, reportSourceTypeName);
				}
			}
			return null;
		}
		static CodeStatement GenerateXPObjectSourceAssignment(string name, XPObjectSource component) {
			// Each null-conditional step yields null when a link is missing, which the empty check
			// then turns into no statement. The assembly-qualified name is emitted as a string
			// literal, not as a type reference.
			var typeString = component?.EntityType?.ClassType?.AssemblyQualifiedName;
			if (!string.IsNullOrEmpty(typeString)) {
				return GenerateXPObjectSourceTypeAssignment(name, typeString);
			}
			return null;
		}
		static CodeStatement GenerateObjectDataSourceAssignment(string name, ObjectDataSource component) {
			var resolvedType = component.ResolveType();
			var typeString = resolvedType?.FullName;
			// A serialized DataSource value takes precedence over the resolved type: when both
			// exist, only the string value is emitted, and the typeof form is used only when
			// serialization yields nothing.
			var dataSourceValue = GetDataSourceValue(component);
			if (!string.IsNullOrWhiteSpace(dataSourceValue)) {
				return GenerateObjectDataSourceValueAssignment(name, dataSourceValue);
			}
			if (!string.IsNullOrEmpty(typeString)) {
				return GenerateObjectDataSourceTypeAssignment(name, typeString);
			}
			return null;
		}
		static string GetDataSourceValue(ObjectDataSource objectDataSource) {
			var extensionsProvider = ((IServiceProvider)objectDataSource)?.GetService(typeof(IExtensionsProvider)) as IExtensionsProvider;
			// A DataSource that is itself a Type is not serialized, so null is returned and the
			// caller falls back to the type name; null is also returned when SerializeObject
			// reports failure.
			if (!(objectDataSource?.DataSource is Type) && SerializationService.SerializeObject(objectDataSource.DataSource, out var dataSourceValue, extensionsProvider)) {
				return dataSourceValue;
			}
			return null;
		}
		/// <summary>
		/// Builds this.fieldName = value, the shape shared by every component assignment in the
		/// generated method.
		/// </summary>
		static CodeAssignStatement GenerateFieldAssignment(string fieldName, CodeExpression valueExpression) {
			return new CodeAssignStatement(new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), fieldName), valueExpression);
		}
		static CodeExpression GeneratePivotGridFieldAssignment(XRPivotGridField field) {
			// Reaches the owning pivot grid through the field's data container; the casts require
			// its Data to be an XRPivotGridData, else an InvalidCastException is thrown.
			IPivotGridDataContainerCore dataContainer = (IPivotGridDataContainerCore)field;
			XRPivotGridData data = (XRPivotGridData)dataContainer.Data;
			XRPivotGrid pivotGrid = data.XRPivotGrid;
			// The field is looked up by the pair of grid name and field name, so both names must
			// be set when the code is generated.
			return new CodeMethodInvokeExpression(new CodeVariableReferenceExpression(initializerName), "GetPivotGridField",
				new CodeExpression[] { new CodePrimitiveExpression(pivotGrid.Name), new CodePrimitiveExpression(field.Name) }
			);
		}
		static CodeExpression GenerateControlAssignment(XRControl control) {
			return new CodeMethodInvokeExpression(
				new CodeMethodReferenceExpression(new CodeVariableReferenceExpression(initializerName), "GetControl", new CodeTypeReference(control.GetType())),
				new CodeExpression[] { new CodePrimitiveExpression(control.Name) }
			);
		}
		static CodeStatement GenerateSubreportReportSourceAssignment(string name, string reportSourceTypeName) {
			return new CodeAssignStatement(
				new CodePropertyReferenceExpression(new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), name), "ReportSource"),
				new CodeObjectCreateExpression(reportSourceTypeName));
		}
		static CodeStatement GenerateObjectDataSourceTypeAssignment(string name, string dataSourceTypeName) {
			return new CodeAssignStatement(
				new CodePropertyReferenceExpression(new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), name), "DataSource"),
				new CodeTypeOfExpression(dataSourceTypeName));
		}
		static CodeStatement GenerateObjectDataSourceValueAssignment(string name, string dataSourceValue) {
			return new CodeAssignStatement(
				new CodePropertyReferenceExpression(new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), name), "DataSource"),
				new CodePrimitiveExpression(dataSourceValue));
		}
		static CodeStatement GenerateXPObjectSourceTypeAssignment(string name, string dataSourceTypeName) {
			return new CodeAssignStatement(
				new CodePropertyReferenceExpression(new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), name), "EntityTypeString"),
				new CodePrimitiveExpression(dataSourceTypeName));
		}
		/// <summary>
		/// A parameter whose runtime type is a subclass of Parameter gets its GetParameter result
		/// cast to that type; for a plain Parameter no cast is emitted.
		/// </summary>
		static CodeExpression GenerateParameterAssignment(Parameter parameter) {
			var methodExpression = new CodeMethodInvokeExpression(new CodeVariableReferenceExpression(initializerName), "GetParameter", new CodePrimitiveExpression(parameter.Name));
			if(parameter.GetType() != typeof(Parameter)) {
				return new CodeCastExpression(parameter.GetType(), methodExpression);
			}
			return methodExpression;
		}
		/// <summary>
		/// The GetDataSource field assignment always comes first, and at most one type-specific
		/// statement may follow it for ObjectDataSource or XPObjectSource.
		/// </summary>
		CodeStatementCollection GenerateDataSourceAssignments(string name, IDataComponent component) {
			var statements = new CodeStatementCollection();
			statements.Add(GenerateFieldAssignment(name, GenerateDataSourceAssignment(component)));
			var objectDataSource = component as ObjectDataSource;
			if(objectDataSource != null) {
				CodeStatement objectDataSourceAssignment = GenerateObjectDataSourceAssignment(name, objectDataSource);
				if(objectDataSourceAssignment != null)
					statements.Add(objectDataSourceAssignment);
			}
			var xpObjectSource = component as XPObjectSource;
			if(xpObjectSource != null) {
				CodeStatement xpObjectSourceAssignment = GenerateXPObjectSourceAssignment(name, xpObjectSource);
				if(xpObjectSourceAssignment != null)
					statements.Add(xpObjectSourceAssignment);
			}
			return statements;
		}
		static CodeExpression GenerateDataSourceAssignment(IDataComponent value) {
			return new CodeMethodInvokeExpression(
				new CodeMethodReferenceExpression(new CodeVariableReferenceExpression(initializerName), "GetDataSource", new CodeTypeReference(value.GetType())),
				new CodePrimitiveExpression(value.Name)
			);
		}
		/// <summary>
		/// Uses the component's Name property, not its site name, as the lookup key; the result is
		/// still assigned to the field named after the site.
		/// </summary>
		static CodeExpression GenerateCalculatedFieldAssignment(string calculatedField) {
			return new CodeMethodInvokeExpression(
				new CodeVariableReferenceExpression(initializerName), "GetCalculatedField",
				new CodePrimitiveExpression(calculatedField)
			);
		}
		static CodeExpression GenerateFormattingRuleAssignment(string formattingRule) {
			return new CodeMethodInvokeExpression(
				new CodeVariableReferenceExpression(initializerName), "GetFormattingRule",
				new CodePrimitiveExpression(formattingRule)
			);
		}
		static CodeExpression GenerateStyleAssignment(string styleName) {
			return new CodeMethodInvokeExpression(
				new CodeVariableReferenceExpression(initializerName), "GetStyle",
				new CodePrimitiveExpression(styleName)
			);
		}
		/// <summary>
		/// Builds the statement that declares the reportInitializer local and creates it from this
		/// and the resource name; AfterGenerateCodeTree adds it first, ahead of any statement that
		/// references that local.
		/// </summary>
		CodeStatement GenerateNewReportInitializerStatement() {
			return
				new CodeVariableDeclarationStatement(typeof(global::DevExpress.XtraReports.ReportInitializer), initializerName,
					new CodeObjectCreateExpression(typeof(global::DevExpress.XtraReports.ReportInitializer),
						new CodeThisReferenceExpression(), new CodePrimitiveExpression(resourceName)
					)
				);
		}
	}
}
