/*
 * Shows the saved report layouts for one report ID in a grid and lets the caller pick one, save
 * the current layout, or maintain the list, depending on the mode string. The caller sets the
 * public this* fields before showing the form. Load fills a DataTable from thisSavedReport and
 * binds the grid to it. The handlers edit grid rows, and UpdateDatabase then writes the table's
 * pending changes back through SavedReport. The chosen or saved record is copied into
 * thisSavedReport. thisCancelEdit tells the caller, after the form closes, whether that record is
 * meaningful.
 */
using DevExpress.Utils;
using DevExpress.XtraBars.ToolbarForm;
using DevExpress.XtraEditors;
using SOLMELIN;
using System;
using System.Data;
using System.Windows.Forms;

namespace SOLMELIN.DevEx
{
    public partial class frmReportLayouts : XtraForm
    {
        /// <summary>
        /// Selects the behaviour: "Select" picks a layout, "AddUpdate" saves one, and any other
        /// value maintains the list. Only "MaintainAll" is tested by name elsewhere, to defer
        /// deletes.
        /// </summary>
        public string thisMode;
        /// <summary>
        /// Connection passed unchanged to every SavedReport load, AddUpdate and Delete call made
        /// here.
        /// </summary>
        public string thisConn;
        public string thisUserID;
        /// <summary>
        /// The four flags are passed straight to GetDataTableByReportID to filter which rows are
        /// loaded.
        /// </summary>
        public bool thisIncludeSystemReports;
        public bool thisTemplatesOnly;
        public bool thisRTFOnly;
        public bool thisDashboardsOnly;
        /// <summary>
        /// Only read in "Select" mode, to show the Add New panel that is hidden by default.
        /// </summary>
        public bool thisShowAddNewOnList;

        /// <summary>
        /// Acts as both input and output. Its ReportID, ReportType, ID and layout data seed the
        /// form, and its fields are overwritten with the chosen or saved row.
        /// </summary>
        public SavedReport thisSavedReport = new SavedReport();
        /// <summary>
        /// Starts true, so closing the window any other way reports a cancel. Only a select, a
        /// save, Add New or the toolbar Save set it false before closing.
        /// </summary>
        public bool thisCancelEdit = true;

        /// <summary>
        /// The grid's data source after Load. Its row states (Added, Modified, Deleted) are what
        /// UpdateDatabase turns into database calls.
        /// </summary>
        private DataTable dtSavedReport;

