/*
 * Customizes design-time editing of an XPObjectSource. The designer swaps in a custom editor and
 * converter for the EntityType property, and rebuilds the Properties collection from a typed list
 * produced by a remote builder. The editor runs a one-page wizard inside a designer transaction
 * and stores the chosen type as a CRXPObjectClassInfo. The converter turns off the standard-values
 * list, so choosing a type goes through the modal editor. Both edit paths bracket their changes
 * with OnComponentChanging and OnComponentChanged, so change listeners see them.
 */
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using DevExpress.Data.Browsing;
using DevExpress.DataAccess.Design;
using DevExpress.DataAccess.UI.Localization;
using DevExpress.DataAccess.UI.Native;
using DevExpress.DataAccess.UI.Wizard;
using DevExpress.DataAccess.Wizard;
using DevExpress.DataAccess.Wizard.Model;
using DevExpress.DataAccess.Wizard.Services;
using DevExpress.Data.Entity;
using DevExpress.Entity.ProjectModel;
using DevExpress.LookAndFeel.DesignService;
using DevExpress.Xpo;
using DevExpress.Xpo.Metadata;
using System;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.TypeInfoDiscovery;
using DevExpress.XtraReports.Wizard;

namespace DevExpress.XtraReports.Design.NetCore.Designers {
    using Remote = DevExpress.XtraReports.Design.NetCore.Wizard.Remote;

