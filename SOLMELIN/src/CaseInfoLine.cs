/*
 * Carries one row of case information: the case number, an alternative identifier, a person's name
 * parts and a type, each as a property over a private field, with no behaviour.
 */
using NorteVo;
using System;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public struct CaseInfoLine
    {
        private int mCaseID;
        private string mAlternativeID;
        private string mForename;
        private string mSurname;
        private string mTitle;
        private string mMiddlename;
        private string mType;

        public int CaseID { get { return mCaseID; } set { mCaseID = value; } }
        public string AlternativeID { get { return mAlternativeID; } set { mAlternativeID = value; } }
        public string Forename { get { return mForename; } set { mForename = value; } }
        public string Surname { get { return mSurname; } set { mSurname = value; } }
        public string Title { get { return mTitle; } set { mTitle = value; } }
        public string Middlename { get { return mMiddlename; } set { mMiddlename = value; } }
        public string Type { get { return mType; } set { mType = value; } }

        /// <summary>
        /// Declared apart from the other fields but backed the same way; ID is an int separate from
        /// CaseID, and both start at zero.
        /// </summary>
        private int mID;

        public int ID { get { return mID; } set { mID = value; } }
    }
}
