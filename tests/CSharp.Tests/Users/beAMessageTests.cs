using System;
using System.Collections.Generic;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Users
{
    // S13: the beA message store: message with attachments and recipients, status list, locking, sent/failed/confirmed.
    public class beAMessageTests
    {
        private static readonly string Conn = TestDb.Conn;

        private static beaMessage NewMessage(string pStatus)
        {
            return new beaMessage { OutgoingMessage = true, CaseID = 42, Status = pStatus, Subject = "Klage", MessageBody = "Sehr geehrte Damen und Herren", Urgent = true, EEBRequired = true,
                Attachments = new List<beAMessageAttachment> { new beAMessageAttachment { AttachmentType = "Schriftsatz", AttachmentFileName = "klage.pdf", AttachmentFullFileName = "/tmp/klage.pdf" },
                    new beAMessageAttachment { AttachmentType = "Anlage", AttachmentFileName = "k1.pdf" } },
                Recipients = new List<beAMessageRecipient> { new beAMessageRecipient { RecipientName = "Amtsgericht", RecipientID = "DE.Justiz.1", RecipientType = "To" } } };
        }

        [Fact]
        public void MessageIsStoredWithAttachmentsAndRecipientsAndListedByStatus()
        {
            string status = "O" + TestDb.NewID() % 1000000;
            beaMessage message = NewMessage(status);
            message.AddUpdate(Conn, "tester");
            try
            {
                beaMessage read = new beaMessage { ID = message.ID };
                read.Read(Conn);
                Assert.Equal(new object[] { true, "Klage", true, true, null, "tester", 42 }, new object[] { read.OutgoingMessage, read.Subject, read.Urgent, read.EEBRequired, read.EEBAccept, read.UserID, read.CaseID });
                Assert.Equal(new[] { "klage.pdf", "k1.pdf" }, read.Attachments.Select(a => a.AttachmentFileName));
                Assert.Equal("Amtsgericht", Assert.Single(read.Recipients).RecipientName);

                beaMessage listed = Assert.Single(new beaMessage().ReadByStatus(Conn, status));
                Assert.Equal("/tmp/klage.pdf", listed.Attachments[0].AttachmentFullFileName);
                listed.Attachments[1].Delete(Conn);
                listed.Subject = "Klage (neu)";
                listed.Attachments = null;
                listed.AddUpdate(Conn, "tester");
                read.Read(Conn);
                Assert.Equal("Klage (neu)", read.Subject);
                Assert.Single(read.Attachments);
            }
            finally { message.Delete(Conn); }
            beaMessage gone = new beaMessage { ID = message.ID };
            gone.Read(Conn);
            Assert.Null(gone.Subject);
            Assert.Empty(new beAMessageRecipient().ReadByMessageID(Conn, message.ID));
        }

        [Fact]
        public void OnlyOneUserHoldsTheLockAndTheStatusFollowsSending()
        {
            beaMessage message = NewMessage("Outbox");
            message.AddUpdate(Conn, "tester");
            try
            {
                Assert.Equal(0, message.TryLock(Conn, "userA"));
                beaMessage other = new beaMessage { ID = message.ID };
                Assert.Equal(-9, other.TryLock(Conn, "userB"));
                Assert.Equal(new[] { "userA", "Outbox" }, new[] { other.LockUser, other.Status });
                message.UnLock(Conn);
                Assert.Equal(0, other.TryLock(Conn, "userB"));
                Assert.Equal(-1, new beaMessage { ID = -message.ID }.TryLock(Conn, "userB"));

                message.StatusMessage = "Timeout";
                message.RetryCount = 2;
                message.MarkAsFailed(Conn, "userB", 6);
                beaMessage read = new beaMessage { ID = message.ID };
                read.Read(Conn);
                Assert.Equal(new object[] { "Failed", "Timeout", 2 }, new object[] { read.Status, read.StatusMessage, read.RetryCount });

                message.MarkAsSending(Conn, "userB", "beA-0815", 6);
                read.Read(Conn);
                Assert.Equal(new object[] { "Sent", "beA-0815", null, DateTime.Today }, new object[] { read.Status, read.beAMessageID, read.StatusMessage, read.SendDateTime.Date });

                message.DeliveryConfirmation = "<ack/>";
                message.MarkAsConfirmed(Conn, "userB", 6);
                read.Read(Conn);
                Assert.Equal(new object[] { "Confirmed", "<ack/>", "userB" }, new object[] { read.Status, read.DeliveryConfirmation, read.LastUpdatedUser });
            }
            finally { message.Delete(Conn); }
        }
    }
}
