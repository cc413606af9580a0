/*
 * Spreads the showing of report tool windows over idle cycles. ShowNoActivate enables the report
 * tool items, queues the kind of each tool item not yet queued, and hooks the idle service. Each
 * idle event then shows one queued tool without activating it, and the handler unhooks itself once
 * the queue is empty. Enable and Disable forward to the tool items that implement IReportToolItem,
 * and Dispose unhooks the handler and clears the queue.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Data.Utils;

namespace DevExpress.XtraReports.Design.Native {
    public class ReportToolShell : ToolShell, IReportToolShell {
        readonly IServiceProvider serviceProvider;
        /// <summary>
        /// Tool kinds still waiting to be shown, in the order they were queued.
        /// </summary>
        readonly List<Guid> toolItemsForActivate = new List<Guid>();
        IEnumerable<IReportToolItem> ReportToolItems {
            get { return toolItems.OfType<IReportToolItem>(); }
        }
        public ReportToolShell(IServiceProvider serviceProvider) {
            this.serviceProvider = serviceProvider;
        }
        public override void ShowNoActivate() {
            Enable();
            foreach(IToolItem tool in toolItems) {
                if(toolItemsForActivate.All(x => x != tool.Kind))
                    toolItemsForActivate.Add(tool.Kind);
            }
            SubscribeIdleService();
        }
        public override void UpdateToolItems() {
            Enable();
            base.UpdateToolItems();
        }
        public void Disable() {
            foreach(var item in ReportToolItems)
                item.Disable();
        }
        public void Enable() {
            foreach(var item in ReportToolItems)
                item.Enable();
        }
        void OnIdleShowNoActivate(object sender, EventArgs e) {
            // FirstOrDefault yields Guid.Empty when the queue is empty, and that skips the show
            // step.
            var kind = toolItemsForActivate.FirstOrDefault();
            if(kind != Guid.Empty) {
                toolItemsForActivate.Remove(kind);
                base.ShowNoActivate(toolItems.FirstOrDefault(x => x.Kind == kind));
            }
            if(toolItemsForActivate.Count == 0)
                UnsubscribeIdleService();
        }
        void SubscribeIdleService() {
            var idleService = (IdleService)serviceProvider?.GetService<IIdleService>();
            if(idleService != null) {
                // Removing the handler before adding it keeps the subscription count at one when
                // ShowNoActivate runs repeatedly.
                idleService.Idle -= OnIdleShowNoActivate;
                idleService.Idle += OnIdleShowNoActivate;
            }
        }
        void UnsubscribeIdleService() {
            var idleService = (IdleService)serviceProvider?.GetService<IIdleService>();
            if(idleService != null)
                idleService.Idle -= OnIdleShowNoActivate;
        }
        public override void Dispose() {
            UnsubscribeIdleService();
            toolItemsForActivate.Clear();
            base.Dispose();
        }
    }
}
