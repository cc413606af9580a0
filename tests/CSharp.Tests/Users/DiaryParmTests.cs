using System;
using System.Collections.Generic;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Users
{
    // S10 diary appointments, S11 parameters (saved reports: DevEx/ReportLayoutsTests).
    public class DiaryParmTests
    {
        private static readonly string Conn = TestDb.Conn;

        [Fact]
        public void DiaryAppointmentIsAddedReadByIDAndLinkUpdatedAndDeleted()
        {
            string linked = "C" + TestDb.NewID();
            Appointment appt = new Appointment { StartDate = new DateTime(2025, 3, 4, 10, 0, 0), EndDate = new DateTime(2025, 3, 4, 11, 30, 0), Subject = "Hearing",
                Location = "Court 2", Status = 2, Label = 3, ResourceID = NorteVo.DevEx.DevExUtils.DexEvAppointmentResource(7), Custom_AppointmentType = "Diary",
                Custom_SubType = "CASE", Custom_LinkedID = linked, Custom_BranchID = 1 };
            int id = appt.Update(Conn);
            try
            {
                Assert.True(id > 0);
                Appointment read = new Appointment { UniqueID = id };
                read.GetByID(Conn);
                Assert.Equal(new object[] { "Hearing", "Court 2", appt.EndDate, 2, 3, appt.ResourceID, linked, 1 },
                    new object[] { read.Subject, read.Location, read.EndDate, read.Status, read.Label, read.ResourceID, read.Custom_LinkedID, read.Custom_BranchID });

                read.Subject = "Hearing moved";
                Assert.Equal(id, read.Update(Conn));
                Appointment byLink = new Appointment { Custom_LinkedID = linked, Custom_AppointmentType = "Diary" };
                byLink.Read(Conn);
                Assert.Equal(new object[] { id, "Hearing moved" }, new object[] { byLink.UniqueID, byLink.Subject });

                read.DeleteByID(Conn);
                Appointment gone = new Appointment { UniqueID = id };
                gone.GetByID(Conn);
                Assert.Null(gone.Subject);
            }
            finally { new Appointment { UniqueID = id }.DeleteByID(Conn); }
        }

        [Fact]
        public void ParametersGetTheNextIDListInDisplayOrderAndDeleteOneRecord()
        {
            int code = 900000 + TestDb.NewID() % 90000;
            try
            {
                List<Parm> cache = new List<Parm>();
                Parm zulu = new Parm { Code = code, CharValue = "Zulu", IntValue = 2 };
                cache = zulu.UpdateParmRecord(Conn, cache, "tester", true);
                Parm alpha = new Parm { Code = code, CharValue = "Alpha", IntValue = 1, TextValue = "first" };
                cache = alpha.UpdateParmRecord(Conn, cache, "tester", true);
                Assert.Equal(new[] { "1", "2" }, new[] { zulu.ID, alpha.ID });

                List<Parm> list = new Parm { Code = code }.GetDynamicLookupList(Conn);
                Assert.Equal(new[] { "Alpha", "Zulu" }, list.Select(p => p.CharValue));
                Assert.Equal("first", list[0].TextValue);

                Parm subRecord = new Parm { Code = code, ID = "2", SubID = "S", CharValue = "Alpha sub" };
                cache = subRecord.UpdateParmRecord(Conn, cache, "tester", true);
                cache = alpha.DeleteParmRecord(Conn, cache, "tester", true);
                Assert.Equal(new[] { "Alpha sub", "Zulu" }, new Parm { Code = code }.GetDynamicLookupList(Conn).Select(p => p.CharValue));
                Assert.Equal(2, new Parm { Code = code }.GetParameters(Conn, null, true).Count);
            }
            finally { TestDb.Exec("DELETE FROM tblParameters WHERE Code = @p0", code); }
        }
    }
}
