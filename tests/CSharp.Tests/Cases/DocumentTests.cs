using System;
using System.Data;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Cases
{
    // S3: case documents with their locks, letters and PDF letter fields, checklists, alerts, notifications and correspondence pending review.
    public class DocumentTests
    {
        private static readonly string Conn = TestDb.Conn;

        [Fact]
        public void ACaseDocumentIsSavedLockedForOneUserAndDeleted()
        {
            int caseID = TestDb.NewID();
            try
            {
                CaseDocument doc = new CaseDocument { CaseID = caseID, DocumentID = "DOC-" + caseID, Type = "L", Title = "Letter before claim", Filename = "lbc.docx",
                    Status = "D", LastUpdatedUser = "u1", Urgent = true, OurRef = "OR/1", Timestamp = new DateTime(2024, 3, 4, 9, 0, 0) };
                doc.AddUpdateByDocumentID(Conn);
                CaseDocument read = new CaseDocument { CaseID = caseID, DocumentID = doc.DocumentID };
                Assert.True(read.Read(Conn));
                Assert.Equal(new object[] { "Letter before claim", "lbc.docx", true, "OR/1", new DateTime(2024, 3, 4, 9, 0, 0), "" },
                    new object[] { read.Title, read.Filename, read.Urgent, read.OurRef, read.Timestamp, read.LockUser });

                Assert.Equal(0, read.TryLock(Conn, "u1"));
                CaseDocument other = new CaseDocument { ID = read.ID };
                Assert.Equal(-9, other.TryLock(Conn, "u2"));
                Assert.Equal("u1", other.LockUser);
                Assert.Equal(0, read.UnLock(Conn));
                Assert.Equal(0, other.TryLock(Conn, "u2"));

                doc.DocumentID = "DOC2-" + caseID;
                doc.Title = "Letter before claim (sent)";
                doc.AddUpdateByFilename(Conn);
                read = new CaseDocument { CaseID = caseID, DocumentID = doc.DocumentID };
                Assert.True(read.Read(Conn));
                Assert.Equal(new[] { "Letter before claim (sent)", "u2" }, new[] { read.Title, read.LockUser });
                Assert.False(new CaseDocument { CaseID = caseID, DocumentID = "DOC-" + caseID }.Read(Conn));

                read.Delete(Conn);
                Assert.False(new CaseDocument { DocumentID = doc.DocumentID }.Read(Conn));
            }
            finally { CasesDb.DeleteCase(caseID); }
        }

        [Fact]
        public void ALetterTemplateKeepsItsFlagsAndItsPdfFieldMap()
        {
            string code = "L" + TestDb.NewID() % 100000000;
            try
            {
                new Letter { Code = code, Name = "Client care", Filename = "care.docx", ActionDays = 7, AutoPrint = true, NoOfCopies = 2, ShowPrintDialog = false,
                    GenerateEvent = true, CaseTypeFolder = "PI", IsEmailTemplate = true, CaseSubTypeFolder = "RTA" }.AddUpdate(Conn, "tester");
                Letter read = new Letter { Code = code };
                Assert.Equal(1, read.Read(Conn));
                Assert.Equal(new object[] { "Client care", 7, true, 2, false, true, "PI", false, true, "RTA" }, new object[] { read.Name, read.ActionDays, read.AutoPrint,
                    read.NoOfCopies, read.ShowPrintDialog, read.GenerateEvent, read.CaseTypeFolder, read.IsLetterTemplate, read.IsEmailTemplate, read.CaseSubTypeFolder });

                PDFLetterField name = new PDFLetterField { LetterCode = code, PDFFormField = "txtName", Entity = "Client", FieldName = "Surname" };
                PDFLetterField again = new PDFLetterField { LetterCode = code, PDFFormField = "txtName", Entity = "Client", FieldName = "Forename" };
                name.AddUpdate(Conn, "tester");
                again.AddUpdate(Conn, "tester");
                new PDFLetterField { LetterCode = code, PDFFormField = "txtRef", Entity = "Case", FieldName = "Ref" }.AddUpdate(Conn, "tester");
                Assert.Equal(name.ID, again.ID);
                Assert.Equal("Forename", TestDb.Exec("SELECT FieldName FROM tblPDFLetterField WHERE ID = @p0", name.ID));

                name.DeleteAllForLetterCode(Conn);
                Assert.Equal(0L, Convert.ToInt64(TestDb.Exec("SELECT COUNT(*) FROM tblPDFLetterField WHERE LetterCode = @p0", code)));
            }
            finally { TestDb.Exec("DELETE FROM tblLetter WHERE Code = @p0", code); }
        }

        [Fact]
        public void AChecklistLineTakesItsEntityAndStaysMarkedWhenDeleted()
        {
            int entityID = Convert.ToInt32(TestDb.Exec("INSERT INTO tblCheckListEntity (EntityType, TypeOfEntity, Description) VALUES ('C', 'PI', 'PI cases'); SELECT LAST_INSERT_ID()"));
            CheckList line = new CheckList { Title = "ID checked", Sequence = 3, WarnIfNotComplete = true, CheckListEntityID = entityID };
            try
            {
                line.AddUpdate(Conn, "tester");
                CheckList read = new CheckList { ID = line.ID };
                read.Read(Conn, "tester");
                Assert.Equal(new object[] { "C", "PI", "ID checked", (short)3, false, true, entityID, "tester" },
                    new object[] { read.EntityType, read.TypeOfEntity, read.Title, read.Sequence, read.Deleted, read.WarnIfNotComplete, read.CheckListEntityID, read.LastUpdatedUser });

                read.Delete(Conn);
                read.Read(Conn, "tester");
                Assert.True(read.Deleted);
                Assert.Throws<System.Data.SqlClient.SqlException>(() => new CheckList { Title = "x", CheckListEntityID = -1 }.AddUpdate(Conn, "tester"));
            }
            finally
            {
                TestDb.Exec("DELETE FROM tblCheckList WHERE CheckListEntityID = @p0", entityID);
                TestDb.Exec("DELETE FROM tblCheckListEntity WHERE ID = @p0", entityID);
            }
        }

        [Fact]
        public void AnAlertIsQueuedForTheUserAndCase()
        {
            int caseID = TestDb.NewID();
            try
            {
                new Alert { CaseID = caseID, UserID = "u1", Caption = "Limitation", Text = "Limitation date in 7 days", ImageIndex = 2 }.AddAlert(Conn);
                Assert.Equal("u1|Limitation|2|0", TestDb.Exec("SELECT CONCAT_WS('|', UserID, Caption, ImageIndex, Displayed) FROM tblAlert WHERE CaseID = @p0", caseID));
            }
            finally { CasesDb.DeleteCase(caseID); }
        }

        [Fact]
        public void ADeletedNotificationIsHiddenUnlessDeletedOnesAreAskedFor()
        {
            Notifications n = new Notifications { Type = "G", UserID = "PORT1", Subject = "Your claim", Message = "An offer has arrived", ForceConfirmation = true,
                PortalFilename = "offer.pdf" };
            try
            {
                n.Add(Conn, "tester", "ORG1");
                Notifications read = new Notifications { ID = n.ID };
                read.Read(Conn, "tester", false, 'G');
                Assert.Equal(new object[] { "PORT1", "An offer has arrived", "tester", false, true, "offer.pdf", null },
                    new object[] { read.UserID, read.Message, read.AddedUserID, read.Deleted, read.ForceConfirmation, read.PortalFilename, read.NotificationRead });

                n.Delete(Conn);
                Notifications hidden = new Notifications { ID = n.ID }, shown = new Notifications { ID = n.ID };
                hidden.Read(Conn, "tester", false, ' ');
                shown.Read(Conn, "tester", true, ' ');
                Assert.Null(hidden.Subject);
                Assert.True(shown.Deleted);
                Assert.NotNull(shown.DeletedTime);
            }
            finally { TestDb.Exec("DELETE FROM tblNotification WHERE ID = @p0", n.ID); }
        }

        [Fact]
        public void CorrespondenceWaitsForItsAuthoriser()
        {
            int caseID = TestDb.NewID();
            try
            {
                CorrespondancePendingReview mine = new CorrespondancePendingReview { Status = "P", CaseID = caseID, FileName = "a.docx", Email = true, EmailTo = "x@acme.example",
                    Authoriser = "boss" + caseID, RecipientDetailsIndex = 2 };
                CorrespondancePendingReview other = new CorrespondancePendingReview { Status = "P", CaseID = caseID, FileName = "b.docx", Authoriser = "other" + caseID };
                mine.AddUpdate(Conn, "u1");
                other.AddUpdate(Conn, "u1");
                CorrespondancePendingReview read = new CorrespondancePendingReview { ID = mine.ID };
                read.Read(Conn, "u1");
                Assert.Equal(new object[] { "P", caseID, "a.docx", true, "u1", 2 }, new object[] { read.Status, read.CaseID, read.FileName, read.Email, read.CreatedBy, read.RecipientDetailsIndex });
                Assert.NotEqual(default(DateTime), read.CreatedTime);

                DataTable pending = read.GetCorresspondenceByStatus(Conn, "P", mine.Authoriser);
                Assert.Equal(mine.ID, Convert.ToInt32(Assert.Single(pending.Rows.Cast<DataRow>())["ID"]));

                read.Status = "A";
                read.AuthorisedTime = new DateTime(2024, 5, 1, 12, 0, 0);
                read.AddUpdate(Conn, "boss");
                Assert.Empty(read.GetCorresspondenceByStatus(Conn, "P", mine.Authoriser).Rows);
                read.Read(Conn, "u1");
                Assert.Equal(new object[] { "A", "u1", new DateTime(2024, 5, 1, 12, 0, 0), "boss" }, new object[] { read.Status, read.CreatedBy, read.AuthorisedTime, read.LastUpdatedUser });

                read.Delete(Conn);
                Assert.Single(read.GetCorresspondenceByStatus(Conn, "P", null).Rows.Cast<DataRow>().Where(r => Convert.ToInt32(r["CaseID"]) == caseID));
            }
            finally { CasesDb.DeleteCase(caseID); }
        }
    }
}
