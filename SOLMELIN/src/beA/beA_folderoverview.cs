/*
 * Folder listing shapes. Each message comes either with its subject still encrypted (beA_messages)
 * or as plain text (beA_messages_dec), and each form has its own response wrapper. String fields
 * and lists start empty, while object fields start null.
 */
using System.Collections.Generic;

namespace SOLMELIN.beA
{
    /// <summary>
    /// Used for both addressees and sender, so a sender has the same fields as a recipient.
    /// </summary>
    public class beA_addressee
    {
        public string chamber = "";
        public string chamberMembershipId = "";
        public string city = "";
        public string firstname = "";
        public string identityId = "";
        public string personId = "";
        public string postalcode = "";
        public string ratype = "";
        public string safeId = "";
        public string status = "";
        public string street = "";
        public string streetnumber = "";
        public string surname = "";
        public string type = "";
        public string username = "";
    }

    public class beA_encSubject
    {
        public string iv = "";
        public string tag = "";
        public string value = "";
    }
    public class beA_sender
    {
        public string displayName = "";
    }



    /// <summary>
    /// encSubject and sender start null, unlike the empty-string defaults, so check them before
    /// use. attachments is a single string, not a list.
    /// </summary>
    public class beA_messages
    {
        public beA_encSubject encSubject = null;
        public List<beA_addressee> addressees = new List<beA_addressee>();
        public string attachments = "";
        public string checkRequired = "";
        public string confidential = "";
        public string deletion = "";
        public string egvpStatus = "";
        public string exported = "";
        public string folderId = "";
        public string messageId = "";
        public string osciSubjectType = "";
        public string received = "";
        public string referenceNumber = "";
        public string referenceNumberJustice = "";
        public beA_addressee sender = null;
        public string sent = "";
        public string symEncAlgorithm = "";
        public string urgent = "";
        public string zugegangen = "";
    }
    public class GetFolderOverviewResponse
    {
        public List<beA_messages> messages = new List<beA_messages>();
        public string token = "";
    }
    /// <summary>
    /// Same fields as beA_messages except encSubject, which is replaced by the decSubject string.
    /// decSubject starts null, not empty.
    /// </summary>
    public class beA_messages_dec
    {
        public List<beA_addressee> addressees = new List<beA_addressee>();
        public string attachments = "";
        public string checkRequired = "";
        public string confidential = "";
        public string deletion = "";
        public string decSubject = null;
        public string egvpStatus = "";
        public string exported = "";
        public string folderId = "";
        public string messageId = "";
        public string osciSubjectType = "";
        public string received = "";
        public string referenceNumber = "";
        public string referenceNumberJustice = "";
        public beA_addressee sender = null;
        public string sent = "";
        public string symEncAlgorithm = "";
        public string urgent = "";
        public string zugegangen = "";
    }

    /// <summary>
    /// Counterpart of GetFolderOverviewResponse for messages with a plain-text subject, with the
    /// same token field.
    /// </summary>
    public class GetFolderOverviewResponseDecrypted
    {
        public List<beA_messages_dec> messages = new List<beA_messages_dec>();
        public string token = "";
    }
}