        public frmReportLayouts()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs once on load: fetches the rows, then shapes the form for the mode. The "AddUpdate"
        /// branch also focuses the grid row matching thisSavedReport.ID.
        /// </summary>
        private void frmReportLayouts_Load(object sender, EventArgs e)
        {
            // Rows are limited to thisSavedReport.ReportID, so the list shows only layouts for the
            // report the caller passed in.
            dtSavedReport = thisSavedReport.GetDataTableByReportID(thisConn, thisSavedReport.ReportID, thisIncludeSystemReports, thisTemplatesOnly, thisRTFOnly, thisDashboardsOnly);
            // Replaces the binding source set in the designer with the raw table, so grid edits
            // land in dtSavedReport and GetChanges can see them.
            gcSavedReports.DataSource = dtSavedReport;

            // In both selecting and saving, the grid is reference only. Name, folder and
            // description become read-only, and the type column is hidden because every row shares
            // the caller's report.
            if (thisMode == "Select" || thisMode == "AddUpdate")
            {
                colReportName.OptionsColumn.ReadOnly = true;
                colUserGroup.OptionsColumn.ReadOnly = true;
                colUserDescription.OptionsColumn.ReadOnly = true;
                colReportName.OptionsColumn.AllowEdit = false;
                colUserGroup.OptionsColumn.AllowEdit = false;
                colUserDescription.OptionsColumn.AllowEdit = false;
                colReportType.Visible = false;
                this.Text = "Report Layout - " + thisSavedReport.ReportType;
            }

            // "Select" hides the edit panel entirely, and selection then happens through the grid
            // double-click handler.
            if (thisMode == "Select")
            {
                layEditReport.Visible = false;
                lblInstructions.Text = "Double Click to select an existing saved report layout";
                if (thisShowAddNewOnList)
                {
                    pnlAddNew.Visible = true;
                    lblInstructions.Text += " or click the Add New Button to a new report";
                }
            }
            else if (thisMode == "AddUpdate")
            {
                // Delete is hidden, so in this mode only the edit panel changes rows.
                lblInstructions.Text = "Save the selected report layout for future use. You can organise the saved reports into Folders (eg. One per Department or User)" + Environment.NewLine + "The list shown below is for reference and shows the existing saved report layouts for this type of report";
                colDelete.Visible = false;
                // A positive ID means the caller's layout was saved before. It only counts if the
                // row is actually in the loaded table; otherwise the ID is reset to 0 and Save
                // inserts a new row.
                if (thisSavedReport.ID > 0)
                {
                    // LocateByValue returns a negative handle when no row has this ID, which the
                    // next check relies on.
                    gvSavedReports.FocusedRowHandle = gvSavedReports.LocateByValue(colID.FieldName, thisSavedReport.ID);
                    if (gvSavedReports.FocusedRowHandle < 0)
                    {
                        thisSavedReport.ID = 0;
                        // Save As New is pointless without an existing row, so its content is
                        // hidden.
                        lcibtnSaveAs.ContentVisible = false;
                    }
                    else
                    {
                        btnSave.Text = "Update";
                        lblInstructions.Text += Environment.NewLine + " You can update the existing saved report or copy to a new version of this by using the Save As New button";
                    }
                }
                else
                {
                    lcibtnSaveAs.ContentVisible = false;
                }
                txtID.Text = thisSavedReport.ID.ToString();
                txtReportID.Text = thisSavedReport.ReportID;
                // A new layout with no name defaults to the report type, which keeps the
                // required-name check in btnSave_Click from failing on first save.
                if (String.IsNullOrEmpty(thisSavedReport.ReportName))
                    txtReportName.Text = thisSavedReport.ReportType;
                else
                    txtReportName.Text = thisSavedReport.ReportName;
                txtUserGroup.Text = thisSavedReport.UserGroup;
                rchUserDescription.Text = thisSavedReport.UserDescription;
            }
            else
            {
                // Maintenance mode edits directly in the grid cells, whose editing was not
                // disabled above. The toolbar Save button persists those changes.
                layEditReport.Visible = false;
                lblInstructions.Text = "Delete, or update the Report name, folder and description for existing reports" + Environment.NewLine + "Click the Save toolbar button when done";
                EnableDisableEditFields(false);
                barMenu.Visible = true;
            }
        }

