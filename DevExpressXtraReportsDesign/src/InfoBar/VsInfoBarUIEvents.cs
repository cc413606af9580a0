/*
 * Keeps a key-to-element map of Visual Studio info bars, reacts to their events, and builds info
 * bar models fluently. VsInfoBarUIEvents subscribes itself to each element it is given. When an
 * element reports that it closed, every map entry pointing to that element is dropped. When an
 * action item is clicked, its context runs either as a delegate or as a string to launch.
 * XRInfoBarBuilder collects text spans, hyperlinks, buttons, an image moniker and the close-button
 * flag, and Build turns them into an InfoBarModel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;
using DevExpress;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Native;
using InfoBarHyperlink = Microsoft.VisualStudio.Shell.InfoBarHyperlink;

namespace DevExpress.XtraReports.Design.InfoBar {
    public class VsInfoBarUIEvents : IVsInfoBarUIEvents {
        /// <summary>
        /// Maps keys to shown elements; the same element can sit under several keys if it is
        /// registered more than once.
        /// </summary>
        readonly Dictionary<string, IVsInfoBarUIElement> elementCache = new Dictionary<string, IVsInfoBarUIElement>();
        uint cookie;
        static VsInfoBarUIEvents() {
        }
        public void AdviceInfoBarElement(IVsInfoBarUIElement infoBarUIElement, string key) {
            infoBarUIElement.Advise(this, out cookie);
            // The indexer overwrites an existing entry, so reusing a key replaces the tracked
            // element without closing the earlier one.
            elementCache[key] = infoBarUIElement;
        }
        public void CloseInfoBar(string key) {
            if(HasInfoBar(key)) {
                var infoBar = elementCache[key];
                // The entry is not removed here; removal happens in OnClosed when the element
                // reports that it closed.
                infoBar.Close();
            }
        }
        public bool HasInfoBar(string key) {
            return elementCache.ContainsKey(key);
        }
        void IVsInfoBarUIEvents.OnClosed(IVsInfoBarUIElement infoBarUIElement) {
            infoBarUIElement.Unadvise(cookie);
            // ToList materializes the matches before removal, so the dictionary is not modified
            // while it is being enumerated.
            var keys = elementCache.Where(pair => pair.Value == infoBarUIElement).ToList();
            foreach(var item in keys) {
                elementCache.Remove(item.Key);
            }
        }
        void IVsInfoBarUIEvents.OnActionItemClicked(IVsInfoBarUIElement infoBarUIElement, IVsInfoBarActionItem actionItem) {
            object actionContext = actionItem.ActionContext;
            // A delegate context runs and the method returns; otherwise a non-empty string context
            // is passed to ProcessLaunchHelper.Start, and any other context is ignored.
            var action = actionContext as Action;
            if(action != null) {
                action();
                return;
            }
            string actionUri = actionContext as string;
            if(!string.IsNullOrEmpty(actionUri))
                ProcessLaunchHelper.Start(actionUri);
        }
    }
    class XRInfoBarBuilder {
        bool isCloseButtonVisible = true;
        /// <summary>
        /// Text spans, including AddHyperLink links, form the message; the items in actions are the
        /// clickable actions added by the action and button methods.
        /// </summary>
        readonly List<IVsInfoBarTextSpan> textSpans = new List<IVsInfoBarTextSpan>();
        readonly List<IVsInfoBarActionItem> actions = new List<IVsInfoBarActionItem>();
        Microsoft.VisualStudio.Imaging.Interop.ImageMoniker imageMoniker;
        public XRInfoBarBuilder AddText(string text, bool bold = false, bool italic = false, bool underline = false) {
            textSpans.Add(new InfoBarTextSpan(text, bold, italic, underline));
            return this;
        }
        public XRInfoBarBuilder AddHyperLink(string text, string url) {
            textSpans.Add(new InfoBarHyperlink(text, url));
            return this;
        }
        public XRInfoBarBuilder AddHyperLinkAction(string text, Action action) {
            actions.Add(new InfoBarHyperlink(text, action));
            return this;
        }
        public XRInfoBarBuilder AddButtonAction(string text, Action action) {
            actions.Add(new InfoBarButton(text, action));
            return this;
        }
        public XRInfoBarBuilder AddButtonLink(string text, string url) {
            actions.Add(new InfoBarButton(text, url));
            return this;
        }
        [System.Security.SecuritySafeCritical]
        public XRInfoBarBuilder SetImage(string imageName, IServiceProvider serviceProvider) {
            // A bare name such as "StatusInformation" becomes "KnownMonikers.StatusInformation"
            // before parsing; a name that already has the prefix is left unchanged.
            if(!imageName.StartsWith("KnownMonikers.")) {
                imageName = "KnownMonikers." + imageName;
            }
            var imageService = serviceProvider.GetService<SVsImageService, IVsImageService2>();
            imageService.TryParseImageMoniker(imageName, out imageMoniker);
            return this;
        }
        public XRInfoBarBuilder SetIsCloseButtonVisible(bool visible) {
            isCloseButtonVisible = visible;
            return this;
        }
        public InfoBarModel Build() {
            // A bar needs at least one text span; actions alone are rejected.
            if(textSpans.Count == 0)
                throw new InvalidOperationException("At least one text span is required.");
            return new InfoBarModel(textSpans, actions, imageMoniker, isCloseButtonVisible);
        }
    }
}
