/*
 * Request and response shapes for a three-step login, identity search, sending a message with its
 * encrypted parts, and reading confirmations. Most responses carry a token and an error string
 * beside their payload. Encrypted pieces share the enc shape of iv, tag, data and key, and both
 * attachment and encSubject extend it.
 */
using System.Collections.Generic;

namespace SOLMELIN.beA
{
    /// <summary>
    /// Full identity record; every field is a string, including status and type, and a token
    /// travels with the data.
    /// </summary>
    public class beA_identity
    {
        public string chamber { get; set; }
        public string chamberMembershipId { get; set; }
        public string city { get; set; }
        public string coName { get; set; }
        public string country { get; set; }
        public string email { get; set; }
        public string firstname { get; set; }
        public string formOfAddress { get; set; }
        public string identityId { get; set; }
        public string organization { get; set; }
        public string organizationExtension { get; set; }
        public string personId { get; set; }
        public string postalcode { get; set; }
        public string ratype { get; set; }
        public string safeId { get; set; }
        public string status { get; set; }
        public string street { get; set; }
        public string streetnumber { get; set; }
        public string surname { get; set; }
        public string type { get; set; }
        public string username { get; set; }
        public string token { get; set; }
    }

    public class LoginStep1Response
    {
        public string challengeVal { get; set; }
        public string challengeValidation { get; set; }
        public string tokenPAOS { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// Carries tokenPAOS, the same field LoginStep1Response returns, together with the user
    /// certificate and signed forms of the challenge and validation values.
    /// </summary>
    public class LoginStep2Request
    {
        public string tokenPAOS { get; set; }
        public string userCert { get; set; }
        public string challengeSigned { get; set; }
        public string validationSigned { get; set; }
    }

    public class LoginStep2Response
    {
        public string safeId { get; set; }
        public string sessionKey { get; set; }
        public string tokenValidation { get; set; }
        public string validationKey { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// postboxes is a string array; like the other collections declared as properties, it is null
    /// until set.
    /// </summary>
    public class LoginStep3Response
    {
        public string[] postboxes { get; set; }
        public string token { get; set; }
        public string error { get; set; }
    }

    /// <summary>
    /// Bools default to false, so any flag left unset is off. receivers and attachments stay null
    /// until assigned.
    /// </summary>
    public class Messageinfo
    {
        public string betreff { get; set; }
        public string aktz_sender { get; set; }
        public string aktz_rcv { get; set; }
        public string msg_text { get; set; }
        public bool is_eeb { get; set; }
        public bool dringend { get; set; }
        public bool pruefen { get; set; }
        public List<string> receivers { get; set; }
        public List<string> attachments { get; set; }
        public bool is_eeb_response { get; set; }
        public string eeb_fremdid { get; set; }
        public string eeb_date { get; set; }
        public string verfahrensgegenstand { get; set; }
        public bool eeb_erforderlich { get; set; }

        public bool eeb_accept { get; set; }
        public bool xj { get; set; }
        public string nachrichten_typ { get; set; }
        public bool xj_version3 { get; set; }
        public string eeb_reject_code { get; set; }
        public string eeb_reject_grund { get; set; }
        public string gericht_code { get; set; }
    }

    /// <summary>
    /// Inherits iv, tag, data and key from enc and adds name, type, size and hash.
    /// </summary>
    public class attachment : enc
    {
        public string name { get; set; }
        public string att_type { get; set; }
        public int sizeKB { get; set; }
        public string hash { get; set; }
    }

    public class enc
    {
        public string iv { get; set; }
        public string tag { get; set; }
        public string data { get; set; }
        public string key { get; set; }
    }

    public class encrypted_data
    {
        public encSubject encSubject { get; set; }
        public List<attachment> attachments { get; set; }
        public Messageinfo msg_Infos { get; set; }
    }

    /// <summary>
    /// Adds nothing to enc, so it has exactly enc's four fields under its own type name.
    /// </summary>
    public class encSubject : enc
    {
    }

    /// <summary>
    /// Holds the key twice: as a MessageKey object in key and as flat iv, tag and value fields,
    /// plus keystring.
    /// </summary>
    public class MessageInitResponse
    {
        public string messageToken { get; set; }
        public MessageKey key { get; set; }
        public string keystring { get; set; }
        public string error { get; set; }

        public string iv { get; set; }
        public string tag { get; set; }
        public string value { get; set; }
    }

    public class MessageKey
    {
        public string iv { get; set; }
        public string tag { get; set; }
        public string value { get; set; }
    }

    /// <summary>
    /// validations holds one entry per item, each with its own id, data, iv, tag and key strings.
    /// </summary>
    public class SendMessageResponse
    {
        public string validationTokenMSG { get; set; }
        public List<validation> validations { get; set; }
        public string error { get; set; }
    }

    public class validation
    {
        public string data { get; set; }
        public string iv { get; set; }
        public string tag { get; set; }
        public string id { get; set; }
        public string key { get; set; }
    }

    /// <summary>
    /// Every Confirmation field, including date, is a string.
    /// </summary>
    public class MessageConfirmationsResponse
    {
        public string error { get; set; }
        public string token { get; set; }
        public List<string> payload { get; set; }
        public List<Confirmation> confirmations { get; set; }
    }

    public class Confirmation
    {
        public string code { get; set; }
        public string code_exec { get; set; }
        public string date { get; set; }
        public string osci_id { get; set; }
        public string receiver { get; set; }
        public string result { get; set; }
    }

    /// <summary>
    /// Search criteria are all strings, left null unless set, and are sent with the token.
    /// </summary>
    public class SearchRequest
    {
        public string token { get; set; }
        public string identitySafeId { get; set; }
        public string identityStatus { get; set; }
        public string identityType { get; set; }
        public string identityUsername { get; set; }
        public string identityFirstname { get; set; }
        public string identitySurname { get; set; }
        public string identityPostalcode { get; set; }
        public string identityCity { get; set; }
        public string identityChamberType { get; set; }
        public string identityChamberMembershipId { get; set; }
        public string identityOfficeName { get; set; }
    }
    /// <summary>
    /// results is a field initialised to an empty list, so it is never null unless something
    /// assigns null.
    /// </summary>
    public class SearchResponse
    {
        public string token { get; set; }
        public List<beA_identity> results = new List<beA_identity>();
    }
}
