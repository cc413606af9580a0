/*
 * Carries the case, billing stage, status, type and fixed-fee flag together with a page number and
 * page count, all set through one constructor and still settable afterwards.
 */
namespace SOLMELIN
{
    public class LAA_CRM11Report
	{
      public int CaseID { get; set; }

      public int CaseBillingStageID { get; set; }

      public string BillingStage { get; set; }

      public int PageCount { get; set; }

      public int PageNumber { get; set; }

      public string CaseStatus { get; set; }

      public string CaseType { get; set; }

      public bool FixedFeeCase { get; set; }

      /// <summary>
      /// Parameters arrive as billing stage, stage ID, case ID, then page count and page number, an
      /// order that differs from the property list.
      /// </summary>
      public LAA_CRM11Report( string pBillingStage, int pCaseBillingStageID, int pCaseID, int pPageCount, 
                              int pPageNumber, string pCaseStatus, string pCaseType, bool PFixedFeeCase )
      {
         this.BillingStage = pBillingStage;

         this.CaseBillingStageID = pCaseBillingStageID;

         this.CaseID = pCaseID;

         this.PageCount = pPageCount;

         this.PageNumber = pPageNumber;

          this.CaseStatus = pCaseStatus;

         this.CaseType = pCaseType;

         this.FixedFeeCase = PFixedFeeCase;
      }
	}
}
