/*
 * Defines three menu items for the report designer. ToolWindowMenuItem shows a tool window with an
 * icon drawn from an SVG resource at 16×16. CommandMenuItem calls a callback on click and can
 * start a menu group. CommandBarMenuItem, captioned "Toolbar", toggles command bar visibility
 * through a CommandBarFontService.
 */
using System;
using System.Windows.Forms;
using DevExpress.Design.VSIntegration;
using DevExpress.Utils;
using DevExpress.Utils.Controls;
using DevExpress.Utils.Svg;
using EnvDTE;
using EnvDTE80;
using DevExpress.VisualStudioInterop.Base;
using DevExpress.Data.Utils;

namespace DevExpress.XtraReports.Design {
    public class ToolWindowMenuItem : VSToolWindowMenuItem {
        string svgResourceName;
        protected override Type ResFinderType { get { return typeof(ResFinder); } }
        public ToolWindowMenuItem(string caption, string bitmapResourceName, string svgResourceName, VSToolWindowBase toolWindow) : base(caption, bitmapResourceName, toolWindow) {
            this.svgResourceName = svgResourceName;
        }
        /// <summary>
        /// Draws the SVG resource named in the constructor at 16×16 pixels. The bitmap resource
        /// name goes to the base constructor.
        /// </summary>
        protected override System.Drawing.Image CreateImage() {
            var svgImage = ResourceImageHelperCore.CreateSvgImageFromResources(svgResourceName, ResFinderType);
            return ImageHelper.CreateImageFromSvgImage(svgImage, new System.Drawing.Size(16, 16), null);
        }
    }
    public class CommandMenuItem : VSMenuItem {
        private Action callback;
        /// <summary>
        /// Read only in Create, so it must be set before the button is created to have any effect.
        /// </summary>
        public bool BeginGroup { get; set; }

        protected override Type ResFinderType { get { return typeof(ResFinder); } }
        public CommandMenuItem(string caption, Action callback) : base(caption, null) { this.callback = callback; }

        protected override void Create(VisualStudioInterop.Base.ICommandBarControls parentCollection) {
            base.Create(parentCollection);
            this.Button.BeginGroup = BeginGroup;
        }

        protected override void OnButtonClick() {
            // Calls the callback given to the constructor directly on each click.
            this.callback();
        }
    }
    public class CommandBarMenuItem : VSMenuItem {
        DevExpress.XtraReports.Design.Commands.CommandBarFontService commandBarService;
        
        protected override Type ResFinderType { get { return typeof(ResFinder); } }
        public CommandBarMenuItem(DevExpress.XtraReports.Design.Commands.CommandBarFontService commandBarService) : base("Toolbar", null) {
            this.commandBarService = commandBarService;
        }

        protected override void Create(VisualStudioInterop.Base.ICommandBarControls parentCollection) {
            base.Create(parentCollection);
            // The Toolbar item always starts a new group, unlike CommandMenuItem, whose grouping
            // is set through BeginGroup.
            this.Button.BeginGroup = true;
        }

        protected override void OnButtonClick() {
            this.commandBarService.ToggleCommandBarVisibility();
        }
    }
}