    public class CRXPObjectSourceDesigner : VSXPObjectSourceDesigner {
        protected override void PreFilterProperties(System.Collections.IDictionary properties) {
            base.PreFilterProperties(properties);
            // The base call runs first so the EntityType entry exists; it is then replaced by a
            // copy that carries the custom editor and converter.
            PropertyDescriptor entityType = properties["EntityType"] as PropertyDescriptor;
            properties["EntityType"] = TypeDescriptor.CreateProperty(typeof(XPObjectSource), entityType,
                new EditorAttribute(typeof(CRXPObjectSourceEntityTypeUITypeEditor), typeof(UITypeEditor)),
                new TypeConverterAttribute(typeof(CRXPObjectSourceEntityTypeConverter)));
        }
        #region Work around
        protected override void PopulatePropertiesVerb(object sender, EventArgs e) {
            var service = designerHost.GetService<IUIService>();
            // Without an entity type there is nothing to list, so the user is told and nothing
            // changes.
            if (base.DataSource.EntityType == null) {
                if (service != null)
                    service.ShowMessage(DevExpress.DataAccess.UI.Localization.DataAccessUILocalizer.GetString(DevExpress.DataAccess.UI.Localization.DataAccessUIStringId.XPObjectSourceDesignerPopulateProperties_MessageNoEntity));
                return;
            }
            // Existing entries will be cleared, so a non-empty list needs a Yes answer; with no
            // IUIService the question is skipped and the list is replaced.
            if (DataSource.Properties.Count > 0) {
                if (service != null && service.ShowMessage(DevExpress.DataAccess.UI.Localization.DataAccessUILocalizer.GetString(DevExpress.DataAccess.UI.Localization.DataAccessUIStringId.XPObjectSourceDesignerPopulateProperties_MessageWarning), null, MessageBoxButtons.YesNo) != DialogResult.Yes)
                    return;
            }
            PropertyDescriptor propDescr = TypeDescriptor.GetProperties(typeof(XPObjectSource))["Properties"];
            // Announcing the change first lets listeners record the old Properties value; the
            // closing OnComponentChanged call runs even when no builder is found.
            componentChangeService.OnComponentChanging(DataSource, propDescr);
            // The builder comes from the site's ExternalDesignerToolLauncher service; when either
            // is missing, Properties are left as they were.
            RemoteTypedListBuilder typedListBuilder = DataSource.Site.GetService<ExternalDesignerToolLauncher>()?.GetRemoteTypedListBuilder();
            if (typedListBuilder != null) {
                ITypedList typedList = (ITypedList)((IXPObjectTypedListProvider)typedListBuilder).GetResult(DataSource.EntityType.ClassType, null);
                PropertyDescriptorCollection baseProperties = typedList.GetItemProperties(null);
                DataSource.Properties.Clear();
                foreach (PropertyDescriptor propertyDescriptor in baseProperties) {
                    // List-typed properties are skipped, except byte[], which is kept as a single
                    // column.
                    if (ListTypeHelper.IsListType(propertyDescriptor.PropertyType) && propertyDescriptor.PropertyType != typeof(byte[]))
                        continue;
                    XPObjectSourceProperty prop = new XPObjectSourceProperty();
                    prop.Name = propertyDescriptor.Name;
                    prop.Fetch = true;
                    prop.Group = false;
                    // Each entry reads its value through an OperandProperty that names the
                    // property, so a property Name gives the criteria [Name].
                    DevExpress.Data.Filtering.CriteriaOperator criteria = new DevExpress.Data.Filtering.OperandProperty(propertyDescriptor.Name);
                    prop.Property = criteria;
                    DataSource.Properties.Add(prop);
                }
            }
            componentChangeService.OnComponentChanged(DataSource, propDescr, null, null);
        }
        #endregion
    }
    /// <summary>
    /// Reporting no standard values means the property grid offers no drop-down list and accepts
    /// free text.
    /// </summary>
    public class CRXPObjectSourceEntityTypeConverter : XPObjectSourceEntityTypeConverter {
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context) {
            return false;
        }
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context) {
            return false;
        }
    }
    public class CRXPObjectSourceEntityTypeUITypeEditor : UITypeEditor {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
            return UITypeEditorEditStyle.Modal;
        }
        public override object EditValue(ITypeDescriptorContext context,
            IServiceProvider provider, object value) {
            // Only XPObjectSource instances are edited; any other instance falls back to the base
            // editor, which returns the value unchanged.
            var source = context.Instance as XPObjectSource;
            var prop = TypeDescriptor.GetProperties(typeof(XPObject))["EntityType"];
            if (source == null)
                return base.EditValue(context, provider, value);

            var changeSvc = context.GetService<IComponentChangeService>();
            var host = context.GetService<IDesignerHost>();
            // The transaction groups the edit into one undo unit; it is committed only when the
            // wizard finishes and is cancelled otherwise.
            var transaction = host.CreateTransaction("Edit DataSource");
            changeSvc.OnComponentChanging(source, prop);

            var isOK = false;
            // Any exception from the wizard counts as a failed edit, so the transaction is
            // cancelled rather than left open.
            try {
                isOK = EditEntityType(source, context, host);
            }
            catch {
                isOK = false;
            }

            if (isOK) {
                changeSvc.OnComponentChanged(source, prop, null, null);
                transaction.Commit();
            } else transaction.Cancel();

            // Returns the source's current EntityType, which EditEntityType has already set on
            // success, rather than the incoming value.
            return source.EntityType;
        }

        /// <summary>
        /// Runs the wizard seeded with the current entity type, wraps the chosen type on finish,
        /// and returns false when the wizard does not complete.
        /// </summary>
        static bool EditEntityType(XPObjectSource dataSource, ITypeDescriptorContext context, IDesignerHost designerHost) {
            var lookAndFeel = context.GetService<ILookAndFeelService>().LookAndFeel;
            var winOwner = context.GetService<IUIService>();
            // The dialog owner window is passed only when IUIService is available; otherwise the
            // wizard gets a null owner.
            var wizardContext = new WizardRunnerContext(lookAndFeel, winOwner == null ? null : winOwner.GetDialogOwnerWindow());
            var model = new XPObjectSourceModel { EntityType = dataSource.EntityType != null ? dataSource.EntityType.ClassType : null };
            var title = DataAccessUIStringId.XPObjectSourceDesignerTitle.GetString();
            if (model == null)
                return false;
            // The runner starts on the edit page, which has no next page, so the wizard has a
            // single step; the using block disposes the runner on every path.
            using (var runner = new DataSourceWizardRunnerBase<XPObjectSourceModel>(
                typeof(CRRemoteEditXPObjectSourceEntityTypePage),
                wizardContext)) {
                runner.WizardTitle = title;
                var client = new DevExpress.DataAccess.UI.Wizard.Clients.XPObjectSourceWizardClientUI<XPObjectSourceModel>(designerHost.GetService<IConnectionStorageService>(),
                                                                designerHost.GetService<IConnectionStringsProvider>(), designerHost.GetService<ISolutionTypesProvider>(),
                    designerHost.GetService<IParameterService>());
                //Run Wizard
                if (!runner.Run(client, model, CustomizeWizard))
                    return false;
                // The chosen type is wrapped so its AssemblyName comes from the assembly-qualified
                // name.
                dataSource.EntityType =
                                 new CRXPObjectClassInfo(runner.WizardModel.EntityType);
            }
            return true;
        }
        /// <summary>
        /// Registers the page and maps the view interface to its concrete view, so the wizard can
        /// build the page with its dependencies.
        /// </summary>
        private static void CustomizeWizard(IWizardCustomization<XPObjectSourceModel> customization) {
            customization.RegisterType<CRRemoteEditXPObjectSourceEntityTypePage, CRRemoteEditXPObjectSourceEntityTypePage>();
            customization.RegisterType<Remote.ICRRemoteChooseXPObjectSourceEntityTypePageView, Remote.CRRemoteChooseXPObjectSourceEntityTypePageView>();
        }
        /// <summary>
        /// Makes the chooser page the last page: Next stays disabled, and Finish becomes enabled
        /// once the view holds a selected entity.
        /// </summary>
        class CRRemoteEditXPObjectSourceEntityTypePage : Remote.CRRemoteChooseXPObjectSourceEntityTypePage<XPObjectSourceModel> {
            public CRRemoteEditXPObjectSourceEntityTypePage(Remote.ICRRemoteChooseXPObjectSourceEntityTypePageView view, IWizardRunnerContext context, ISolutionTypesProvider solutionTypesProvider, IConnectionStringsProvider connectionStringsProvider) : base(view, context, solutionTypesProvider, connectionStringsProvider) {
            }

            public override bool MoveNextEnabled {
                get { return false; }
            }

            public override bool FinishEnabled {
                get {
                    return View.EntityInfo != null;
                }
            }

            /// <summary>
            /// With no following page and Next disabled, Finish is the only way forward from this
            /// page.
            /// </summary>
            public override Type GetNextPageType() {
                return null;
            }
        }
    }
}
