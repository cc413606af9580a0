/*
 * Moves a letter or email template definition between a Letter value and the database through two
 * stored procedures. Read sends Code to uspRetrieveLetter and copies each returned row into the
 * fields, and AddUpdate sends the fields to uspUpdateLetters. Each call opens its own connection
 * and closes it in a finally block, so nothing is held between calls. The two print options are
 * stored as one-character Y/N values, turned into bools on read and back into Y/N on write.
 */
namespace SOLMELIN
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Windows.Forms;

    /// <summary>
    /// Because Letter is a struct, Read changes only the variable it is called on; calling it on a
    /// copy, such as an element taken from a list indexer, leaves the stored element unchanged.
    /// </summary>
    public struct Letter
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public string Filename { get; set; }
        public string Recipient { get; set; }
        public int ActionDays { get; set; }
        public int RemindDays { get; set; }
        public string LinkedDate { get; set; }
        public string StatusPred { get; set; }
        public string StatusSucc { get; set; }
        public bool AutoPrint { get; set; }
        public int NoOfCopies { get; set; }
        public int NoOfUnits { get; set; }
        public bool ShowPrintDialog { get; set; }
        public bool GenerateEvent { get; set; }
        public string CustomEventText { get; set; }
        public bool ExpireOnOpen { get; set; }
        public string BaseFolder { get; set; }
        public string CaseTypeFolder { get; set; }
        public string CaseSubTypeFolder { get; set; }
        public bool IsLetterTemplate { get; set; }
        public bool IsEmailTemplate { get; set; }
        public string LetterAlias { get; set; }

        /// <summary>
        /// Returns the number of rows read, which is 0 when Code matches nothing, leaving every
        /// field as it was. Code is both the lookup key and the first column copied back, so it
        /// must be set before the call.
        /// </summary>
        public int Read(string pConn)
        {
            int read = 0;
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand readLetter = conn.CreateCommand();
            readLetter.CommandText = "uspRetrieveLetter";
            readLetter.CommandType = CommandType.StoredProcedure;
            readLetter.Parameters.Add("@Code", SqlDbType.VarChar, 10).Value = this.Code;

            try
            {
                conn.Open();
                SqlDataReader readData = readLetter.ExecuteReader();
                while (readData.Read())
                {
                    // Each row overwrites the fields, so if several rows come back the last one
                    // wins, and the count includes all of them.
                    read = read + 1;

                    // A NULL in this and most other columns leaves the field's earlier value in
                    // place rather than clearing it.
                    if (!readData.IsDBNull(0))
                        this.Code = readData.GetString(0);

                    if (!readData.IsDBNull(1))
                        this.Name = readData.GetString(1);

                    if (!readData.IsDBNull(2))
                        this.Filename = readData.GetString(2);                       

                    if (!readData.IsDBNull(3))
                        this.Recipient = readData.GetString(3);

                    if (!readData.IsDBNull(4))
                        this.ActionDays = readData.GetInt32(4);

                    if (!readData.IsDBNull(5))
                        this.RemindDays = readData.GetInt32(5);

                    // These four fields differ: a NULL in LinkedDate, StatusPred, StatusSucc or
                    // CustomEventText becomes an empty string, so after a read they are never
                    // null.
                    if (!readData.IsDBNull(6))
                        this.LinkedDate = readData.GetString(6);
                    else
                        this.LinkedDate = "";

                    if (!readData.IsDBNull(7))
                        this.StatusPred = readData.GetString(7);
                    else
                        this.StatusPred = "";

                    if (!readData.IsDBNull(8))
                        this.StatusSucc = readData.GetString(8);
                    else
                        this.StatusSucc = "";

                    // The flag is reset first, so a NULL or any value other than 'Y' gives false.
                    // Convert.ToChar needs a string of exactly one character; an empty or longer
                    // value throws FormatException, which the catch block rethrows.
                    this.AutoPrint = false;
                    if (!readData.IsDBNull(9))
                        if (Convert.ToChar(readData.GetString(9)) == 'Y')
                            this.AutoPrint = true;

                    if (!readData.IsDBNull(10))
                        this.NoOfCopies = readData.GetInt32(10);

                    if (!readData.IsDBNull(11))
                        this.NoOfUnits = readData.GetInt32(11);

                    this.ShowPrintDialog = false;
                    if (!readData.IsDBNull(12))
                        if (Convert.ToChar(readData.GetString(12)) == 'Y')
                            this.ShowPrintDialog = true;                       

                    if (!readData.IsDBNull(13))
                        this.GenerateEvent = readData.GetBoolean(13);

                    if (!readData.IsDBNull(14))
                        this.CustomEventText = readData.GetString(14);
                    else
                        this.CustomEventText = "";

                    if (!readData.IsDBNull(15))
                        this.ExpireOnOpen = readData.GetBoolean(15);

                    // Column 16 fills CaseTypeFolder; the BaseFolder property is not set here.
                    if (!readData.IsDBNull(16))
                        this.CaseTypeFolder = readData.GetString(16);

                    // Letter or email template check
                    if (!readData.IsDBNull(17))
                        this.IsLetterTemplate = readData.GetBoolean(17);

                    if (!readData.IsDBNull(18))
                        this.IsEmailTemplate = readData.GetBoolean(18);

                    // New Folder Field
                    if (!readData.IsDBNull(19))
                        this.CaseSubTypeFolder = readData.GetString(19);
                }

                readData.Close();
            }
            catch
            {
                // The exception is rethrown, so the caller sees a failure as that exception rather
                // than as a return value.
                read = -1;
                throw;
            }
            finally
            {
                // Runs after both success and failure, releasing the connection and then the
                // command.
                conn.Close();
                conn.Dispose();
                conn = null;
                readLetter.Dispose();
                readLetter = null;
            }
            return read;
        }

        /// <summary>
        /// Sends every field in one procedure call and returns true once it has run; a database
        /// error propagates as an exception instead of a false result.
        /// </summary>
        public bool AddUpdate(string pConn, string pUserID)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspUpdateLetters";

            // A null string property leaves the parameter Value null, which ADO.NET treats as not
            // supplied rather than as DBNull.
            cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 50).Value = this.Code;
            cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = this.Name;
            cmd.Parameters.Add("@Filename", SqlDbType.NVarChar, 100).Value = this.Filename;
            cmd.Parameters.Add("@Recipient", SqlDbType.NVarChar, 100).Value = this.Recipient;
            cmd.Parameters.Add("@ActionDays", SqlDbType.Int).Value = this.ActionDays;
            cmd.Parameters.Add("@RemindDays", SqlDbType.Int).Value = this.RemindDays;
            cmd.Parameters.Add("@LinkedDate", SqlDbType.NVarChar, 50).Value = this.LinkedDate;
            cmd.Parameters.Add("@StatusPred", SqlDbType.NVarChar, 50).Value = this.StatusPred;
            cmd.Parameters.Add("@StatusSucc", SqlDbType.NVarChar, 50).Value = this.StatusSucc;
            // This mirrors Read: true becomes Y and false becomes N, so a read followed by a save
            // keeps the flag.
            cmd.Parameters.Add("@AutoPrint", SqlDbType.Char, 1).Value = this.AutoPrint ? "Y" : "N";
            cmd.Parameters.Add("@NoOfCopies", SqlDbType.Int).Value = this.NoOfCopies;
            cmd.Parameters.Add("@NoOfUnits", SqlDbType.Int).Value = this.NoOfUnits;
            cmd.Parameters.Add("@ShowPrintDialog", SqlDbType.Char, 1).Value = this.ShowPrintDialog ? "Y" : "N";
            cmd.Parameters.Add("@GenerateEvent", SqlDbType.Bit).Value = this.GenerateEvent;
            cmd.Parameters.Add("@CustomEventText", SqlDbType.NVarChar, 150).Value = this.CustomEventText;
            cmd.Parameters.Add("@ExpireOnOpen", SqlDbType.Bit).Value = this.ExpireOnOpen;
            // @BaseFolder is given CaseTypeFolder, the same value Read fills from column 16.
            cmd.Parameters.Add("@BaseFolder", SqlDbType.NVarChar, 100).Value = this.CaseTypeFolder;
            // Letter or Email template flags
            cmd.Parameters.Add("@IsLetterTemplate", SqlDbType.Bit).Value = this.IsLetterTemplate;
            cmd.Parameters.Add("@IsEmailTemplate", SqlDbType.Bit).Value = this.IsEmailTemplate;

            // Subtype Folder
            cmd.Parameters.Add("@CaseSubTypeFolder", SqlDbType.NVarChar, 100).Value = this.CaseSubTypeFolder;

            try
            {
                conn.Open();
                // Update Letter Table
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }
            return true;
        }
    }
}
