/*
 * Supplies the property-grid glyph for expression-bindable properties: the highlighted image when
 * an expression exists, otherwise the plain one.
 */
using System;
using System.Drawing;
using System.Drawing.Design;
namespace DevExpress.XtraReports.Design.Editors {
	class ExpressionBindingGlyph : PropertyValueUIItem {
		static Bitmap image;
		static Bitmap imageH;
		/// <summary>
		/// Both bitmaps load lazily once and are cached in static fields shared by every glyph.
		/// </summary>
		static Bitmap Glyph {
			get {
				if(image == null)
					image = new Bitmap(typeof(ResFinder), "Images.ExpressionGlyph.png");
				return image;
			}
		}
		static Bitmap GlyphH {
			get {
				if(imageH == null)
					imageH = new Bitmap(typeof(ResFinder), "Images.ExpressionGlyphHighlight.png");
				return imageH;
			}
		}
		public ExpressionBindingGlyph(string name, bool hasExpression, PropertyValueUIItemInvokeHandler handler) :
			base(hasExpression? GlyphH : Glyph, handler, "Double click to edit expression for the " + name + " property") { }
	}
}
