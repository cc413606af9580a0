/*
 * Adds an expression glyph beside properties in the designer's property grid and opens the
 * expression editor when that glyph is double-clicked. The constructor registers OnGetUIValueItem
 * with the property value UI service, and Dispose unregisters it. TryGetExpression resolves the
 * root component and dotted property path from the grid item chain. It then reads the BeforePrint
 * expression on a control or the matching binding on a parameter. A multi-selection yields a
 * common expression only when every item agrees.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Design;
using System.Collections.Generic;
namespace DevExpress.XtraReports.Design.Editors {
	using System.ComponentModel.Design;
	using System.Linq;
	using System.Security.Permissions;
	using System.Windows.Forms;
	using DevExpress.XtraCharts.Design;
	using DevExpress.XtraPrinting.Native;
	using DevExpress.XtraReports.Design.Expressions;
	using DevExpress.XtraReports.Expressions;
	using DevExpress.XtraReports.Expressions.Native;
	using DevExpress.XtraReports.Expressions.Native.Design;
	using DevExpress.XtraReports.Parameters;
	using DevExpress.XtraReports.Parameters.Native;
	using DevExpress.XtraReports.UI;
	using DevExpress.XtraReports.UserDesigner;
	using DevExpress.XtraReports.UserDesigner.Native;
	class ExpressionGlyphHandler : IDisposable {
		/// <summary>
		/// Control expressions are looked up only for bindings on this event; parameter bindings
		/// ignore it.
		/// </summary>
		const string eventName = "BeforePrint";
		IPropertyValueUIService propertyValueUIService;
		/// <summary>
		/// Scratch buffer for GetRootInstanceAndPropertyPath, cleared on each call and reused by
		/// every lookup on this handler.
		/// </summary>
		List<string> tmpList = new List<string>();
		public ExpressionGlyphHandler(IPropertyValueUIService propertyValueUIService) {
			this.propertyValueUIService = propertyValueUIService;
			if(propertyValueUIService != null)
				propertyValueUIService.AddPropertyValueUIHandler(OnGetUIValueItem);
		}
#region IDisposable Members
		/// <summary>
		/// Removing the same instance method works because delegates compare equal when target and
		/// method match.
		/// </summary>
		public void Dispose() {
			if(propertyValueUIService != null)
				propertyValueUIService.RemovePropertyValueUIHandler(OnGetUIValueItem);
		}
#endregion
		void OnGetUIValueItem(ITypeDescriptorContext context, PropertyDescriptor descriptor, ArrayList valueUIItemList) {
			// Expression property descriptors themselves are skipped, and nothing is added unless
			// the data binding mode includes expressions.
			if(descriptor is ReflectExpressionPropertyDescriptor || descriptor is ParameterExpressionPropertyDescriptor || !IsExpressionMode(context))
				return;
			object instance;
			string expression, propertyPath;
			if(TryGetExpression(context, out instance, out propertyPath, out expression)) {
				// A null or empty expression gives the plain glyph; a non-empty one gives the
				// highlighted glyph.
				bool hasExpression = !string.IsNullOrEmpty(expression);
				valueUIItemList.Add(new ExpressionBindingGlyph(descriptor.DisplayName, hasExpression,
						new PropertyValueUIItemInvokeHandler(OnPropertyValueUIItemInvoked)));
			}
		}
		/// <summary>
		/// Comparing with true makes a missing service count as not in expression mode.
		/// </summary>
		bool IsExpressionMode(IServiceProvider serviceProvider) =>
			serviceProvider.GetService<IDataBindingService>()?.Mode.HasExpressions() == true;
		void OnPropertyValueUIItemInvoked(ITypeDescriptorContext context, PropertyDescriptor descriptor, PropertyValueUIItem invokedItem) {
			try {
				object instance;
				string propertyPath, expression;
				if(TryGetExpression(context, out instance, out propertyPath, out expression)) {
					// For a parameter the path is rewritten to the one GetParameterData returns,
					// matching what GetExpression uses.
					if(instance is Parameter) {
						Tuple<Parameter, string> data = PropertyGridExpressionHelper.GetParameterData((Parameter)instance, propertyPath);
						propertyPath = data.Item2;
					}
					// The editor receives an empty first item and the resolved property path; the
					// context also serves as the service provider.
					Tuple<string, string> tuple = Tuple.Create(string.Empty, propertyPath);
					new ExpressionValueCollectionEditor().EditValue(context, context, tuple);
				}
			} catch {
			}
		}
		bool TryGetExpression(ITypeDescriptorContext context, out object instance, out string propertyPath, out string expression) {
			instance = context.Instance;
			propertyPath = context.PropertyDescriptor.Name;
			GetRootInstanceAndPropertyPath(context, ref instance, ref propertyPath);
			Array instanceArray = instance as Array;
			if(instanceArray == null) {
				// For a fake component the path is resolved against its parent control: the
				// pattern path checks support, and the full path is used for lookup and is handed
				// back for editing.
				var control = instance as FakeComponent;
				if(control != null) {
					var props = PropsProcessorBase.CreatePropsProcessor(control.Parent);
					var pathInfo = props.FindControlElementFullPropertyPath(control.Object, (XRControl)control.Parent, propertyPath);
					if(pathInfo == null) {
						propertyPath = null;
						expression = null;
						return false;
					}
					propertyPath = pathInfo.Path;
					return TryGetSingleExpression(control.Parent, pathInfo.Pattern, pathInfo.Path, out expression);
				} else
					return TryGetSingleExpression(instance, propertyPath, propertyPath, out expression);
			}  else {
				// Every selected item must support the expression, or the whole selection gets no
				// glyph. Example: expressions a, a give a; a, b, a give null, because once two
				// differ the result stays null.
				bool first = true;
				string commonExpression = null;
				foreach(var item in instanceArray) {  
					string singleExpression;
					if(!TryGetSingleExpression(item, propertyPath, propertyPath, out singleExpression)) { expression = null; return false; }
					if(first) {
						commonExpression = singleExpression;
						first = false;
					}
					else {
						commonExpression = singleExpression == commonExpression ? commonExpression : null;
					}
				}
				expression = commonExpression;
				return true;
			}
		}
		static bool TryGetSingleExpression(object instance, string patternPath, string resolvedPath, out string expression) {
			if(!ExpressionHelper.SupportExpression(DataBindingMode.Expressions, instance)) { expression = null; return false; }
			ExpressionBindingDescription bindable = PropertyGridExpressionHelper.GetExpressionBindingDescription(instance as IComponent, ref patternPath);
			// An XRControl that has bindable properties is refused when the possibly updated
			// pattern path has no dot, that is, a top-level property.
			if(bindable == null || (bindable.BindableProperties.Length > 0 && instance is XRControl && patternPath.IndexOf('.') < 0)) {
				expression = null;
				return false;
			}
			expression = GetExpression(resolvedPath, instance);
			return true;
		}
		static string GetExpression(string propertyName, object instance) {
			XRControl control = instance as XRControl;
			if(control != null) {
				// The first binding matching both the property name and the BeforePrint event
				// wins; null when none exists.
				BasicExpressionBinding expressionBinding = control.ExpressionBindings.FirstOrDefault(eb => eb.PropertyName == propertyName && eb.EventName == eventName);
				return expressionBinding == null ? null : expressionBinding.Expression;
			}
			Parameter p = instance as Parameter;
			if(p != null) {
				var parameterData = PropertyGridExpressionHelper.GetParameterData(p, propertyName);
				var expressionBinding = parameterData.Item1.ExpressionBindings.FirstOrDefault(eb => eb.PropertyName == parameterData.Item2);
				return expressionBinding == null ? null : expressionBinding.Expression;
			}
			return null;
		}
		static void ReplaceExpression(IComponent instance, string eventName, string propertyPath, string expression) {
			XRControl control = instance as XRControl;
			if(control != null) {
				control.ExpressionBindings.RemoveExpression(eventName, propertyPath);
				if(!string.IsNullOrEmpty(expression))
					control.ExpressionBindings.AddExpression(eventName, propertyPath, expression);
			}
			Parameter p = instance as Parameter;
			if(p != null) {
				p.ExpressionBindings.RemoveExpression(propertyPath);
				if(!string.IsNullOrEmpty(expression))
					p.ExpressionBindings.Add(new BasicExpressionBinding(propertyPath, expression));
			}
		}
		/// <summary>
		/// Walks up from the selected grid item through property items, skips one category, and
		/// stops at the root. Example: selecting Size under Font under a category yields path
		/// Font.Size and the root item's value as instance. If no root is reached, instance and
		/// path stay as passed in.
		/// </summary>
		void GetRootInstanceAndPropertyPath(ITypeDescriptorContext context, ref object instance, ref string propertyPath) {
			GridItem gridItem = context as GridItem;
			if(gridItem == null)
				return;
			tmpList.Clear();
			while(gridItem != null && gridItem.GridItemType == GridItemType.Property) {
				tmpList.Add(gridItem.PropertyDescriptor.Name);
				gridItem = gridItem.Parent;
			}
			if(gridItem != null && gridItem.GridItemType == GridItemType.Category)
				gridItem = gridItem.Parent;
			if(gridItem != null && gridItem.GridItemType == GridItemType.Root) {
				tmpList.Reverse();
				propertyPath = string.Join(".", tmpList);
				instance = gridItem.Value;
			}
		}
	}
}
