/*
 * Holds one parameter row as plain properties: a code, two text identifiers, value slots of char,
 * int, real and text kinds, and last-update details. It does no database access or validation.
 */
using System;
using DevExpress.XtraEditors.Repository;
using System.Windows.Forms;
using System.Data.SqlClient;
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraEditors;
using DevExpress.Utils;
using NorteVo;

namespace SOLMELIN
{
    public class Parameter
    {
        public int ParameterCode { get; set; }
        public string ParameterID { get; set; }
        public string ParameterSubID { get; set; }
        public string ParamChar { get; set; }
        public int ParamInt { get; set; }
        public float ParamReal { get; set; }
        /// <summary>
        /// Nullable, so it can hold null when no update time is known.
        /// </summary>
        public DateTime? LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public string ParamText { get; set; }
        public int DateRange { get; set; }

        // constructor
        public Parameter(int ParameterCode,
            string ParameterID,
            string ParameterSubID,
            string ParamChar,
            int ParamInt,
            float ParamReal,
            DateTime? LastUpdatedTime,
            string LastUpdatedUser,
            string ParamText,
            int DateRange)
        {
            // this. is required because each argument has the same name as its property; without
            // it the argument would be assigned to itself.
            this.ParameterCode = ParameterCode;
            this.ParameterID = ParameterID;
            this.ParameterSubID = ParameterSubID;
            this.ParamChar = ParamChar;
            this.ParamInt = ParamInt;
            this.ParamReal = ParamReal;
            this.LastUpdatedTime = LastUpdatedTime;
            this.LastUpdatedUser = LastUpdatedUser;
            this.ParamText = ParamText;
            this.DateRange = DateRange;
        }
    }
}
