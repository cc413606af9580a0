/*
 * Reads a report's designer code file and maps the left-hand text of each assignment expression to
 * its right-hand text, then looks up values stored under three-part dotted keys. The static entry
 * point gets the designer code path and script language for a repx file from FileGeneratorHelper.
 * It parses the file with a syntax factory for that language. GetRootPropertyExpressionValue then
 * searches the resulting map for a key whose second and third parts match a component name and a
 * property name.
 */
using DevExpress.XtraReports.Design.CodeAnalysis;
using DevExpress.XtraReports.ScriptGenerator;
using EnvDTE;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace DevExpress.XtraReports.Design.NetCore.Helpers {
	class CRDesignFileHelper {
		static public IDictionary<string, string> GetVariablesDeclarations(Project project, string repxPath) {
			FileGeneratorHelper helper = new FileGeneratorHelper(project, repxPath);
			string filename = helper.DesignerCodePath;
			// A missing designer file yields null rather than an empty map, so callers can tell
			// "no file" from "no assignments".
			if(string.IsNullOrWhiteSpace(filename) || !System.IO.File.Exists(filename))
				return null;
			CRDesignFileHelper helper2 = new CRDesignFileHelper(helper.Language);
			return helper2.GetVariablesDeclarations(filename);
		}
		DevExpress.XtraReports.ScriptLanguage language;
		public CRDesignFileHelper(DevExpress.XtraReports.ScriptLanguage language) {
			this.language = language;
		}
		public IDictionary<string, string> GetVariablesDeclarations(string designerFileName) {
			Dictionary<string, string> values = new Dictionary<string, string>();
			string text = System.IO.File.ReadAllText(designerFileName);
			try {
				var factory = new SyntaxFactory(this.language, null);
				SyntaxTree tree = factory.ParseSyntaxTree(text, null, "", null, new CancellationToken());
				IEnumerable<object> descendantNodes = tree.GetRoot().DescendantNodes();
				var sourceType = AssignmentExpressionSyntax.GetSourceType(this.language);
				// The assignment node type differs per script language, so only nodes of the type
				// returned for this language are wrapped.
				foreach(var node in descendantNodes.Where(x => sourceType.IsInstanceOfType(x))) {
					var expression = new AssignmentExpressionSyntax(sourceType, node);
					string key = expression.Left.ToString();
					string value = expression.Right.ToString();
					// Only the first assignment to a given left-hand text is kept; later
					// reassignments of the same target are ignored.
					if(!values.ContainsKey(key))
						values.Add(key, value);
				}
			} catch(Exception) {
			}
			return values;
		}
		public string GetRootPropertyExpressionValue(string designerFileName, string componentName, string propertyName) {
			IDictionary<string, string> declarations = GetVariablesDeclarations(designerFileName);
			return GetRootPropertyExpressionValue(declarations, componentName, propertyName);
		}
		static public string GetRootPropertyExpressionValue(IDictionary<string, string> declarations, string componentName, string propertyName) {
			string targetValue = string.Empty;
			if(declarations == null || declarations.Count == 0 ||
				string.IsNullOrWhiteSpace(componentName) || string.IsNullOrWhiteSpace(propertyName))
				return targetValue;
			// Keys are split on dots and must have exactly three parts. For example,
			// "this.xrLabel1.Text" gives ["this","xrLabel1","Text"] and matches component
			// "xrLabel1" with property "Text", while "xrLabel1.Text" is skipped. If several keys
			// match, the last one in enumeration order wins.
			var lastMatch = declarations.LastOrDefault((x) => {
				string key = x.Key;
				if(string.IsNullOrWhiteSpace(key))
					return false;
				string[] parts = key.Split('.');
				if(parts == null || parts.Count() != 3) return false;
				return parts[1] == componentName && parts[2] == propertyName;
			});
			// With no match, LastOrDefault returns a default pair whose Key is null, so an empty
			// string comes back.
			if(string.IsNullOrEmpty(lastMatch.Key)) return targetValue;
			var value = lastMatch.Value;
			if(string.IsNullOrWhiteSpace(value)) return targetValue;
			return value;
		}
	}
}
