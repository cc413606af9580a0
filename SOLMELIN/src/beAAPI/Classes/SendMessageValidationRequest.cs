/*
 * Plain data holder that pairs a list of validation entries with a token string and has no logic
 * of its own.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using static System.String;

namespace SOLMELIN.beAAPI.Classes
{
    public class SendMessageValidationRequest
    {
        /// <summary>
        /// Starts as an empty list, so entries can be added without a null check unless it is
        /// reassigned.
        /// </summary>
        public List<beA.validation> Validations { get; set; } = new List<beA.validation>();
        public string ValidationTokenMSG { get; set; }
    }
}
