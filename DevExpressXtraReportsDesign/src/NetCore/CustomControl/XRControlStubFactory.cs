/*
 * Picks and instantiates the designer stub type that stands in for a given XRControl-derived type.
 * GetStubType validates the type and then looks it up by exact match in a fixed table. Unlisted
 * types fall back to XRControlStub, so a class derived from XRLabel gets XRControlStub, not
 * XRLabelStub. Create resolves the type the same way and builds the stub with its parameterless
 * constructor.
 */
using System;
using System.Collections.Generic;

namespace DevExpress.XtraReports.Design.NetCore.CustomControl {
    static class XRControlStubFactory {
        /// <summary>
        /// Keys match exactly and are not searched along the inheritance chain. Each value must
        /// implement IXRControlStub and have a public parameterless constructor, because Create
        /// casts the Activator result.
        /// </summary>
        static readonly Dictionary<Type, Type> entries = new Dictionary<Type, Type> {
            { typeof(DevExpress.XtraReports.UI.XRControl),              typeof(XRControlStub) },
            { typeof(DevExpress.XtraReports.UI.XRLabel),                typeof(XRLabelStub) },
            { typeof(DevExpress.XtraReports.UI.XRCharacterComb),        typeof(XRCharacterCombStub) },
            { typeof(DevExpress.XtraReports.UI.XRCheckBox),             typeof(XRCheckBoxStub) },
            { typeof(DevExpress.XtraReports.UI.XRRichText),             typeof(XRRichTextStub) },
            { typeof(DevExpress.XtraReports.UI.XRPictureBox),           typeof(XRPictureBoxStub) },
            { typeof(DevExpress.XtraReports.UI.XRPanel),                typeof(XRPanelStub) },
            { typeof(DevExpress.XtraReports.UI.XRTable),                typeof(XRTableStub) },
            { typeof(DevExpress.XtraReports.UI.XRLine),                 typeof(XRLineStub) },
            { typeof(DevExpress.XtraReports.UI.XRShape),                typeof(XRShapeStub) },
            { typeof(DevExpress.XtraReports.UI.XRBarCode),              typeof(XRBarCodeStub) },
            { typeof(DevExpress.XtraReports.UI.XRChart),                typeof(XRChartStub) },
            { typeof(DevExpress.XtraReports.UI.XRCrossTab),             typeof(XRCrossTabStub) },
            { typeof(DevExpress.XtraReports.UI.XRPivotGrid),            typeof(XRPivotGridStub) },
            { typeof(DevExpress.XtraReports.UI.XRGauge),                typeof(XRGaugeStub) },
            { typeof(DevExpress.XtraReports.UI.XRSparkline),            typeof(XRSparklineStub) },
            { typeof(DevExpress.XtraReports.UI.XRSubreport),            typeof(XRSubreportStub) },
            { typeof(DevExpress.XtraReports.UI.XRTableOfContents),      typeof(XRTableOfContentsStub) },
            { typeof(DevExpress.XtraReports.UI.XRPageInfo),             typeof(XRPageInfoStub) },
            { typeof(DevExpress.XtraReports.UI.XRPageBreak),            typeof(XRPageBreakStub) },
            { typeof(DevExpress.XtraReports.UI.XRCrossBandLine),        typeof(XRCrossBandLineStub) },
            { typeof(DevExpress.XtraReports.UI.XRCrossBandBox),         typeof(XRCrossBandBoxStub) },
            { typeof (DevExpress.XtraReports.UI.XRPdfContent),          typeof (XRPdfContentStub) },
            { typeof (DevExpress.XtraReports.UI.XRPdfSignature),        typeof (XRPdfSignatureStub) }
        };

        public static Type GetStubType(Type baseType) {
            // Type.IsAssignableFrom returns false for null, so a null baseType also ends here with
            // an ArgumentException.
            if (!typeof(DevExpress.XtraReports.UI.XRControl).IsAssignableFrom(baseType)) throw new ArgumentException("The 'baseType' should be inherited from the 'XRControl' type.");
            // For example, XRLabel gives XRLabelStub, while XRControl itself and any unlisted
            // subclass give XRControlStub.
            return entries.ContainsKey(baseType) ? entries[baseType] : typeof(XRControlStub);
        }
        public static IXRControlStub Create(Type baseType) {
            Type type = GetStubType(baseType);
            // A new instance is created on every call; nothing is cached.
            return (IXRControlStub)Activator.CreateInstance(type);
        }
    }
}
