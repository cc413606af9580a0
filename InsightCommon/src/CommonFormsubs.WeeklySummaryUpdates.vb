' Saves one week of branch summary figures by turning per-day entry collections into a fixed set
' of numbered stored-procedure parameters. Both functions follow the same sequence. Each opens a
' new connection from the shared connection string gConn and reads entries at indexes 0 through 6
' into parameters with suffixes 1 through 7. It then appends the user and currency parameters and
' runs the procedure as a non-query. Failures during open or execute go to the shared error
' handler, which gets global user, application and mail settings, and the function returns False
' instead of rethrowing.
Imports System.Drawing.Printing
Imports DevExpress.XtraEditors
Imports System.Deployment.Application
Imports System.Data.SqlClient
Imports SOLMELIN
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.Utils
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraSpellChecker.Parser
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Reflection
Imports System.Reflection.Emit
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Utils.Menu
Imports System.Security.Cryptography
Imports MimeKit

''' <summary>
''' Members here read process-wide globals (gConn, gUser, gDebug, gAppName, the version parts,
''' gCompanyName and the SMTP and email settings), so those must be set before either function is
''' called.
''' </summary>
Public Module CommonFormsubs


    ''' <summary>Update a collection of Weekly Sales Summary data records in the database.</summary>
    Public Function UpdateWeeklySalesSummary2Data(pWeeklySalesSummary2Data As WeeklySalesSummary2Data,
                                                  pUserID As String,
                                                  pISOCurrencyCode As String,
                                                  pBaseISOCurrencyCode As String) As Boolean

        ' A fresh connection is built per call and is not opened until the Try block, so no
        ' database work happens while the parameters are being filled.
        Dim SalesObjectsDB As New SqlConnection(gConn)
        ' CreateCommand binds the command to this connection, which is why Connection is never
        ' assigned separately before ExecuteNonQuery.
        Dim cmdToExecute As SqlCommand = SalesObjectsDB.CreateCommand

        ' BranchID and WeekEndDate go first and are passed as they stand; together they identify
        ' which branch and week the procedure updates.
        cmdToExecute.Parameters.Add("@BranchID", SqlDbType.Int).Value = pWeeklySalesSummary2Data.BranchID
        cmdToExecute.Parameters.Add("@WeekEndDate", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.EndDate

        ' CollectedEntries must hold at least seven items, with index n feeding the parameters
        ' suffixed n+1 (index 0 to suffix 1). A shorter collection, or an entry that is Nothing,
        ' throws here, outside the Try. The exception then reaches the caller instead of the error
        ' handler, and no Boolean is returned.
        cmdToExecute.Parameters.Add("@CollectedEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(0).EntryDate
        ' The amount is sent as SQL money; the provider converts the value to that type when the
        ' command executes, so a conversion failure surfaces inside the Try and yields False.
        cmdToExecute.Parameters.Add("@CollectedValue1", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(0).NetAmount
        ' A size of 255 is set for the notes, and string values longer than that are cut to 255
        ' characters when sent instead of raising an error.
        cmdToExecute.Parameters.Add("@CollectedNotes1", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(0).Description

        ' The second day repeats the same date, value and notes triple, with index 1 mapped to
        ' suffix 2.
        cmdToExecute.Parameters.Add("@CollectedEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(1).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue2", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(1).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes2", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(1).Description

        cmdToExecute.Parameters.Add("@CollectedEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(2).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue3", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(2).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes3", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(2).Description

        cmdToExecute.Parameters.Add("@CollectedEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(3).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue4", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(3).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes4", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(3).Description

        cmdToExecute.Parameters.Add("@CollectedEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(4).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue5", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(4).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes5", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(4).Description

        cmdToExecute.Parameters.Add("@CollectedEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(5).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue6", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(5).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes6", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(5).Description

        ' Index 6 is the last entry read, so any eighth or later entry in CollectedEntries is
        ' silently ignored.
        cmdToExecute.Parameters.Add("@CollectedEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummary2Data.CollectedEntries(6).EntryDate
        cmdToExecute.Parameters.Add("@CollectedValue7", SqlDbType.Money).Value = pWeeklySalesSummary2Data.CollectedEntries(6).NetAmount
        cmdToExecute.Parameters.Add("@CollectedNotes7", SqlDbType.NVarChar, 255).Value = pWeeklySalesSummary2Data.CollectedEntries(6).Description

        ' The user ID parameter is sized at 10 characters, so a longer ID is truncated when sent.
        cmdToExecute.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' Currency codes are fixed three-character NChar values; both codes are passed through
        ' unchanged, and this function does no conversion between them.
        cmdToExecute.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        cmdToExecute.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode

        ' Call the stored procedure
        cmdToExecute.CommandText = "uspUpdateWeeklySalesSummary2Data"
        ' With CommandType.StoredProcedure the parameters are bound by name, so every name added
        ' above must match a parameter declared by the procedure, or execution fails inside the
        ' Try and returns False.
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' Only opening and executing are guarded; everything built before this point runs
        ' unprotected.
        Try
            ' The connection is opened as late as possible, after all parameters exist, keeping it
            ' open only for the single call.
            SalesObjectsDB.Open()
            cmdToExecute.ExecuteNonQuery()
        Catch ex As Exception

            ' The handler gets the exception, the global user, application name and company, and a
            ' version string joined as major, a dot, then minor (3 and 2 give "3.2"). It also gets
            ' the SMTP and email settings, with the other arguments passed exactly as shown.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True,
                                     gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName,
                                     Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)

            ' Returning inside Catch still runs the Finally block first, so the connection and
            ' command are released before the caller sees False.
            Return False
        Finally
            ' Close is a no-op on a connection that never opened, so this is reached without error
            ' even when Open itself threw.
            SalesObjectsDB.Close()
            SalesObjectsDB.Dispose()
            ' Clearing the local variables affects only this method; Dispose on the line before is
            ' what releases the connection.
            SalesObjectsDB = Nothing
            ' The command is disposed after its connection; neither object is used after this
            ' block.
            cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try

        ' Reached only when ExecuteNonQuery did not throw; the affected-row count it returns is
        ' discarded, so True is returned even if the procedure changed no rows.
        Return True

    End Function

    ''' <summary>
    ''' Saves the weekly dispensing summary the same way as the sales version, but from five
    ''' seven-entry collections. Four of them (exempt paper, exempt EPS2, paid paper, paid EPS2)
    ''' send a date, a Number and an Items value per day. The no-charge collection sends only a date
    ''' and Items. Including the two key and three trailing parameters, that makes 2 + 4×7×3 + 7×2 +
    ''' 3 = 103 parameters.
    ''' </summary>
    Public Function UpdateWeeklyDispensingSummaryData(pWeeklyDispensingSummaryData As WeeklyDispensingSummaryData,
                                                      pUserID As String,
                                                      pISOCurrencyCode As String,
                                                      pBaseISOCurrencyCode As String) As Boolean

        ' Same pattern as the sales function: one new connection per call, opened only inside the
        ' Try.
        Dim SalesObjectsDB As New SqlConnection(gConn)
        Dim cmdToExecute As SqlCommand = SalesObjectsDB.CreateCommand

        ' Branch and week-end date identify the target week, exactly as in the sales function.
        cmdToExecute.Parameters.Add("@BranchID", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.BranchID
        cmdToExecute.Parameters.Add("@WeekEndDate", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.EndDate

        ' ExemptPaperEntries needs at least seven items; a shorter collection or a Nothing entry
        ' throws here, before the Try, and the exception propagates to the caller.
        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate1", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(0).EntryDate
        ' NetAmount feeds the Number parameter and GrossAmount feeds Items; swapping the two would
        ' store counts in the wrong columns without any error.
        cmdToExecute.Parameters.Add("@ExemptPaperNumber1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(0).NetAmount
        ' Both counts are typed Int; the provider converts NetAmount and GrossAmount when
        ' executing, so a value that does not fit Int fails inside the Try and returns False.
        cmdToExecute.Parameters.Add("@ExemptPaperItems1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(0).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate2", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(1).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(1).NetAmount
        cmdToExecute.Parameters.Add("@ExemptPaperItems2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(1).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate3", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(2).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(2).NetAmount
        cmdToExecute.Parameters.Add("@ExemptPaperItems3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(2).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate4", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(3).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(3).NetAmount
        cmdToExecute.Parameters.Add("@ExemptPaperItems4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(3).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate5", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(4).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(4).NetAmount
        cmdToExecute.Parameters.Add("@ExemptPaperItems5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(4).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate6", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(5).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(5).NetAmount
        cmdToExecute.Parameters.Add("@ExemptPaperItems6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(5).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptPaperEntryDate7", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(6).EntryDate
        cmdToExecute.Parameters.Add("@ExemptPaperNumber7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(6).NetAmount
        ' Index 6 closes the exempt paper block, and entries past the seventh are ignored.
        cmdToExecute.Parameters.Add("@ExemptPaperItems7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptPaperEntries(6).GrossAmount

        ' ExemptEPS2Entries follows the same seven-day shape and the same NetAmount-to-Number,
        ' GrossAmount-to-Items mapping as the paper entries.
        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate1", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(0).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(0).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(0).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate2", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(1).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(1).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(1).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate3", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(2).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(2).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(2).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate4", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(3).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(3).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(3).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate5", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(4).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(4).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(4).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate6", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(5).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(5).NetAmount
        cmdToExecute.Parameters.Add("@ExemptEPS2Items6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(5).GrossAmount

        cmdToExecute.Parameters.Add("@ExemptEPS2EntryDate7", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(6).EntryDate
        cmdToExecute.Parameters.Add("@ExemptEPS2Number7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(6).NetAmount
        ' Suffix 7 ends the exempt EPS2 block; the paid blocks that follow reuse the same
        ' three-parameter layout.
        cmdToExecute.Parameters.Add("@ExemptEPS2Items7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.ExemptEPS2Entries(6).GrossAmount

        ' PaidPaperEntries is read at indexes 0 through 6, with the same Number and Items mapping.
        cmdToExecute.Parameters.Add("@PaidPaperEntryDate1", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(0).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(0).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(0).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate2", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(1).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(1).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(1).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate3", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(2).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(2).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(2).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate4", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(3).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(3).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(3).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate5", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(4).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(4).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(4).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate6", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(5).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(5).NetAmount
        cmdToExecute.Parameters.Add("@PaidPaperItems6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(5).GrossAmount

        cmdToExecute.Parameters.Add("@PaidPaperEntryDate7", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(6).EntryDate
        cmdToExecute.Parameters.Add("@PaidPaperNumber7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(6).NetAmount
        ' The last paid paper day is index 6; any further entries are not sent.
        cmdToExecute.Parameters.Add("@PaidPaperItems7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidPaperEntries(6).GrossAmount

        ' PaidEPS2Entries is the fourth collection with the three-parameter layout and likewise
        ' must contain seven entries.
        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate1", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(0).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(0).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(0).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate2", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(1).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(1).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(1).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate3", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(2).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(2).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(2).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate4", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(3).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(3).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(3).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate5", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(4).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(4).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(4).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate6", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(5).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(5).NetAmount
        cmdToExecute.Parameters.Add("@PaidEPS2Items6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(5).GrossAmount

        cmdToExecute.Parameters.Add("@PaidEPS2EntryDate7", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(6).EntryDate
        cmdToExecute.Parameters.Add("@PaidEPS2Number7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(6).NetAmount
        ' Suffix 7 finishes the paid EPS2 block, which is the last collection that sends a Number
        ' value.
        cmdToExecute.Parameters.Add("@PaidEPS2Items7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.PaidEPS2Entries(6).GrossAmount

        ' No-charge entries send only a date and GrossAmount as Items; their NetAmount is never
        ' read, so changes to it are not saved.
        cmdToExecute.Parameters.Add("@NoChargeEntryDate1", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(0).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems1", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(0).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate2", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(1).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems2", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(1).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate3", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(2).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems3", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(2).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate4", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(3).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems4", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(3).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate5", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(4).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems5", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(4).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate6", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(5).EntryDate
        cmdToExecute.Parameters.Add("@NoChargeItems6", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(5).GrossAmount

        cmdToExecute.Parameters.Add("@NoChargeEntryDate7", SqlDbType.DateTime).Value = pWeeklyDispensingSummaryData.NoChargeEntries(6).EntryDate
        ' The seventh no-charge entry completes the per-day parameters; the remaining three
        ' parameters are shared with the sales function.
        cmdToExecute.Parameters.Add("@NoChargeItems7", SqlDbType.Int).Value = pWeeklyDispensingSummaryData.NoChargeEntries(6).GrossAmount

        ' User ID is truncated to 10 characters and the currency codes are fixed at three,
        ' matching the sales function's trailing parameters.
        cmdToExecute.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmdToExecute.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        cmdToExecute.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode

        ' Call the stored procedure
        cmdToExecute.CommandText = "uspUpdateWeeklyDispensingSummaryData"
        ' All 103 parameters are bound by name, so the procedure must declare each of them; a
        ' missing or renamed one fails at execution time and yields False.
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' As in the sales function, only the open and execute steps are inside the error handling.
        Try
            SalesObjectsDB.Open()
            ' The procedure runs as a single non-query, and its row count is discarded.
            cmdToExecute.ExecuteNonQuery()
        Catch ex As Exception

            ' Failures are reported through the same handler call, with the same globals as the
            ' sales function.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True,
                                     gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName,
                                     Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)

            ' False is returned only for errors raised while opening or executing; the Finally
            ' block still runs first.
            Return False
        Finally
            ' Cleanup runs whether execution succeeded or failed, and Close is harmless when the
            ' connection never opened.
            SalesObjectsDB.Close()
            SalesObjectsDB.Dispose()
            SalesObjectsDB = Nothing
            cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try

        ' True means only that the procedure ran without raising an exception, not that any row
        ' was written.
        Return True

    End Function

End Module
