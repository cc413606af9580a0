/*
 * Creates report designer components from toolbox items, resolving custom control types through
 * CRTypeResolutionService. An item with an assembly name and no DXCustomControlType property is
 * created by ToolboxItem itself. Any other item gets its type from GetControlType, is created
 * through the designer host, and is initialized by its designer with an empty default-values
 * table.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using DevExpress.XtraReports.Design.Toolbox;
using DevExpress.XtraReports.UserDesigner.Native;

namespace DevExpress.XtraReports.Design.NetCore.Services {
	class CRToolboxItemService : IToolboxItemService {
		ITypeResolutionService resolutionService;
		public CRToolboxItemService(ITypeResolutionService resolutionService) {
			this.resolutionService = resolutionService;
		}
		public virtual IComponent[] CreateComponents(ToolboxItem item, IDesignerHost host) {
			if(item.AssemblyName != null && item.Properties["DXCustomControlType"] == null)
				return item.CreateComponents(host);
			Type itemType = GetControlType(item);
			if(itemType == null)
				return null;
			IComponent component = host.CreateComponent(itemType);
			if(component != null) {
				IComponentInitializer initializer = host.GetDesigner(component) as IComponentInitializer;
				if(initializer != null) {
					initializer.InitializeNewComponent(new Hashtable());
				}
			}
			// If the host returns no component, the result is a one-element array holding null.
			return new IComponent[] { component };
		}
		public Type GetComponentType(ToolboxItem item) {
			return GetControlType(item);
		}
		Type GetControlType(ToolboxItem item) {
			string customTypeName = item.Properties["DXCustomControlType"]?.ToString();
			// The custom type name is resolved only when the service is a CRTypeResolutionService;
			// otherwise the type comes from XRToolboxService.
			if(!string.IsNullOrEmpty(customTypeName) && resolutionService != null && resolutionService is CRTypeResolutionService) {
				return resolutionService.GetType(customTypeName);
			}
			return XRToolboxService.GetComponentType(item);
		}
	}
}
