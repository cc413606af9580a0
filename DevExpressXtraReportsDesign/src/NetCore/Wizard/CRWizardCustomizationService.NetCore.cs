/*
 * Adds a warning label with an icon below a layout item on three data source wizard pages, saying
 * their list may be incomplete under .NET Core. AddWarning builds the label right away if the page
 * already has a handle, and otherwise defers it to the page's Load event. The icon is rendered
 * from an SVG resource embedded alongside CRDesignerLoader, at the SVG's own width and height,
 * using the page's look-and-feel. The label sits in a new layout item inserted after the target
 * item.
 */
namespace DevExpress.XtraReports.Design.NetCore.Wizard {
	using System.Windows.Forms;
	using DevExpress.XtraReports.Wizards.Native;
	using DevExpress.LookAndFeel;
	using DevExpress.XtraReports.Design.NetCore.Services;
	using DevExpress.XtraEditors;
	using System.Diagnostics.CodeAnalysis;
	using DevExpress.DataAccess.UI.Wizard.Views;
	using DevExpress.XtraLayout;
	using DevExpress.XtraLayout.Customization;
	using System.Drawing;
	using DevExpress.Utils.Controls;

	static class CRWizardPageViewCustomization {
		public static void AddWarning(LayoutControlItem layoutItem, string message, XtraUserControl owner) {
			if(owner.IsHandleCreated) {
				AddWarning(layoutItem, message, owner.LookAndFeel);
			}
			else {
				// The handler reads owner.LookAndFeel when Load fires, not when the page's
				// constructor runs.
				owner.Load += (_, e) => AddWarning(layoutItem, message, owner.LookAndFeel);
			}
		}

		static void AddWarning(LayoutControlItem layoutItem, string message, UserLookAndFeel lookAndFeel) {
			var label = new LabelControl {
				Text = message,
				ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter,
				IndentBetweenImageAndText = 8,
			};
			label.Appearance.Image = GetWarningImage(lookAndFeel);

			var labelLayoutItem = new LayoutControlItem {
				TextVisible = false,
				Control = label,
			};
			// DragWildItem places the new item after layoutItem in the vertical direction, so the
			// warning appears directly below the list.
			new LayoutItemDragController(labelLayoutItem, layoutItem,
				XtraLayout.Utils.MoveType.InsertAfter, XtraLayout.Utils.InsertLocation.After, XtraLayout.Utils.LayoutType.Vertical).DragWildItem();
		}

		static Image GetWarningImage(UserLookAndFeel lookAndFeel) {
			var resourceAnchorType = typeof(CRDesignerLoader);
			// The resource name is resolved relative to CRDesignerLoader's namespace. The stream
			// is disposed once the image has been created.
			using(var stream = resourceAnchorType.Assembly.GetManifestResourceStream(resourceAnchorType, $"Resources.{"Warning.svg"}")) {
				DevExpress.Utils.Svg.SvgImage svgImage = DevExpress.Utils.Svg.SvgImage.FromStream(stream);
				return ImageHelper.CreateImageFromSvgImage(svgImage,
					new Size((int)svgImage.Width, (int)svgImage.Height), lookAndFeel);
			}
		}
	}

	class NetCoreChooseObjectTypePageView : ChooseObjectTypePageView {
		public const string Message = "Not all types can be present in the list because the current project targets .NET Core.";

		public NetCoreChooseObjectTypePageView() {
			CRWizardPageViewCustomization.AddWarning(layoutItemTreeList, Message, this);
		}
	}

	class NetCoreChooseEFContextPageView : ChooseEFContextPageView {
		public NetCoreChooseEFContextPageView() {
			CRWizardPageViewCustomization.AddWarning(layoutItemContextsList,
				"Not all types can be present in the list because the current project targets .NET Core.", this);
		}
	}

	class NetCoreChooseObjectAssemblyPageView : ChooseObjectAssemblyPageView {
		public NetCoreChooseObjectAssemblyPageView() {
			CRWizardPageViewCustomization.AddWarning(layoutItemGridControl, "Not all assemblies can be present in the list because they target .NET Core.", this);
		}
	}
}
