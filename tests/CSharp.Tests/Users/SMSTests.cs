using System;
using System.Data;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Users
{
    // S12: SMS subscriptions (due first and second reminders, expired reminders) and the SMS audit.
    public class SMSTests
    {
        private static readonly string Conn = TestDb.Conn;

        private static void Add(string pType, string pVRN, int pEventInDays, int? pSentDaysAgo)
        {
            new SMSSubscription { Status = "Active", Type = pType, VRN = pVRN, Make = "Ford", Mobile = "07700900123", Name = "Ann", LinkedClientID = "C1",
                EventDate = DateTime.Today.AddDays(pEventInDays), LastSentDate = pSentDaysAgo == null ? default(DateTime) : DateTime.Today.AddDays(-pSentDaysAgo.Value) }.AddUpdate(Conn, "tester");
        }

        [Fact]
        public void RemindersFallDueFirstThenSecondAndPassedOnesAreExpired()
        {
            string type = "T" + TestDb.NewID();
            try
            {
                Add(type, "FIRST", 20, null);
                Add(type, "SECOND", 5, 20);
                Add(type, "SENT2", 5, 1);
                Add(type, "LATER", 40, null);
                Add(type, "PASSED", -10, 40);

                DataTable due = new SMSSubscription().GetDueSMSMessages(Conn, type);
                Assert.Equal(new[] { "SECOND/Second", "FIRST/First" }, due.Rows.Cast<DataRow>().Select(r => r["VRN"] + "/" + r["FirstReminder"]));
                Assert.Equal(DateTime.Today.AddDays(-10), due.Rows[1]["FirstReminderDate"]);
                Assert.Equal(DateTime.Today.AddDays(13), due.Rows[1]["SecondReminderDate"]);
                DataTable expired = new SMSSubscription().GetExpiredAndUncovertedMOTReminders(Conn, type);
                Assert.Equal("PASSED", Assert.Single(expired.Rows.Cast<DataRow>())["VRN"]);

                DataRow first = due.Rows[1];
                new SMSSubscription { ID = Convert.ToInt32(first["ID"]), Status = "Active", Type = type, VRN = "FIRST", EventDate = (DateTime)first["EventDate"], Mobile = "07700900123",
                    LastSentDate = DateTime.Now }.AddUpdate(Conn, "tester");
                new SMSAudit { SMSSubscriptionID = Convert.ToInt32(first["ID"]), Action = "SMS Sent - First Reminder" }.Add(Conn, "tester");

                Assert.Equal("SECOND", Assert.Single(new SMSSubscription().GetDueSMSMessages(Conn, type).Rows.Cast<DataRow>())["VRN"]);
                Assert.Equal("SMS Sent - First Reminder", TestDb.Exec("SELECT Action FROM tblSMSAudit WHERE SMSSubscriptionID = @p0", first["ID"]));
            }
            finally
            {
                TestDb.Exec("DELETE FROM tblSMSAudit WHERE SMSSubscriptionID IN (SELECT ID FROM tblSMSSubscription WHERE Type = @p0)", type);
                TestDb.Exec("DELETE FROM tblSMSSubscription WHERE Type = @p0", type);
            }
        }
    }
}
