/*
 * Holds one database update step: a from-version, a to-version, a resource file name and a flag
 * saying whether users are warned. The constructor sets all four, and read-write properties over
 * private fields expose them without any checks.
 */
using System;

namespace SOLMELIN
{
    public class DBUpdateInfo
    {
        private decimal mFromVersion;
        private decimal mToVersion;
        private string mResourceFile;
        private bool mWarnUsers;

        /// <summary>
        /// Versions are decimals, so values such as 1.10 and 1.1 compare as equal.
        /// </summary>
        public DBUpdateInfo(Decimal pFromVersion, Decimal pToVersion, string pResourceFile, bool pWarnUsers)
        {
            mFromVersion = pFromVersion;
            mToVersion = pToVersion;
            mResourceFile = pResourceFile;
            mWarnUsers = pWarnUsers;
        }

        public decimal FromVersion
        {
            get { return mFromVersion; }
            set { mFromVersion = value; }
        }

        public decimal ToVersion
        {
            get { return mToVersion; }
            set { mToVersion = value; }
        }

                  public string ResourceFile
        {
            get { return mResourceFile; }
            set { mResourceFile = value; }
        }

        public bool WarnUsers
        {
            get { return mWarnUsers; }
            set { mWarnUsers = value; }
        }
    }
}
