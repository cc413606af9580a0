/*
 * Publishes designer issue entries to the Visual Studio table manager. Each subscribing sink is
 * kept in an immutable list that is swapped atomically, so AddEntries, RemoveEntries and
 * ClearEntries iterate a stable snapshot and forward to every current sink. Entries are not
 * stored, so a sink that subscribes later receives only later changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;

namespace DevExpress.XtraReports.Design.ErrorPanel {
    using DevExpress.Utils;
    using Microsoft.VisualStudio.Shell.TableManager;

    internal class EntryTableDataSource : ITableDataSource {
        private ImmutableList<Subscription> subscriptions = ImmutableList.Create<Subscription>();

        string ITableDataSource.SourceTypeIdentifier
        {
            get { return "XtraReports_TaskProvider"; }
        }

        string ITableDataSource.Identifier
        {
            get { return "XtraReportsIssues"; }
        }

        string ITableDataSource.DisplayName
        {
            get { return "XtraReports issues"; }
        }

        IDisposable ITableDataSource.Subscribe(ITableDataSink sink) {
            Guard.ArgumentNotNull(sink, "sink");
            Subscription subscription = new Subscription(this, sink);
            // Update retries the add until the swap succeeds, so concurrent subscribers are not
            // lost.
            ImmutableInterlocked.Update<ImmutableList<Subscription>, Subscription>(ref this.subscriptions, (s, sub) => s.Add(sub), subscription);
            return subscription;
        }

        void Unsubscribe(Subscription subscription) {
            Guard.ArgumentNotNull(subscription, "subscription");
            // Remove matches by reference; disposing a subscription twice leaves the list
            // unchanged.
            ImmutableInterlocked.Update<ImmutableList<Subscription>, Subscription>(ref this.subscriptions, (s, sub) => s.Remove(sub), subscription);
        }

        public void AddEntries(IReadOnlyList<Microsoft.VisualStudio.Shell.TableManager.ITableEntry> entries) {
            Guard.ArgumentNotNull(entries, "entries");
            foreach(Subscription subscription in subscriptions)
                subscription.sink.AddEntries(entries, false);
        }

        public void RemoveEntries(IReadOnlyList<Microsoft.VisualStudio.Shell.TableManager.ITableEntry> entries) {
            Guard.ArgumentNotNull(entries, "entries");
            foreach(Subscription subscription in subscriptions)
                subscription.sink.RemoveEntries(entries);
        }

        public void ClearEntries() {
            // Clears every current sink's entries, including ones added by other calls.
            foreach(Subscription subscription in subscriptions)
                subscription.sink.RemoveAllEntries();
        }

        /// <summary>
        /// Returned from Subscribe; disposing it detaches its sink from the source.
        /// </summary>
        class Subscription : IDisposable {
            EntryTableDataSource entrySource;

            public ITableDataSink sink { get; }

            public Subscription(EntryTableDataSource entrySource, Microsoft.VisualStudio.Shell.TableManager.ITableDataSink sink) {
                this.entrySource = entrySource;
                this.sink = sink;
            }

            public void Dispose() {
                entrySource.Unsubscribe(this);
            }
        }
    }
}
