using System;
using System.Collections.Generic;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Cases
{
    using Org = SOLMELIN.Org;

    // S4: dynamic entities of a case (an organisation entity and a repeating data entity) and their fields.
    public class DynamicEntityTests
    {
        private static readonly string Conn = TestDb.Conn;

        private static int NewEntity(char pType, string pName, bool pMultiple)
        {
            int id = Convert.ToInt32(TestDb.Exec("INSERT INTO tblDynamicEntity (EntityType, EntityName, EntityLabel, MultiplePerCase, Type, LetterFolder, OpenByDefault, " +
                "Closeable, ParentImageIndex) VALUES (@p0, @p1, @p1, @p2, 'Z', 'Letters', 1, 1, 3); SELECT LAST_INSERT_ID()", pType.ToString(), pName, pMultiple));
            TestDb.Exec("INSERT INTO tblDynamicField (EntityID, FieldType, FieldName, FieldLabel, FieldMaxLength, FieldURLString, FieldReadOnly) " +
                "VALUES (@p0, 'Text', 'Ref', 'Reference', 20, 'http://x/{0}', 1)", id);
            return id;
        }

        private static void DeleteEntity(int pID)
        {
            TestDb.Exec("DELETE FROM tblDynamicData WHERE EntityID = @p0", pID);
            TestDb.Exec("DELETE FROM tblDynamicField WHERE EntityID = @p0", pID);
            TestDb.Exec("DELETE FROM tblDynamicEntity WHERE ID = @p0", pID);
        }

        private static DynamicEntity Find(int pCaseID, int pEntityID)
        {
            DynamicEntities all = new DynamicEntities();
            all.Read(Conn, "Z", null, pCaseID);
            return all.DynamicEntityList.Find(e => e.ID == pEntityID);
        }

        private static void SetRef(DynamicEntity pEntity, string pValue, int pCaseOrgID, int pDetailsCaseID, int pDetailsIndex)
        {
            List<DynamicField> fields = pEntity.GetFieldsByEntityName(Conn);
            DynamicField f = fields[0];
            f.FieldValue = pValue;
            f.FieldUpdated = true;
            pEntity.DynamicFieldList = new List<DynamicField> { f };
            pEntity.UpdateDynamicData(Conn, pEntity.ID, pCaseOrgID, 0, pDetailsCaseID, pDetailsIndex);
        }

        [Fact]
        public void AnOrganisationFillsACaseEntityAndItsFieldsHoldTheCaseValues()
        {
            int caseID = TestDb.NewID(), entityID = NewEntity('O', "Ins" + caseID, false);
            Org insurer = new Org { Name = "Dyn Insurer", Status = "Active", SubType = "Motor" };
            try
            {
                insurer.UpdateRapidOrg(Conn, "tester", "Insurer");
                DynamicEntity ent = Find(caseID, entityID);
                Assert.Equal(new object[] { 'O', 0, null, true, true, 3, "Letters" }, new object[] { ent.EntityType, ent.CaseOrgID, ent.OrgID, ent.OpenByDefault, ent.Closeable, ent.ParentImageIndex, ent.LetterFolder });

                ent.CaseID = caseID;
                ent.OrgID = insurer.ID;
                ent.Ref = "Their ref";
                ent.UpdateFixedData(Conn);
                Assert.True(ent.CaseOrgID > 0);
                SetRef(ent, "P-9", ent.CaseOrgID, 0, 0);

                DynamicEntity read = Find(caseID, entityID);
                Assert.Equal(new object[] { ent.CaseOrgID, insurer.ID, caseID, "Their ref", ent.EntityName }, new object[] { read.CaseOrgID, read.OrgID, read.CaseID, read.Ref, read.DisplayEntityName });
                DynamicField field = Assert.Single(new DynamicEntities().ReadEntityFields(Conn, "Z", null, entityID, null, caseID, insurer.ID, null, 0));
                Assert.Equal(new object[] { "Ref", "P-9", true, "http://x/{0}" }, new object[] { field.FieldName, field.FieldValue, field.FieldReadOnly, field.FieldURLString });
                Assert.True(field.FieldValueID > 0);
                Org codes = new Org();
                codes.GetCurrentOrgCodes(Conn, caseID, "Insurer");
                Assert.Equal(new[] { insurer.ID, "Motor" }, new[] { codes.ID, codes.SubType });

                read.Delete(Conn);
                Assert.Equal(0, Find(caseID, entityID).CaseOrgID);
                Assert.Null(Assert.Single(new DynamicEntities().ReadEntityFields(Conn, "Z", null, entityID, null, caseID, insurer.ID, null, 0)).FieldValue);
            }
            finally { CasesDb.DeleteCase(caseID); DeleteEntity(entityID); CasesDb.DeletePeople(insurer.ID); }
        }

        [Fact]
        public void RepeatedDataSetsAreNumberedAndRemovedOneByOne()
        {
            int caseID = TestDb.NewID(), entityID = NewEntity('D', "Hear" + caseID, true);
            try
            {
                DynamicEntity ent = Find(caseID, entityID);
                ent.CaseID = caseID;
                ent.GetNextDynamicDataDetailsIndex(Conn);
                Assert.Equal(1, ent.DetailsIndex);
                SetRef(ent, "first", 0, caseID, 1);
                ent.GetNextDynamicDataDetailsIndex(Conn);
                SetRef(ent, "second", 0, caseID, ent.DetailsIndex);

                DynamicEntities all = new DynamicEntities();
                all.Read(Conn, "Z", null, caseID);
                Assert.Equal(new[] { 1, 2 }, all.DynamicEntityList.FindAll(e => e.ID == entityID).ConvertAll(e => e.DetailsIndex));
                Assert.Equal("second", new DynamicEntities().ReadEntityFields(Conn, "Z", null, 0, ent.EntityName, caseID, null, null, 2)[0].FieldValue);

                ent.DetailsIndex = 2;
                ent.Delete(Conn);
                ent.GetNextDynamicDataDetailsIndex(Conn);
                Assert.Equal(2, ent.DetailsIndex);
                Assert.Equal("first", new DynamicEntities().ReadEntityFields(Conn, "Z", null, entityID, null, caseID, null, null, 1)[0].FieldValue);
            }
            finally { CasesDb.DeleteCase(caseID); DeleteEntity(entityID); }
        }
    }
}
