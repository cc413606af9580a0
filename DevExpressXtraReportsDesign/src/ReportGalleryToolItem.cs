/*
 * Hosts the report gallery as a designer tool window and offers it to other designer code as
 * IReportGalleryService. The gallery controller sits in a static container, so every instance of
 * this item shares one controller, and each call to CreateControl replaces it. The constructor
 * registers the instance with the designer host. UpdateView hooks the controller's ServiceResolve
 * event so the controller resolves services through this item's provider, but only while this
 * item's report designer is active. Close saves the controller state, DisposeLocal unregisters and
 * unhooks, and each service method forwards to the controller, doing nothing or returning null
 * until a controller exists.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraReports.Design.ReportGallery;
using System.ComponentModel.Design;
using DevExpress.XtraReports.UI;
using DevExpress.XtraReports.UserDesigner;

namespace DevExpress.XtraReports.Design {
    public class ReportGalleryToolItem : ReportToolWindowItemBase, IReportGalleryService {
        /// <summary>
        /// Static, so all instances read and overwrite the same Controller; the last control
        /// created decides which controller every item forwards to.
        /// </summary>
        static GalleryStaticContainer container = new GalleryStaticContainer();

        class GalleryStaticContainer : ReportToolWindowItemBase.StaticContainer {
            public IReportGalleryController Controller {
                get; set;
            }
        }

        private IReportGalleryController GalleryController {
            get { return container.Controller; }
        }

        /// <summary>
        /// True only when the host exists, its root component has a ReportDesignerBase designer,
        /// and that designer reports itself active; any missing link gives false.
        /// </summary>
        private bool IsActive {
            get {
                var designerHost = (IDesignerHost)serviceProvider.GetService(typeof(IDesignerHost));
                if(designerHost == null)
                    return false;
                var reportDesigner = (ReportDesignerBase)designerHost.GetDesigner(designerHost.RootComponent);
                return reportDesigner != null && reportDesigner.IsActive;
            }
        }

        protected override StaticContainer Container { get { return container; } }

        public ReportGalleryToolItem(IServiceProvider serviceProvider, string caption)
            : base(serviceProvider, caption, "Images.XRDesignReportGallery",
                    ReportToolItemKindHelper.ReportGallery, new Guid("D3B09462-361E-4675-ACC6-E0732F84D521")) {
            // The previous IReportGalleryService is removed before adding, so the newest tool item
            // replaces an earlier registration instead of adding a second one.
            var designerHost = serviceProvider.GetService(typeof(IDesignerHost)) as IDesignerHost;
            if(designerHost != null) {
                designerHost.RemoveService(typeof(IReportGalleryService));
                designerHost.AddService(typeof(IReportGalleryService), this);
            }
        }

        /// <summary>
        /// Unregisters the service and detaches this item's handler from the shared controller, so
        /// the controller stops resolving services through a disposed provider.
        /// </summary>
        protected override void DisposeLocal() {
            var designerHost = serviceProvider.GetService(typeof(IDesignerHost)) as IDesignerHost;
            if(designerHost != null)
                designerHost.RemoveService(typeof(IReportGalleryService));
            if(GalleryController != null)
                GalleryController.ServiceResolve -= Controller_ServiceResolve;
            base.DisposeLocal();
        }

        public override void Close() {
            // State is saved before the base closes the window, while the controller still exists.
            if(GalleryController != null)
                GalleryController.SaveState();
            base.Close();
        }

        public override void UpdateView() {
            base.UpdateView();
            if(GalleryController != null) {
                // Removing before adding keeps exactly one subscription, however many times
                // UpdateView runs.
                GalleryController.ServiceResolve -= Controller_ServiceResolve;
                GalleryController.ServiceResolve += Controller_ServiceResolve;
            }
        }

        /// <summary>
        /// Returns null while this item's designer is inactive, so only an active designer's
        /// provider answers the shared controller.
        /// </summary>
        object Controller_ServiceResolve(object sender, ServiceResolveEventArgs args) {
            if(!IsActive)
                return null;
            return serviceProvider.GetService(args.ServiceType);
        }

        protected override Control CreateControl(IServiceProvider serviceProvider) {
            var control = new XRDesignReportGallery();
            var imageContainer = new GalleryImageContainer();
            // Each new control replaces the shared controller, and later service calls on any
            // instance go to it.
            container.Controller = new GalleryTreeListController(control, imageContainer);
            return control;
        }

        void IReportGalleryService.SetSelectedItem(string id) {
            if(GalleryController != null)
                GalleryController.SetSelectedItem(id);
        }
        void IReportGalleryService.ChangeGallery(Action<DevExpress.XtraReports.ReportGallery.Gallery> action) {
            if(GalleryController != null)
                GalleryController.ChangeGallery(action);
        }
        IList<DevExpress.XtraReports.ReportGallery.GalleryItem> IReportGalleryService.GetGalleryItems() {
            if(GalleryController == null)
                return null;
            return GalleryController.GetGalleryItems();
        }
        DevExpress.XtraReports.ReportGallery.GalleryItem IReportGalleryService.GetSelectedItem() {
            if(GalleryController == null)
                return null;
            return GalleryController.GetSelectedItem();
        }
        void IReportGalleryService.RenameGalleryItem(Action<DevExpress.XtraReports.ReportGallery.Gallery> afterRename) {
            if(GalleryController != null)
                GalleryController.RenameGalleryItem(afterRename);
        }
        void IReportGalleryService.SaveState() {
            if(GalleryController != null)
                GalleryController.SaveState();
        }
        void IReportGalleryService.LoadState() {
            if(GalleryController != null)
                GalleryController.LoadState();
        }
    }
}
