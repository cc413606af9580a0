using System;

namespace SOLMELIN
{
     public class DateRange
    {
        //generic set of variables and methods for the five main tables containing start and end dates - "Stage" and "Status" for cases and matters, "Approved" for case/matter/department
        private int mID;
        private int mType;
        private string mTypeDescription;
        private DateTime mStartDate;
        private DateTime mEndDate;

        public int ID
        {
            get { return this.mID; }
            set { this.mID = value; }
        }

        public int Type
        {
            get { return this.mType; }
            set { this.mType = value; }
        }

        public string TypeDescription
        {
            get { return this.mTypeDescription; }
            set { this.mTypeDescription = value; }
        }

        public DateTime StartDate
        {
            get { return this.mStartDate; }
            set { this.mStartDate = value; }
        }

        public DateTime EndDate
        {
            get { return this.mEndDate; }
            set { this.mEndDate = value; }
        }
}
}
