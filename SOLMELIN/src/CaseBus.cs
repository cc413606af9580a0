/*
 * Holds the bus-related details of a case and saves or loads them through two stored procedures.
 * Add sends every property as a typed parameter to uspAddCaseBus. Read sends only CaseID to
 * uspGetCaseBus and fills the properties from the result by column position. Each call opens its
 * own connection from the supplied connection string, and a finally block closes it whether or not
 * the command succeeds.
 */
using NorteVo;
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// A struct, so Read changes only the variable it is called on; calling it through a copy, such
    /// as a value taken from a collection, leaves the stored value unchanged.
    /// </summary>
    public struct CaseBus
    {
        //CaseID
        public int CaseID { get; set; }

        //DriverName
        public string DriverName { get; set; }

        //DriverID
        public string DriverID { get; set; }

        //DriverDesc
        public string DriverDesc { get; set; }

        //VehicleDesc
        public string VehicleDesc { get; set; }

        //NumPassengers
        public int NumPassengers { get; set; }

        //EvidenceAvailable
        public char EvidenceAvailable { get; set; }

        //EvidenceWhyNot
        public string EvidenceWhyNot { get; set; }

        /// <summary>
        /// Returns mResult, which nothing here changes, so a successful call returns 0; database
        /// failures reach the caller as exceptions.
        /// </summary>
        public int Add(string pConn)
        {
            //Locals
            int mResult = 0;

            //sql stuff
            //Connection
            SqlConnection mMyConnection = new SqlConnection(pConn);

            //Command
            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.CommandText = "uspAddCaseBus";
            mMyCommand.CommandType = CommandType.StoredProcedure;
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            mMyCommand.Parameters.Add("@DriverName", SqlDbType.VarChar, 100).Value = DriverName;
            mMyCommand.Parameters.Add("@DriverID", SqlDbType.VarChar, 20).Value = DriverID;
            // Size -1 maps to nvarchar(max), so the text has no length limit here.
            mMyCommand.Parameters.Add("@DriverDesc", SqlDbType.NVarChar, -1).Value = DriverDesc;
            mMyCommand.Parameters.Add("@VehicleDesc", SqlDbType.NVarChar, -1).Value = VehicleDesc;
            mMyCommand.Parameters.Add("@NumPassengers", SqlDbType.Int).Value = NumPassengers;
            // The char value is passed as a one-character Char parameter.
            mMyCommand.Parameters.Add("@EvidenceAvailable", SqlDbType.Char, 1).Value = EvidenceAvailable;
            mMyCommand.Parameters.Add("@EvidenceWhyNot", SqlDbType.NVarChar, -1).Value = EvidenceWhyNot;

            try
            {
                mMyConnection.Open();
                mMyCommand.ExecuteNonQuery();
            }
            catch
            {
                // Rethrows with the original stack trace; the finally block still releases the
                // connection and command.
                throw;
            }
            finally
            {
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }

            return mResult;
        }

        public void Read(string pConn)
        {
            //Sql Stuff
            SqlConnection mMyConnection = new SqlConnection(pConn);

            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.CommandText = "uspGetCaseBus";
            mMyCommand.CommandType = CommandType.StoredProcedure;
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            try
            {
                mMyConnection.Open();

                SqlDataReader mMyReader = mMyCommand.ExecuteReader();
                // Every row returned overwrites the fields, so with several rows the last one
                // wins. A NULL column leaves the existing value untouched rather than resetting
                // it.
                while (mMyReader.Read())
                {
                    // Ordinals are positional and must match the column order of the procedure's
                    // result set.
                    if (!mMyReader.IsDBNull(0)) { CaseID = mMyReader.GetInt32(0); }
                    if (!mMyReader.IsDBNull(1)) { DriverName = mMyReader.GetString(1); }
                    if (!mMyReader.IsDBNull(2)) { DriverID = mMyReader.GetString(2); }
                    if (!mMyReader.IsDBNull(3)) { DriverDesc = mMyReader.GetString(3); }
                    if (!mMyReader.IsDBNull(4)) { VehicleDesc = mMyReader.GetString(4); }
                    if (!mMyReader.IsDBNull(5)) { NumPassengers = mMyReader.GetInt32(5); }
                    // Convert.ToChar throws unless the string is exactly one character long.
                    if (!mMyReader.IsDBNull(6)) { EvidenceAvailable = Convert.ToChar(mMyReader.GetString(6)); }
                    if (!mMyReader.IsDBNull(7)) { EvidenceWhyNot = mMyReader.GetString(7); }
                }
                mMyReader.Close();
            }

            catch
            {
                throw;
            }

            finally
            {
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }
        }
    }
}
