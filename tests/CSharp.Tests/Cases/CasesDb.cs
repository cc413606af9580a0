using System;
using System.Data.SqlClient;

namespace CSharp.Tests.Cases
{
    /// <summary>Clearing up what the case tests leave.</summary>
    internal static class CasesDb
    {
        /// <summary>Deletes what a test left in the case tables for pCaseID.</summary>
        public static void DeleteCase(int pCaseID)
        {
            foreach (string t in new[] { "tblAccident", "tblCaseAltVeh", "tblCaseBus", "tblCaseFunding", "tblCaseVehicle", "tblCaseInsurance", "tblCaseTag", "tblCaseClient",
                "tblCaseDefendant", "tblCaseOrg", "tblCasePerson", "CaseDocument", "tblAlert", "tblCorrespondancePendingReview", "LAACaseBillingStage" })
                TestDb.Exec("DELETE FROM " + t + " WHERE CaseID = @p0", pCaseID);
            TestDb.Exec("DELETE FROM tblDynamicData WHERE DetailsCaseID = @p0", pCaseID);
        }

        public static void DeletePeople(params string[] pIDs)
        {
            foreach (string id in pIDs)
            {
                TestDb.Exec("DELETE FROM tblOrgContact WHERE OrgID = @p0 OR ContactID = @p0", id);
                TestDb.Exec("DELETE FROM tblOrganisation WHERE ID = @p0", id);
                TestDb.Exec("DELETE FROM tblThirdParty WHERE ID = @p0", id);
            }
        }
    }
}
