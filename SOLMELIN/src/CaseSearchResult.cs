/*
 * A value type that carries one case's search-result fields: identifiers, client, insurer,
 * other-party and branch details, status and key dates. It has no behaviour. Being a struct, it is
 * copied by value, and any DateTime left unset holds DateTime.MinValue.
 */
using System;
using System.Data.SqlClient;
namespace SOLMELIN
{
		public struct CaseSearchResult
		{
				public int ID { get; set; }
				public string ClientID { get; set; }
				public string Name { get; set; }
				public string ClientPhone { get; set; }
				public string ClientInsuranceName { get; set; }
				public string ClientInsuranceRef { get; set; }
				public string DefendantInsuranceName { get; set; }
				public string DefendantInsuranceRef { get; set; }
                public string Address { get; set; }
				public DateTime IncidentDate { get; set; }
				public DateTime OpenDate { get; set; }
				public string Status { get; set; }
				public string FE { get; set; }
				public string EmailAddress { get; set; }
				public string OtherPartyName { get; set; }
				public string OtherPartyRef { get; set; }
				public int BranchID { get; set; }
				public string Branch { get; set; }
				public string UFN { get; set; }
				public string KeyFieldValue1 { get; set; }
				public string KeyFieldValue2 { get; set; }
				public DateTime CloseDate { get; set; }
				public DateTime ReopenDate { get; set; }
		}
}
