/*
 * Carries one contact attached to a case: identity, name, recipient, phone, fax and email details,
 * plus source and index values, each as a property over a private field. It has no behaviour;
 * callers fill and read the properties directly.
 */
using NorteVo;
using Newtonsoft.Json;
using System.Data.SqlClient;
using System.Web;

namespace SOLMELIN
{
    /// <summary>
    /// A struct, so copies are independent; set properties on the instance that will be kept, not
    /// on a copy taken from a collection.
    /// </summary>
    public struct CaseContact
    {
        private string mType;
        private string mID;
        private string mName;
        private string mRecipient;
        private string mHomePhone;
        private string mWorkPhone;
        private string mWorkExt;
        private string mMobile;
        private string mFax;
        private string mEmail;
        private string mTrueID;
        private string mSourceTable;
        private string mRef;
        private string mSecureID;
        /// <summary>
        /// The only non-string field; it starts at zero while the strings start null.
        /// </summary>
        private int mDetailsIndex;

        public string Type { get { return mType; } set { mType = value; } }
        public string ID { get { return mID; } set { mID = value; } }
        public string Name { get { return mName; } set { mName = value; } }
        public string Recipient { get { return mRecipient; } set { mRecipient = value; } }
        public string HomePhone { get { return mHomePhone; } set { mHomePhone = value; } }
        public string WorkPhone { get { return mWorkPhone; } set { mWorkPhone = value; } }
        public string WorkExt { get { return mWorkExt; } set { mWorkExt = value; } }
        public string Mobile { get { return mMobile; } set { mMobile = value; } }
        public string Fax { get { return mFax; } set { mFax = value; } }
        public string Email { get { return mEmail; } set { mEmail = value; } }
        public string TrueID { get { return mTrueID; } set { mTrueID = value; } }
        public string SourceTable { get { return mSourceTable; } set { mSourceTable = value; } }
        public string Ref { get { return mRef; } set { mRef = value; } }
        public string SecureID { get { return mSecureID; } set { mSecureID = value; } }
        public int DetailsIndex { get { return mDetailsIndex; } set { mDetailsIndex = value; } }
    }
}
