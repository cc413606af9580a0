/*
 * Provides a formatting toolbar item that registers a CommandBarFontService in the designer host
 * as FontServiceBase and removes it again on Dispose. Showing activates the service, and hiding
 * deactivates it.
 */
using System;
using System.ComponentModel.Design;
using DevExpress.Data.Utils;
using DevExpress.XtraReports.Design.Commands;

namespace DevExpress.XtraReports.Design {
    public class ReportFormattingBar : DevExpress.Data.Utils.IToolItem {
		private CommandBarFontService commandBarFontService;
		private IDesignerHost designerHost;

		public Guid Kind { get { return ReportToolItemKindHelper.FormattingBar; } }

		/// <summary>
		/// Needs the provider to return an IDesignerHost, because the service is registered on it
		/// right away.
		/// </summary>
		public ReportFormattingBar(IServiceProvider serviceProvider) {
			this.commandBarFontService = new CommandBarFontService(serviceProvider);
			this.designerHost = serviceProvider.GetService<IDesignerHost>();
			designerHost.AddService(typeof(FontServiceBase), commandBarFontService);
        }

        #region IToolItem Members
        public void InitTool() {
        }
        public void UpdateView() {
        }
        /// <summary>
        /// Deactivates the font service without removing it from the host.
        /// </summary>
        public void Hide() {
            commandBarFontService.Deactivate();
        }
        public void Close() {
			commandBarFontService.Close();
        }
        /// <summary>
        /// Behaves exactly like ShowActivate, because the font service has no separate
        /// non-activating mode.
        /// </summary>
        public void ShowNoActivate() {
            ShowActivate();
        }
        public void ShowActivate() {
            commandBarFontService.Activate();
        }
		#endregion
		#region IDisposable Members
		/// <summary>
		/// The service is removed from the host before it is disposed, so host lookups no longer
		/// return the disposed instance.
		/// </summary>
		public void Dispose() {
			designerHost.RemoveService(typeof(FontServiceBase));
			commandBarFontService.Dispose();
		}
        #endregion
    }
}
