namespace SOLMELIN.DevEx
{
    partial class frmReportLayouts
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraEditors.Controls.EditorButtonImageOptions editorButtonImageOptions1 = new DevExpress.XtraEditors.Controls.EditorButtonImageOptions();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmReportLayouts));
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject1 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject2 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject3 = new DevExpress.Utils.SerializableAppearanceObject();
            DevExpress.Utils.SerializableAppearanceObject serializableAppearanceObject4 = new DevExpress.Utils.SerializableAppearanceObject();
            this.gcSavedReports = new DevExpress.XtraGrid.GridControl();
            this.savedReportBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.gvSavedReports = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.colDelete = new DevExpress.XtraGrid.Columns.GridColumn();
            this.ricolDelete = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
            this.colID = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colReportType = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colReportID = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colReportName = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colUserGroup = new DevExpress.XtraGrid.Columns.GridColumn();
            this.titxtUpperCase = new DevExpress.XtraEditors.Repository.RepositoryItemTextEdit();
            this.colUserDescription = new DevExpress.XtraGrid.Columns.GridColumn();
            this.riMemoEdit = new DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit();
            this.colReportData = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colLinkedReportData = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colLastUpdatedTime = new DevExpress.XtraGrid.Columns.GridColumn();
            this.colLastUpdatedUser = new DevExpress.XtraGrid.Columns.GridColumn();
            this.txtReportName = new DevExpress.XtraEditors.TextEdit();
            this.layEditReport = new DevExpress.XtraLayout.LayoutControl();
            this.btnSaveAs = new DevExpress.XtraEditors.SimpleButton();
            this.txtID = new DevExpress.XtraEditors.TextEdit();
            this.btnCancel = new DevExpress.XtraEditors.SimpleButton();
            this.btnSave = new DevExpress.XtraEditors.SimpleButton();
            this.rchUserDescription = new DevExpress.XtraEditors.MemoEdit();
            this.txtUserGroup = new DevExpress.XtraEditors.TextEdit();
            this.txtReportID = new DevExpress.XtraEditors.TextEdit();
            this.Root = new DevExpress.XtraLayout.LayoutControlGroup();
            this.lcitxtReportID = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcitxtUserGroup = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcitxtReportName = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcirchUserDescription = new DevExpress.XtraLayout.LayoutControlItem();
            this.lbiBtnSave = new DevExpress.XtraLayout.LayoutControlItem();
            this.lciBtnCancel = new DevExpress.XtraLayout.LayoutControlItem();
            this.emptySpaceItem1 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.emptySpaceItem2 = new DevExpress.XtraLayout.EmptySpaceItem();
            this.lcitxtID = new DevExpress.XtraLayout.LayoutControlItem();
            this.lcibtnSaveAs = new DevExpress.XtraLayout.LayoutControlItem();
            this.dxErrorProvider1 = new DevExpress.XtraEditors.DXErrorProvider.DXErrorProvider(this.components);
            this.pnlInstructions = new DevExpress.XtraEditors.PanelControl();
            this.lblInstructions = new DevExpress.XtraEditors.LabelControl();
            this.behaviorManager1 = new DevExpress.Utils.Behaviors.BehaviorManager(this.components);
            this.toolbarFormManager1 = new DevExpress.XtraBars.ToolbarForm.ToolbarFormManager(this.components);
            this.barMenu = new DevExpress.XtraBars.Bar();
            this.tbSave = new DevExpress.XtraBars.BarButtonItem();
            this.barDockControlTop = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
            this.barDockControlRight = new DevExpress.XtraBars.BarDockControl();
            this.pnlAddNew = new DevExpress.XtraEditors.PanelControl();
            this.btnAddNew = new DevExpress.XtraEditors.SimpleButton();
            this.colLinkedReport2Data = new DevExpress.XtraGrid.Columns.GridColumn();
            ((System.ComponentModel.ISupportInitialize)(this.gcSavedReports)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.savedReportBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvSavedReports)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.ricolDelete)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.titxtUpperCase)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.riMemoEdit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtReportName.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.layEditReport)).BeginInit();
            this.layEditReport.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.txtID.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.rchUserDescription.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtUserGroup.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtReportID.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtReportID)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtUserGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtReportName)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcirchUserDescription)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lbiBtnSave)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBtnCancel)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtID)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcibtnSaveAs)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dxErrorProvider1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pnlInstructions)).BeginInit();
            this.pnlInstructions.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.behaviorManager1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.toolbarFormManager1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pnlAddNew)).BeginInit();
            this.pnlAddNew.SuspendLayout();
            this.SuspendLayout();
            // 
            // gcSavedReports
            // 
            this.gcSavedReports.DataSource = this.savedReportBindingSource;
            this.gcSavedReports.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gcSavedReports.Location = new System.Drawing.Point(0, 321);
            this.gcSavedReports.MainView = this.gvSavedReports;
            this.gcSavedReports.Name = "gcSavedReports";
            this.gcSavedReports.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
            this.ricolDelete,
            this.riMemoEdit,
            this.titxtUpperCase});
            this.gcSavedReports.Size = new System.Drawing.Size(1104, 328);
            this.gcSavedReports.TabIndex = 0;
            this.gcSavedReports.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gvSavedReports});
            // 
            // savedReportBindingSource
            // 
            this.savedReportBindingSource.DataSource = typeof(SavedReport);
            // 
            // gvSavedReports
            // 
            this.gvSavedReports.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colDelete,
            this.colID,
            this.colReportType,
            this.colReportID,
            this.colReportName,
            this.colUserGroup,
            this.colUserDescription,
            this.colReportData,
            this.colLinkedReportData,
            this.colLinkedReport2Data,
            this.colLastUpdatedTime,
            this.colLastUpdatedUser});
            this.gvSavedReports.GridControl = this.gcSavedReports;
            this.gvSavedReports.GroupCount = 2;
            this.gvSavedReports.Name = "gvSavedReports";
            this.gvSavedReports.OptionsBehavior.AutoExpandAllGroups = true;
            this.gvSavedReports.OptionsFind.AlwaysVisible = true;
            this.gvSavedReports.OptionsView.ShowGroupedColumns = true;
            this.gvSavedReports.OptionsView.ShowGroupPanel = false;
            this.gvSavedReports.SortInfo.AddRange(new DevExpress.XtraGrid.Columns.GridColumnSortInfo[] {
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.colReportType, DevExpress.Data.ColumnSortOrder.Ascending),
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.colUserGroup, DevExpress.Data.ColumnSortOrder.Descending),
            new DevExpress.XtraGrid.Columns.GridColumnSortInfo(this.colReportName, DevExpress.Data.ColumnSortOrder.Ascending)});
            this.gvSavedReports.InitNewRow += new DevExpress.XtraGrid.Views.Grid.InitNewRowEventHandler(this.gvSavedReports_InitNewRow);
            this.gvSavedReports.DoubleClick += new System.EventHandler(this.gvSavedReports_DoubleClick);
            // 
            // colDelete
            // 
            this.colDelete.ColumnEdit = this.ricolDelete;
            this.colDelete.Name = "colDelete";
            this.colDelete.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways;
            this.colDelete.ToolTip = "Delete this saved report";
            this.colDelete.Visible = true;
            this.colDelete.VisibleIndex = 0;
            this.colDelete.Width = 49;
            // 
            // ricolDelete
            // 
            this.ricolDelete.AutoHeight = false;
            editorButtonImageOptions1.Image = ((System.Drawing.Image)(resources.GetObject("editorButtonImageOptions1.Image")));
            this.ricolDelete.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, true, true, false, editorButtonImageOptions1, new DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), serializableAppearanceObject1, serializableAppearanceObject2, serializableAppearanceObject3, serializableAppearanceObject4, "Delete this saved report", null, null, DevExpress.Utils.ToolTipAnchor.Default)});
            this.ricolDelete.Name = "ricolDelete";
            this.ricolDelete.ButtonClick += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.ricolDelete_ButtonClick);
            // 
            // colID
            // 
            this.colID.FieldName = "ID";
            this.colID.Name = "colID";
            this.colID.OptionsColumn.AllowEdit = false;
            this.colID.OptionsColumn.ReadOnly = true;
            // 
            // colReportType
            // 
            this.colReportType.Caption = "Report Type";
            this.colReportType.FieldName = "ReportType";
            this.colReportType.Name = "colReportType";
            this.colReportType.OptionsColumn.AllowEdit = false;
            this.colReportType.OptionsColumn.ReadOnly = true;
            this.colReportType.Visible = true;
            this.colReportType.VisibleIndex = 1;
            this.colReportType.Width = 233;
            // 
            // colReportID
            // 
            this.colReportID.FieldName = "ReportID";
            this.colReportID.Name = "colReportID";
            this.colReportID.OptionsColumn.AllowEdit = false;
            this.colReportID.OptionsColumn.ReadOnly = true;
            // 
            // colReportName
            // 
            this.colReportName.FieldName = "ReportName";
            this.colReportName.Name = "colReportName";
            this.colReportName.Visible = true;
            this.colReportName.VisibleIndex = 2;
            this.colReportName.Width = 226;
            // 
            // colUserGroup
            // 
            this.colUserGroup.Caption = "Folder";
            this.colUserGroup.ColumnEdit = this.titxtUpperCase;
            this.colUserGroup.FieldName = "UserGroup";
            this.colUserGroup.Name = "colUserGroup";
            this.colUserGroup.Visible = true;
            this.colUserGroup.VisibleIndex = 3;
            this.colUserGroup.Width = 131;
            // 
            // titxtUpperCase
            // 
            this.titxtUpperCase.AutoHeight = false;
            this.titxtUpperCase.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
            this.titxtUpperCase.Name = "titxtUpperCase";
            // 
            // colUserDescription
            // 
            this.colUserDescription.ColumnEdit = this.riMemoEdit;
            this.colUserDescription.FieldName = "UserDescription";
            this.colUserDescription.Name = "colUserDescription";
            this.colUserDescription.Visible = true;
            this.colUserDescription.VisibleIndex = 4;
            this.colUserDescription.Width = 260;
            // 
            // riMemoEdit
            // 
            this.riMemoEdit.Name = "riMemoEdit";
            // 
            // colReportData
            // 
            this.colReportData.FieldName = "ReportData";
            this.colReportData.Name = "colReportData";
            this.colReportData.OptionsColumn.AllowEdit = false;
            this.colReportData.OptionsColumn.ReadOnly = true;
            // 
            // colLinkedReportData
            // 
            this.colLinkedReportData.Caption = "Linked Report Data";
            this.colLinkedReportData.FieldName = "LinkedReportData";
            this.colLinkedReportData.Name = "colLinkedReportData";
            this.colLinkedReportData.OptionsColumn.AllowEdit = false;
            this.colLinkedReportData.OptionsColumn.ReadOnly = true;
            // 
            // colLastUpdatedTime
            // 
            this.colLastUpdatedTime.FieldName = "LastUpdatedTime";
            this.colLastUpdatedTime.Name = "colLastUpdatedTime";
            this.colLastUpdatedTime.OptionsColumn.AllowEdit = false;
            this.colLastUpdatedTime.OptionsColumn.ReadOnly = true;
            this.colLastUpdatedTime.Visible = true;
            this.colLastUpdatedTime.VisibleIndex = 6;
            this.colLastUpdatedTime.Width = 98;
            // 
            // colLastUpdatedUser
            // 
            this.colLastUpdatedUser.FieldName = "LastUpdatedUser";
            this.colLastUpdatedUser.Name = "colLastUpdatedUser";
            this.colLastUpdatedUser.OptionsColumn.AllowEdit = false;
            this.colLastUpdatedUser.OptionsColumn.ReadOnly = true;
            this.colLastUpdatedUser.Visible = true;
            this.colLastUpdatedUser.VisibleIndex = 5;
            this.colLastUpdatedUser.Width = 86;
            // 
            // txtReportName
            // 
            this.txtReportName.Location = new System.Drawing.Point(87, 36);
            this.txtReportName.Name = "txtReportName";
            this.txtReportName.Size = new System.Drawing.Size(465, 20);
            this.txtReportName.StyleController = this.layEditReport;
            this.txtReportName.TabIndex = 0;
            // 
            // layEditReport
            // 
            this.layEditReport.Controls.Add(this.btnSaveAs);
            this.layEditReport.Controls.Add(this.txtID);
            this.layEditReport.Controls.Add(this.btnCancel);
            this.layEditReport.Controls.Add(this.btnSave);
            this.layEditReport.Controls.Add(this.rchUserDescription);
            this.layEditReport.Controls.Add(this.txtUserGroup);
            this.layEditReport.Controls.Add(this.txtReportID);
            this.layEditReport.Controls.Add(this.txtReportName);
            this.layEditReport.Dock = System.Windows.Forms.DockStyle.Top;
            this.layEditReport.Location = new System.Drawing.Point(0, 78);
            this.layEditReport.Name = "layEditReport";
            this.layEditReport.OptionsCustomizationForm.DesignTimeCustomizationFormPositionAndSize = new System.Drawing.Rectangle(2149, 504, 650, 400);
            this.layEditReport.Root = this.Root;
            this.layEditReport.Size = new System.Drawing.Size(1104, 243);
            this.layEditReport.TabIndex = 2;
            this.layEditReport.Text = "layoutControl1";
            // 
            // btnSaveAs
            // 
            this.btnSaveAs.Location = new System.Drawing.Point(871, 209);
            this.btnSaveAs.Name = "btnSaveAs";
            this.btnSaveAs.Size = new System.Drawing.Size(121, 22);
            this.btnSaveAs.StyleController = this.layEditReport;
            this.btnSaveAs.TabIndex = 7;
            this.btnSaveAs.Text = "Save As New";
            this.btnSaveAs.Click += new System.EventHandler(this.btnSaveAs_Click);
            // 
            // txtID
            // 
            this.txtID.Location = new System.Drawing.Point(358, 12);
            this.txtID.Name = "txtID";
            this.txtID.Properties.ReadOnly = true;
            this.txtID.Size = new System.Drawing.Size(194, 20);
            this.txtID.StyleController = this.layEditReport;
            this.txtID.TabIndex = 6;
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(755, 209);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(112, 22);
            this.btnCancel.StyleController = this.layEditReport;
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnSave
            // 
            this.btnSave.Location = new System.Drawing.Point(996, 209);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(96, 22);
            this.btnSave.StyleController = this.layEditReport;
            this.btnSave.TabIndex = 4;
            this.btnSave.Text = "Save";
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            // 
            // rchUserDescription
            // 
            this.rchUserDescription.EditValue = "";
            this.rchUserDescription.Location = new System.Drawing.Point(87, 84);
            this.rchUserDescription.Name = "rchUserDescription";
            this.rchUserDescription.Size = new System.Drawing.Size(1005, 121);
            this.rchUserDescription.StyleController = this.layEditReport;
            this.rchUserDescription.TabIndex = 2;
            // 
            // txtUserGroup
            // 
            this.txtUserGroup.Location = new System.Drawing.Point(87, 60);
            this.txtUserGroup.Name = "txtUserGroup";
            this.txtUserGroup.Properties.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
            this.txtUserGroup.Size = new System.Drawing.Size(465, 20);
            this.txtUserGroup.StyleController = this.layEditReport;
            this.txtUserGroup.TabIndex = 1;
            // 
            // txtReportID
            // 
            this.txtReportID.Location = new System.Drawing.Point(87, 12);
            this.txtReportID.Name = "txtReportID";
            this.txtReportID.Size = new System.Drawing.Size(192, 20);
            this.txtReportID.StyleController = this.layEditReport;
            this.txtReportID.TabIndex = 3;
            // 
            // Root
            // 
            this.Root.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.True;
            this.Root.GroupBordersVisible = false;
            this.Root.Items.AddRange(new DevExpress.XtraLayout.BaseLayoutItem[] {
            this.lcitxtReportID,
            this.lcitxtUserGroup,
            this.lcitxtReportName,
            this.lcirchUserDescription,
            this.lbiBtnSave,
            this.lciBtnCancel,
            this.emptySpaceItem1,
            this.emptySpaceItem2,
            this.lcitxtID,
            this.lcibtnSaveAs});
            this.Root.Name = "Root";
            this.Root.Size = new System.Drawing.Size(1104, 243);
            this.Root.TextVisible = false;
            // 
            // lcitxtReportID
            // 
            this.lcitxtReportID.Control = this.txtReportID;
            this.lcitxtReportID.Location = new System.Drawing.Point(0, 0);
            this.lcitxtReportID.Name = "lcitxtReportID";
            this.lcitxtReportID.Size = new System.Drawing.Size(271, 24);
            this.lcitxtReportID.Text = "Report ID";
            this.lcitxtReportID.TextSize = new System.Drawing.Size(63, 13);
            // 
            // lcitxtUserGroup
            // 
            this.lcitxtUserGroup.Control = this.txtUserGroup;
            this.lcitxtUserGroup.Location = new System.Drawing.Point(0, 48);
            this.lcitxtUserGroup.Name = "lcitxtUserGroup";
            this.lcitxtUserGroup.Size = new System.Drawing.Size(544, 24);
            this.lcitxtUserGroup.Text = "Folder";
            this.lcitxtUserGroup.TextSize = new System.Drawing.Size(63, 13);
            // 
            // lcitxtReportName
            // 
            this.lcitxtReportName.Control = this.txtReportName;
            this.lcitxtReportName.Location = new System.Drawing.Point(0, 24);
            this.lcitxtReportName.Name = "lcitxtReportName";
            this.lcitxtReportName.Size = new System.Drawing.Size(544, 24);
            this.lcitxtReportName.Text = "Report Name";
            this.lcitxtReportName.TextSize = new System.Drawing.Size(63, 13);
            // 
            // lcirchUserDescription
            // 
            this.lcirchUserDescription.Control = this.rchUserDescription;
            this.lcirchUserDescription.Location = new System.Drawing.Point(0, 72);
            this.lcirchUserDescription.Name = "lcirchUserDescription";
            this.lcirchUserDescription.Size = new System.Drawing.Size(1084, 125);
            this.lcirchUserDescription.Text = "Description";
            this.lcirchUserDescription.TextSize = new System.Drawing.Size(63, 13);
            // 
            // lbiBtnSave
            // 
            this.lbiBtnSave.Control = this.btnSave;
            this.lbiBtnSave.Location = new System.Drawing.Point(984, 197);
            this.lbiBtnSave.Name = "lbiBtnSave";
            this.lbiBtnSave.Size = new System.Drawing.Size(100, 26);
            this.lbiBtnSave.TextSize = new System.Drawing.Size(0, 0);
            this.lbiBtnSave.TextVisible = false;
            // 
            // lciBtnCancel
            // 
            this.lciBtnCancel.Control = this.btnCancel;
            this.lciBtnCancel.Location = new System.Drawing.Point(743, 197);
            this.lciBtnCancel.Name = "lciBtnCancel";
            this.lciBtnCancel.Size = new System.Drawing.Size(116, 26);
            this.lciBtnCancel.TextSize = new System.Drawing.Size(0, 0);
            this.lciBtnCancel.TextVisible = false;
            // 
            // emptySpaceItem1
            // 
            this.emptySpaceItem1.AllowHotTrack = false;
            this.emptySpaceItem1.Location = new System.Drawing.Point(0, 197);
            this.emptySpaceItem1.Name = "emptySpaceItem1";
            this.emptySpaceItem1.Size = new System.Drawing.Size(743, 26);
            this.emptySpaceItem1.TextSize = new System.Drawing.Size(0, 0);
            // 
            // emptySpaceItem2
            // 
            this.emptySpaceItem2.AllowHotTrack = false;
            this.emptySpaceItem2.Location = new System.Drawing.Point(544, 0);
            this.emptySpaceItem2.Name = "emptySpaceItem2";
            this.emptySpaceItem2.Size = new System.Drawing.Size(540, 72);
            this.emptySpaceItem2.TextSize = new System.Drawing.Size(0, 0);
            // 
            // lcitxtID
            // 
            this.lcitxtID.Control = this.txtID;
            this.lcitxtID.Location = new System.Drawing.Point(271, 0);
            this.lcitxtID.Name = "lcitxtID";
            this.lcitxtID.Size = new System.Drawing.Size(273, 24);
            this.lcitxtID.Text = "ID";
            this.lcitxtID.TextSize = new System.Drawing.Size(63, 13);
            this.lcitxtID.Visibility = DevExpress.XtraLayout.Utils.LayoutVisibility.Never;
            // 
            // lcibtnSaveAs
            // 
            this.lcibtnSaveAs.Control = this.btnSaveAs;
            this.lcibtnSaveAs.Location = new System.Drawing.Point(859, 197);
            this.lcibtnSaveAs.Name = "lcibtnSaveAs";
            this.lcibtnSaveAs.Size = new System.Drawing.Size(125, 26);
            this.lcibtnSaveAs.TextSize = new System.Drawing.Size(0, 0);
            this.lcibtnSaveAs.TextVisible = false;
            // 
            // dxErrorProvider1
            // 
            this.dxErrorProvider1.ContainerControl = this;
            // 
            // pnlInstructions
            // 
            this.pnlInstructions.Controls.Add(this.lblInstructions);
            this.pnlInstructions.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlInstructions.Location = new System.Drawing.Point(0, 28);
            this.pnlInstructions.Name = "pnlInstructions";
            this.pnlInstructions.Size = new System.Drawing.Size(1104, 50);
            this.pnlInstructions.TabIndex = 3;
            // 
            // lblInstructions
            // 
            this.lblInstructions.Appearance.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.lblInstructions.Appearance.Options.UseFont = true;
            this.lblInstructions.Location = new System.Drawing.Point(5, 6);
            this.lblInstructions.Name = "lblInstructions";
            this.lblInstructions.Size = new System.Drawing.Size(396, 13);
            this.lblInstructions.TabIndex = 0;
            this.lblInstructions.Text = "DoubleClick on a saved report to use a previously saved report format";
            // 
            // toolbarFormManager1
            // 
            this.toolbarFormManager1.Bars.AddRange(new DevExpress.XtraBars.Bar[] {
            this.barMenu});
            this.toolbarFormManager1.DockControls.Add(this.barDockControlTop);
            this.toolbarFormManager1.DockControls.Add(this.barDockControlBottom);
            this.toolbarFormManager1.DockControls.Add(this.barDockControlLeft);
            this.toolbarFormManager1.DockControls.Add(this.barDockControlRight);
            this.toolbarFormManager1.Form = this;
            this.toolbarFormManager1.Items.AddRange(new DevExpress.XtraBars.BarItem[] {
            this.tbSave});
            this.toolbarFormManager1.MaxItemId = 1;
            // 
            // barMenu
            // 
            this.barMenu.BarName = "Custom 2";
            this.barMenu.DockCol = 0;
            this.barMenu.DockRow = 0;
            this.barMenu.DockStyle = DevExpress.XtraBars.BarDockStyle.Top;
            this.barMenu.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
            new DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, this.tbSave, DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph)});
            this.barMenu.Text = "Custom 2";
            this.barMenu.Visible = false;
            // 
            // tbSave
            // 
            this.tbSave.Border = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
            this.tbSave.Caption = "Save";
            this.tbSave.Id = 0;
            this.tbSave.ImageOptions.Image = ((System.Drawing.Image)(resources.GetObject("tbSave.ImageOptions.Image")));
            this.tbSave.ImageOptions.LargeImage = ((System.Drawing.Image)(resources.GetObject("tbSave.ImageOptions.LargeImage")));
            this.tbSave.Name = "tbSave";
            this.tbSave.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.tbSave_ItemClick);
            // 
            // barDockControlTop
            // 
            this.barDockControlTop.CausesValidation = false;
            this.barDockControlTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.barDockControlTop.Location = new System.Drawing.Point(0, 0);
            this.barDockControlTop.Manager = this.toolbarFormManager1;
            this.barDockControlTop.Size = new System.Drawing.Size(1104, 28);
            // 
            // barDockControlBottom
            // 
            this.barDockControlBottom.CausesValidation = false;
            this.barDockControlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.barDockControlBottom.Location = new System.Drawing.Point(0, 649);
            this.barDockControlBottom.Manager = this.toolbarFormManager1;
            this.barDockControlBottom.Size = new System.Drawing.Size(1104, 0);
            // 
            // barDockControlLeft
            // 
            this.barDockControlLeft.CausesValidation = false;
            this.barDockControlLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.barDockControlLeft.Location = new System.Drawing.Point(0, 28);
            this.barDockControlLeft.Manager = this.toolbarFormManager1;
            this.barDockControlLeft.Size = new System.Drawing.Size(0, 621);
            // 
            // barDockControlRight
            // 
            this.barDockControlRight.CausesValidation = false;
            this.barDockControlRight.Dock = System.Windows.Forms.DockStyle.Right;
            this.barDockControlRight.Location = new System.Drawing.Point(1104, 28);
            this.barDockControlRight.Manager = this.toolbarFormManager1;
            this.barDockControlRight.Size = new System.Drawing.Size(0, 621);
            // 
            // pnlAddNew
            // 
            this.pnlAddNew.Controls.Add(this.btnAddNew);
            this.pnlAddNew.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlAddNew.Location = new System.Drawing.Point(0, 625);
            this.pnlAddNew.Name = "pnlAddNew";
            this.pnlAddNew.Size = new System.Drawing.Size(1104, 24);
            this.pnlAddNew.TabIndex = 8;
            this.pnlAddNew.Visible = false;
            // 
            // btnAddNew
            // 
            this.btnAddNew.Location = new System.Drawing.Point(1017, 1);
            this.btnAddNew.Name = "btnAddNew";
            this.btnAddNew.Size = new System.Drawing.Size(75, 23);
            this.btnAddNew.TabIndex = 0;
            this.btnAddNew.Text = "Add New";
            this.btnAddNew.Click += new System.EventHandler(this.btnAddNew_Click);
            // 
            // colLinkedReport2Data
            // 
            this.colLinkedReport2Data.Caption = "Linked Report 2 Data";
            this.colLinkedReport2Data.FieldName = "LinkedReport2Data";
            this.colLinkedReport2Data.Name = "colLinkedReport2Data";
            this.colLinkedReport2Data.OptionsColumn.AllowEdit = false;
            this.colLinkedReport2Data.OptionsColumn.ReadOnly = true;
            // 
            // frmReportLayouts
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1104, 649);
            this.Controls.Add(this.pnlAddNew);
            this.Controls.Add(this.gcSavedReports);
            this.Controls.Add(this.layEditReport);
            this.Controls.Add(this.pnlInstructions);
            this.Controls.Add(this.barDockControlLeft);
            this.Controls.Add(this.barDockControlRight);
            this.Controls.Add(this.barDockControlBottom);
            this.Controls.Add(this.barDockControlTop);
            this.Name = "frmReportLayouts";
            this.Text = "Reports Layouts";
            this.Load += new System.EventHandler(this.frmReportLayouts_Load);
            ((System.ComponentModel.ISupportInitialize)(this.gcSavedReports)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.savedReportBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gvSavedReports)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.ricolDelete)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.titxtUpperCase)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.riMemoEdit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtReportName.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.layEditReport)).EndInit();
            this.layEditReport.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.txtID.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.rchUserDescription.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtUserGroup.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtReportID.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Root)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtReportID)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtUserGroup)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtReportName)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcirchUserDescription)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lbiBtnSave)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lciBtnCancel)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.emptySpaceItem2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcitxtID)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.lcibtnSaveAs)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dxErrorProvider1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pnlInstructions)).EndInit();
            this.pnlInstructions.ResumeLayout(false);
            this.pnlInstructions.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.behaviorManager1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.toolbarFormManager1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pnlAddNew)).EndInit();
            this.pnlAddNew.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private DevExpress.XtraGrid.GridControl gcSavedReports;
        private System.Windows.Forms.BindingSource savedReportBindingSource;
        private DevExpress.XtraGrid.Views.Grid.GridView gvSavedReports;
        private DevExpress.XtraGrid.Columns.GridColumn colID;
        private DevExpress.XtraGrid.Columns.GridColumn colReportID;
        private DevExpress.XtraGrid.Columns.GridColumn colReportName;
        private DevExpress.XtraGrid.Columns.GridColumn colUserGroup;
        private DevExpress.XtraGrid.Columns.GridColumn colUserDescription;
        private DevExpress.XtraGrid.Columns.GridColumn colReportData;
        private DevExpress.XtraGrid.Columns.GridColumn colLastUpdatedTime;
        private DevExpress.XtraGrid.Columns.GridColumn colLastUpdatedUser;
        private DevExpress.XtraEditors.TextEdit txtReportName;
        private DevExpress.XtraLayout.LayoutControl layEditReport;
        private DevExpress.XtraEditors.SimpleButton btnCancel;
        private DevExpress.XtraEditors.SimpleButton btnSave;
        private DevExpress.XtraEditors.MemoEdit rchUserDescription;
        private DevExpress.XtraEditors.TextEdit txtUserGroup;
        private DevExpress.XtraEditors.TextEdit txtReportID;
        private DevExpress.XtraLayout.LayoutControlGroup Root;
        private DevExpress.XtraLayout.LayoutControlItem lcitxtReportID;
        private DevExpress.XtraLayout.LayoutControlItem lcitxtUserGroup;
        private DevExpress.XtraLayout.LayoutControlItem lcitxtReportName;
        private DevExpress.XtraLayout.LayoutControlItem lcirchUserDescription;
        private DevExpress.XtraLayout.LayoutControlItem lbiBtnSave;
        private DevExpress.XtraLayout.LayoutControlItem lciBtnCancel;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem1;
        private DevExpress.XtraLayout.EmptySpaceItem emptySpaceItem2;
        private DevExpress.XtraEditors.TextEdit txtID;
        private DevExpress.XtraLayout.LayoutControlItem lcitxtID;
        private DevExpress.XtraEditors.DXErrorProvider.DXErrorProvider dxErrorProvider1;
        private DevExpress.XtraGrid.Columns.GridColumn colDelete;
        private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit ricolDelete;
        private DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit riMemoEdit;
        private DevExpress.XtraEditors.PanelControl pnlInstructions;
        private DevExpress.XtraEditors.LabelControl lblInstructions;
        private DevExpress.Utils.Behaviors.BehaviorManager behaviorManager1;
        private DevExpress.XtraEditors.SimpleButton btnSaveAs;
        private DevExpress.XtraLayout.LayoutControlItem lcibtnSaveAs;
        private DevExpress.XtraBars.ToolbarForm.ToolbarFormManager toolbarFormManager1;
        private DevExpress.XtraBars.Bar barMenu;
        private DevExpress.XtraBars.BarDockControl barDockControlTop;
        private DevExpress.XtraBars.BarDockControl barDockControlBottom;
        private DevExpress.XtraBars.BarDockControl barDockControlLeft;
        private DevExpress.XtraBars.BarDockControl barDockControlRight;
        private DevExpress.XtraBars.BarButtonItem tbSave;
        private DevExpress.XtraGrid.Columns.GridColumn colReportType;
        private DevExpress.XtraEditors.Repository.RepositoryItemTextEdit titxtUpperCase;
        private DevExpress.XtraGrid.Columns.GridColumn colLinkedReportData;
        private DevExpress.XtraEditors.PanelControl pnlAddNew;
        private DevExpress.XtraEditors.SimpleButton btnAddNew;
        private DevExpress.XtraGrid.Columns.GridColumn colLinkedReport2Data;
    }
}
