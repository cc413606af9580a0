using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using System.Linq;
using DevExpress.Data.Utils;
using DevExpress.XtraReports.Design.ErrorPanel;
using DevExpress.XtraReports.Diagnostics;
using Microsoft.VisualStudio.ComponentModelHost;
using Microsoft.VisualStudio.Shell.TableControl;
using Microsoft.VisualStudio.Shell.TableManager;

namespace DevExpress.XtraReports.Design {
    public sealed class ErrorListToolItem : ErrorListToolItemBase {
        readonly EntryTableDataSource dataSource = new EntryTableDataSource();
        readonly Dictionary<IErrorData, ErrorTableEntry> entries = new Dictionary<IErrorData, ErrorTableEntry>();
        readonly IServiceProvider serviceProvider;
        ITableManager tableManager;
        protected override int ErrorCount { get { return entries.Count; } }
        public ErrorListToolItem(IServiceProvider serviceProvider) : base(serviceProvider) {
            this.serviceProvider = serviceProvider;
            var componentModel = GetService<SComponentModel>() as IComponentModel;
            tableManager = componentModel?.GetService<ITableManagerProvider>()?.GetTableManager(StandardTables.ErrorsTable);
            tableManager?.AddSource(dataSource, StandardTableColumnDefinitions.DetailsExpander, StandardTableColumnDefinitions.ErrorSeverity, StandardTableColumnDefinitions.ErrorCode,
                StandardTableColumnDefinitions.ErrorSource, StandardTableColumnDefinitions.BuildTool, StandardTableColumnDefinitions.Text, StandardTableColumnDefinitions.DocumentName,
                StandardTableColumnDefinitions.Line, StandardTableColumnDefinitions.Column, StandardTableColumnDefinitions.ProjectName);
        }
        ErrorTableEntryCommonInfo CreateCommonInfo() {
            var path = DesignWindow?.Document?.FullName ?? GetService<IDesignerHost>()?.RootComponent?.Site?.Name ?? string.Empty;
            return new ErrorTableEntryCommonInfo(path, ReportProjectHelper.GetProjectGuid(HierarchyItem), ReportProjectHelper.GetProjectName(serviceProvider, HierarchyItem));
        }
        protected override void OnErrorDataChanged(object sender, ErrorCollectionChangedEventArgs e) {
            if(e.Action == NotifyCollectionChangedAction.Reset) {
                entries.Clear();
                dataSource.ClearEntries();
                OnErrorCleared();
                return;
            }
            if(e.Action == NotifyCollectionChangedAction.Add) {
                var commonInfo = CreateCommonInfo();
                var added = new List<ITableEntry>();
                foreach(var item in e.Items.Where(x => !entries.ContainsKey(x))) {
                    var entry = new ErrorTableEntry(item, commonInfo);
                    SetLineAndColumn(entry, item);
                    entries.Add(item, entry);
                    added.Add(entry);
                    OnErrorAdded(item);
                }
                dataSource.AddEntries(added);
            } else if(e.Action == NotifyCollectionChangedAction.Remove) {
                var removed = new List<ITableEntry>();
                foreach(var item in e.Items.Where(entries.ContainsKey)) {
                    removed.Add(entries[item]);
                    entries.Remove(item);
                    OnErrorRemoved(item);
                }
                dataSource.RemoveEntries(removed);
            }
        }
        protected override void Dispose() {
            entries.Clear();
            dataSource.ClearEntries();
            tableManager?.RemoveSource(dataSource);
            tableManager = null;
            base.Dispose();
        }
    }
}