        /// <summary>
        /// Copies the double-clicked row into thisSavedReport. In "Select" this ends the form; in
        /// other non-AddUpdate modes it loads the edit fields instead.
        /// </summary>
        private void gvSavedReports_DoubleClick(object sender, EventArgs e)
        {
            if (thisMode == "AddUpdate") return;

            // CalcHitInfo is used so a double click on the header, group row or find panel does
            // nothing; only a data row or cell counts.
            DevExpress.Utils.DXMouseEventArgs ea = e as DevExpress.Utils.DXMouseEventArgs;
            DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo info = gvSavedReports.CalcHitInfo(ea.Location);

            if ((info.InRow || info.InRowCell) && gvSavedReports.SelectedRowsCount == 1)
            {
                // GetRowCellValue returns null when there is no valid focused row, so this skips
                // the copy in that case. A DBNull value still passes and is handled below.
                if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData.FieldName) != null)
                {
                    thisSavedReport.ID = (int)gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colID);
                    thisSavedReport.ReportID = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportID).ToString();
                    thisSavedReport.ReportName = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportName).ToString();
                    thisSavedReport.UserGroup = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colUserGroup).ToString();
                    thisSavedReport.UserDescription = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colUserDescription).ToString();
                    // The three layout blobs may be DBNull in the table. Each is mapped to a null
                    // array before assignment, because casting DBNull to byte[] would throw.
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData.FieldName) is DBNull)
                        thisSavedReport.ReportData = null;
                    else
                        thisSavedReport.ReportData = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData.FieldName);
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData.FieldName) is DBNull)
                        thisSavedReport.LinkedReportData = null;
                    else
                        thisSavedReport.LinkedReportData = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData.FieldName);
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data.FieldName) is DBNull)
                        thisSavedReport.LinkedReport2Data = null;
                    else
                        thisSavedReport.LinkedReport2Data = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data.FieldName);

                    if (thisMode == "Select")
                    {
                        thisCancelEdit = false;
                        this.Close();
                    }
                    else
                    {
                        txtID.Text = thisSavedReport.ID.ToString();
                        txtReportID.Text = thisSavedReport.ReportID;
                        txtReportName.Text = thisSavedReport.ReportName;
                        txtUserGroup.Text = thisSavedReport.UserGroup;
                        rchUserDescription.Text = thisSavedReport.UserDescription;
                        EnableDisableEditFields(true);
                    }
                }
            }
        }

        /// <summary>
        /// Saves the edit-panel values. The name is the only required field; an empty name sets an
        /// error on the text box and nothing is written.
        /// </summary>
        private void btnSave_Click(object sender, EventArgs e)
        {
            dxErrorProvider1.ClearErrors();
            if (String.IsNullOrEmpty(txtReportName.Text))
            {
                dxErrorProvider1.SetError(txtReportName, "Please enter the name of the report");
            }

            if (!dxErrorProvider1.HasErrors)
            {
                if (thisMode == "AddUpdate")
                {
                    // Existing record: overwrite the focused row, which Load focused by ID. The
                    // new values then reach the database as a Modified row.
                    if (thisSavedReport.ID > 0)
                    {

                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colID, txtID.Text);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportID, txtReportID.Text);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportName, txtReportName.Text.Trim());
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colUserGroup, txtUserGroup.Text.Trim());
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colUserDescription, rchUserDescription.Text);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData, thisSavedReport.ReportData);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData, thisSavedReport.LinkedReportData);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data, thisSavedReport.LinkedReport2Data);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLastUpdatedTime, DateTime.Now);
                        gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLastUpdatedUser, thisUserID);
                    }
                    else
                    {
                        // New record, either because the ID is 0 or because Save As New reset it.
                        // AddNewRow raises InitNewRow, which fills the row from the edit fields,
                        // so the database call below sees an Added row.
                        gvSavedReports.AddNewRow();
                    }
                    // UpdateDatabase returns the ID for an inserted row. For an update it returns
                    // 0, so the ID is read back from the focused row instead. For example, an
                    // update of ID 12 returns 0, and 12 is re-read from the row.
                    int newID = UpdateDatabase();
                    if (newID > 0)
                        thisSavedReport.ID = newID;
                    else
                        thisSavedReport.ID = (int)gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colID);
                    // The saved row, not the text boxes, is copied back, so the caller gets the
                    // trimmed name and folder as stored.
                    thisSavedReport.ReportID = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportID).ToString();
                    thisSavedReport.ReportName = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportName).ToString();
                    thisSavedReport.UserGroup = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colUserGroup).ToString();
                    thisSavedReport.UserDescription = gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colUserDescription).ToString();
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData.FieldName) is DBNull)
                        thisSavedReport.ReportData = null;
                    else
                        thisSavedReport.ReportData = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData.FieldName);
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData.FieldName) is DBNull)
                        thisSavedReport.LinkedReportData = null;
                    else
                        thisSavedReport.LinkedReportData = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData.FieldName);
                    if (gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data.FieldName) is DBNull)
                        thisSavedReport.LinkedReport2Data = null;
                    else
                        thisSavedReport.LinkedReport2Data = (byte[])gvSavedReports.GetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data.FieldName);

                    thisCancelEdit = false;
                    this.Close();
                }
                else
                {
                    // Non-AddUpdate path: refocuses the row that the double click loaded, by the
                    // ID stored in thisSavedReport, before overwriting its cells.
                    gvSavedReports.FocusedRowHandle = gvSavedReports.LocateByValue(colID.FieldName, thisSavedReport.ID);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportID, txtReportID.Text);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportName, txtReportName.Text.Trim());
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colUserGroup, txtUserGroup.Text.Trim());
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colUserDescription, rchUserDescription.Text);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colReportData, thisSavedReport.ReportData);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReportData, thisSavedReport.LinkedReportData);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLinkedReport2Data, thisSavedReport.LinkedReport2Data);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLastUpdatedTime, DateTime.Now);
                    gvSavedReports.SetRowCellValue(gvSavedReports.FocusedRowHandle, colLastUpdatedUser, thisUserID);

                    UpdateDatabase();

                    // After saving, the fields and the layout blobs are cleared and the editors
                    // are disabled, so a later save cannot reuse the previous row's data.
                    txtReportID.Text = null;
                    txtReportName.Text = null;
                    txtUserGroup.Text = null;
                    rchUserDescription.Text = null;
                    thisSavedReport.ReportData = null;
                    thisSavedReport.LinkedReportData = null;
                    thisSavedReport.LinkedReport2Data = null;
                    EnableDisableEditFields(false);
                }

            }
        }

        /// <summary>
        /// Forces the insert path of btnSave_Click, so the original record stays as it was and the
        /// edited values become a new record. A failed name check leaves ID at 0.
        /// </summary>
        private void btnSaveAs_Click(object sender, EventArgs e)
        {
            thisSavedReport.ID = 0;
            btnSave_Click(null, null);
        }

        private void EnableDisableEditFields(bool pEnable)
        {
            txtReportID.Enabled = pEnable;
            txtReportName.Enabled = pEnable;
            txtUserGroup.Enabled = pEnable;
            rchUserDescription.Enabled = pEnable;
        }

        /// <summary>
        /// Raised by AddNewRow in btnSave_Click. The ID of 0 is a placeholder, because
        /// UpdateDatabase sends 0 for Added rows regardless.
        /// </summary>
        private void gvSavedReports_InitNewRow(object sender, DevExpress.XtraGrid.Views.Grid.InitNewRowEventArgs e)
        {
            gvSavedReports.SetRowCellValue(e.RowHandle, colID, 0);
            gvSavedReports.SetRowCellValue(e.RowHandle, colReportID, txtReportID.Text);
            gvSavedReports.SetRowCellValue(e.RowHandle, colReportName, txtReportName.Text.Trim());
            gvSavedReports.SetRowCellValue(e.RowHandle, colUserGroup, txtUserGroup.Text.Trim());
            gvSavedReports.SetRowCellValue(e.RowHandle, colUserDescription, rchUserDescription.Text);
            gvSavedReports.SetRowCellValue(e.RowHandle, colReportData, thisSavedReport.ReportData);
            gvSavedReports.SetRowCellValue(e.RowHandle, colLinkedReportData, thisSavedReport.LinkedReportData);
            gvSavedReports.SetRowCellValue(e.RowHandle, colLinkedReport2Data, thisSavedReport.LinkedReport2Data);
            gvSavedReports.SetRowCellValue(e.RowHandle, colLastUpdatedTime, DateTime.Now);
            gvSavedReports.SetRowCellValue(e.RowHandle, colLastUpdatedUser, thisUserID);
        }

        /// <summary>
        /// Commits pending grid edits, then walks only the changed rows of dtSavedReport. Deleted
        /// rows go to Delete; Added and Modified rows go to AddUpdate. It returns 0 unless a row
        /// was added, and with several added rows the last one's ID wins.
        /// </summary>
        private int UpdateDatabase()
        {
            int newReportID = 0;
            // If form validation fails, nothing is written and 0 is returned, which btnSave_Click
            // treats like an update.
            if (!this.Validate()) return newReportID;

            // CloseEditor and UpdateCurrentRow push the active cell's value into the DataTable;
            // without them, the last edit would be missing from GetChanges.
            gvSavedReports.CloseEditor();
            gvSavedReports.UpdateCurrentRow();
            DataTable dtSavedreportOnlyChanges = dtSavedReport.GetChanges();
            // GetChanges returns null when nothing changed, so both checks are needed before
            // iterating.
            if (dtSavedreportOnlyChanges != null && dtSavedreportOnlyChanges.Rows.Count > 0)
            {
                foreach (DataRow dr in dtSavedreportOnlyChanges.Rows)
                {
                    SavedReport thisReport = new SavedReport();
                    if (dr.RowState == DataRowState.Deleted)
                    {
                        // A deleted row's current values cannot be read, so the ID comes from the
                        // Original version.
                        thisReport.ID = (int)dr["ID", DataRowVersion.Original];
                        thisReport.Delete(thisConn);
                    }
                    else if (dr.RowState == DataRowState.Added || dr.RowState == DataRowState.Modified)
                    {
                        if (dr.RowState == DataRowState.Added)
                            thisReport.ID = 0;
                        else
                            thisReport.ID = (int)dr["ID"];
                        thisReport.ReportID = dr["ReportID"].ToString();
                        thisReport.ReportName = dr["ReportName"].ToString().Trim();
                        thisReport.UserGroup = dr["UserGroup"].ToString().Trim();
                        thisReport.UserDescription = dr["UserDescription"].ToString();
                        thisReport.LastUpdatedTime = DateTime.Now;
                        thisReport.LastUpdatedUser = thisUserID;
                        if (dr["ReportData"] is DBNull)
                            thisReport.ReportData = null;
                        else
                            thisReport.ReportData = (byte[])dr["ReportData"];
                        if (dr["LinkedReportData"] is DBNull)
                            thisReport.LinkedReportData = null;
                        else
                            thisReport.LinkedReportData = (byte[])dr["LinkedReportData"];
                        if (dr["LinkedReport2Data"] is DBNull)
                            thisReport.LinkedReport2Data = null;
                        else
                            thisReport.LinkedReport2Data = (byte[])dr["LinkedReport2Data"];
                        thisReport.AddUpdate(thisConn, thisUserID);
                        // The ID is read from thisReport after AddUpdate, so this gives the
                        // inserted record's ID only if AddUpdate sets it on the object.
                        if (dr.RowState == DataRowState.Added)
                            newReportID = thisReport.ID;
                    }
                }
                // Resets every row to Unchanged so the same changes are not sent again on the next
                // call. It is not reached if a database call throws, leaving the changes pending.
                dtSavedReport.AcceptChanges();
            }
            return newReportID;
        }

        /// <summary>
        /// Marks the focused row deleted. Outside "MaintainAll" it is removed from the database at
        /// once; in "MaintainAll" it waits for the toolbar Save.
        /// </summary>
        private void ricolDelete_ButtonClick(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
        {
            gvSavedReports.DeleteRow(gvSavedReports.FocusedRowHandle);
            if (thisMode != "MaintainAll")
                UpdateDatabase();
        }

        /// <summary>
        /// In "AddUpdate" this closes with thisCancelEdit true. Otherwise it only abandons the
        /// loaded edit, clearing and disabling the fields as after a save.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            if (thisMode == "AddUpdate")
            {
                thisCancelEdit = true;
                this.Close();
            }
            else
            {
                txtReportID.Text = null;
                txtReportName.Text = null;
                txtUserGroup.Text = null;
                rchUserDescription.Text = null;
                thisSavedReport.ReportData = null;
                thisSavedReport.LinkedReportData = null;
                thisSavedReport.LinkedReport2Data = null;
                EnableDisableEditFields(false);
            }
        }

        /// <summary>
        /// Writes all pending grid edits and deletes in one pass, then closes as not cancelled.
        /// thisSavedReport is not updated here.
        /// </summary>
        private void tbSave_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            UpdateDatabase();
            thisCancelEdit = false;
            this.Close();
        }

        /// <summary>
        /// Closes as not cancelled without choosing a row, leaving thisSavedReport as the caller
        /// passed it.
        /// </summary>
        private void btnAddNew_Click(object sender, EventArgs e)
        {
            thisCancelEdit = false;
            this.Close();
        }

    }
}
