Imports System.Data.SqlClient

Namespace PropertyArea

    ''' <summary>I19: letter templates, portal documents and history lines through InsightCommon and SOLMELIN.</summary>
    Public Class DocumentTests

        Public Sub New()
            Connect()
        End Sub

        <Fact>
        Public Sub I19_Letter_Read()
            Dim code = Key("L")
            Try
                Sql("INSERT INTO tblLetter (Code, Name, Filename, Recipient, ActionDays, RemindDays, LinkedDate, AutoPrint, NoOfCopies, ShowPrintDialog) VALUES (@p0, 'Rent arrears', 'arrears.docx', 'Tenant', 14, 5, 'DueDate', 'N', 1, 'N')", code)
                Dim read As New Letter With {.Code = code}
                Assert.Equal(1, read.Read())
                Assert.Equal(("Rent arrears", "arrears.docx", "Tenant", 14, 5, "DueDate", False, 1, False),
                             (read.Name, read.Filename, read.Recipient, read.ActionDays, read.RemindDays, read.LinkedDate, read.AutoPrint, read.NoOfCopies, read.ShowPrintDialog))
                Dim missing As New Letter With {.Code = Key("L")}
                Assert.Equal(0, missing.Read())
            Finally
                Sql("DELETE FROM tblLetter WHERE Code = @p0", code)
            End Try
        End Sub

        <Fact>
        Public Sub PortalDocument_UpdateChangesTheStatus()
            Dim linked = Key("A")
            Dim id = CInt(Sql("INSERT INTO tblPortalDocument (Type, LinkedID, DocumentName, Status) VALUES ('A', @p0, 'cv.pdf', 'New'); SELECT LAST_INSERT_ID()", linked))
            Try
                Dim doc As New PortalDocument With {.ID = id, .Status = "Accepted"}
                doc.Update("ANNA")
                Assert.Equal("Accepted ANNA", Sql("SELECT CONCAT(Status, ' ', LastUpdatedUser) FROM tblPortalDocument WHERE ID = @p0", id))
            Finally
                Sql("DELETE FROM tblPortalDocument WHERE ID = @p0", id)
            End Try
        End Sub

        <Fact>
        Public Sub HistoryEvent_IsAddedAndGoesWithARolledBackTransaction()
            Dim orgID = Key("H")
            Try
                Dim ev As New SOLMELIN.HistoryEvent With {.OrgId = orgID, .UserID = "ANNA", .Narrative = "SMS sent", .TypeofEntry = "S"c}
                Assert.True(ev.AddHistoryRecord(gConn, Nothing, Nothing, "SYSTEM"))
                Using c As New SqlConnection(gConn)
                    c.Open()
                    Dim tr = c.BeginTransaction()
                    ev.Narrative = "Rolled back"
                    ev.AddHistoryRecord(gConn, c, tr, "SYSTEM")
                    tr.Rollback()
                End Using
                Assert.Equal("ANNA S SMS sent SYSTEM", Sql("SELECT GROUP_CONCAT(CONCAT_WS(' ', HistoryUserID, TypeofEntry, Narrative, LastUpdatedUser)) FROM tblHistory WHERE OrgID = @p0 AND JobID IS NULL", orgID))
            Finally
                Sql("DELETE FROM tblHistory WHERE OrgID = @p0", orgID)
            End Try
        End Sub

    End Class

End Namespace
