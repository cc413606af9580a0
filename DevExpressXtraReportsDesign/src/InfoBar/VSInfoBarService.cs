/*
 * Shows Visual Studio info bars either in the shell main window or in the current document window
 * frame, and tracks each shown bar by a string key through a VsInfoBarUIEvents instance. A
 * document request that finds no window frame is queued rather than shown, and ShowPendingBars
 * later replays that queue against the document host. To show a bar, the shell's info bar UI
 * factory builds the element, the events object registers it under its key, and only then is it
 * added to the host. CloseInfoBar and HasInfoBar delegate to the events object, so they see only
 * bars registered through this service.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.Shell;
using System.Runtime.CompilerServices;
using DevExpress.XtraPrinting.Native;
using DevExpress.Data.Utils;
using DevExpress.Utils;

namespace DevExpress.XtraReports.Design.InfoBar {
    public class VSInfoBarService : IVSInfoBarService {
        readonly IServiceProvider serviceProvider;
        VsInfoBarUIEvents infoBarEvents;
        List<InfoBarModel> infoBarModels;
        IVsShell Shell {
            get { return serviceProvider.GetService(typeof(SVsShell)) as IVsShell; }
        }
        public VSInfoBarService(IServiceProvider serviceProvider) {
            Guard.ArgumentNotNull(serviceProvider, "serviceProvider");
            this.serviceProvider = serviceProvider;
            AssemblyLoadHelper.ForceInterop140DesignTimeLoad();
            InitInfoBarEvents();
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        void InitInfoBarEvents() {
            infoBarEvents = new VsInfoBarUIEvents();
        }
        public void ShowInfoBar(InfoBarModel infoBar, InfoBarLocation location = InfoBarLocation.Document, string key = null) {
            var host = GetHost(location);
            if(host == null) {
                if(location == InfoBarLocation.Document)
                    AddPandingBar(infoBar);
                return;
            }
            ShowInfoBar(infoBar, host, key);
        }
        public void CloseInfoBar(string key) {
            infoBarEvents.CloseInfoBar(key);
        }
        public bool HasInfoBar(string key) {
            return infoBarEvents.HasInfoBar(key);
        }
        void ShowInfoBar(InfoBarModel infoBar, object host, string key) {
            var factory = serviceProvider.GetService<SVsInfoBarUIFactory, IVsInfoBarUIFactory>();
            var infoBarUIElement = factory.CreateInfoBar(infoBar);
            // Without a caller key, the element's hash code string becomes the key, so a bar shown
            // this way can only be closed with that value.
            infoBarEvents.AdviceInfoBarElement(infoBarUIElement, key ?? infoBarUIElement.GetHashCode().ToString());
            ((IVsInfoBarHost)host).AddInfoBar(infoBarUIElement);
        }
        void AddPandingBar(InfoBarModel infoBar) {
            if(infoBarModels == null)
                infoBarModels = new List<InfoBarModel>();
            infoBarModels.Add(infoBar);
        }
        public void ShowPendingBars() {
            if(infoBarModels == null)
                return;
            var host = GetHost(InfoBarLocation.Document);
            if(host != null)
                foreach(var item in infoBarModels) {
                    ShowInfoBar(item, host, item.GetHashCode().ToString());
                }
            // The queue is cleared whether or not a host was found, so each queued bar is replayed
            // at most once.
            infoBarModels.Clear();
        }
        object GetHost(InfoBarLocation location) {
            object host = null;
            if(location == InfoBarLocation.MainWindow)
                Shell.GetProperty((int)location, out host);
            else if(location == InfoBarLocation.Document) {
                var windowFrame = serviceProvider.GetService(typeof(IVsWindowFrame)) as IVsWindowFrame;
                if(windowFrame != null)
                    windowFrame.GetProperty((int)location, out host);
            } else
                throw new InvalidOperationException();
            return host;
        }
    }
}
