 /*
  * Maps one appointment row between SQL Server stored procedures and the properties of an
  * Appointment instance. Read looks the row up by the Custom_ key fields and GetByID looks it up
  * by UniqueID. Both hand their opened command to ProcessAppointmentReader, which copies the
  * result columns into the properties by position. Update sends all fields and takes the row's
  * identity back into UniqueID. Delete and DeleteByID remove the row by the same two kinds of key
  * and reset UniqueID to 0. Each public method opens and closes its own connection from the string
  * passed in, so the instance holds only data between calls.
  */
 using System;
using System.Text;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
    #region Appointment

    public class Appointment
    {
        #region < Declarations >

        public TimeSpan Duration;

        public int UniqueID { get; set; } = 0;

        public int Type { get; set; } = 0;

        public DateTime StartDate { get; set; }

        public DateTime EndDate { get; set; }

        public bool AllDay { get; set; } = false;

        public string Subject { get; set; }

        public string Location { get; set; } = null;

        public string Description { get; set; } = null;

        public int Status { get; set; } = 0;

        public int Label { get; set; } = 0;

        public string ResourceID { get; set; } = null;

        public string ReminderInfo { get; set; } = null;

        public string RecurrenceInfo { get; set; } = null;

        public string OutLookEntryID { get; set; } = null;

        public string Custom_AppointmentType { get; set; } = null;

        public string Custom_SubType { get; set; } = null;

        public string Custom_LinkedID { get; set; } = null;

        /// <summary>
        /// A value of 0 means no branch. Read, Update and Delete all send it as SQL NULL rather
        /// than 0.
        /// </summary>
        public int Custom_BranchID { get; set; } = 0;

 
        #endregion

        #region < Methods >

        /// <summary>
        /// Looks up by branch, linked ID, appointment type and subtype, so the caller must set
        /// these properties first. Custom_LinkedID is sent as it is, while a null type or subtype
        /// and a branch of 0 become SQL NULL.
        /// </summary>
        public void Read(string pConn)
        {

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
           
            
            myCommand.CommandText = "uspGetAppointment";
            myCommand.CommandType = CommandType.StoredProcedure;

            if (Custom_BranchID == 0)
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID;
            }

            myCommand.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID;

            // Only null maps to SQL NULL here. An empty string is sent as an empty value and may
            // match different rows.
            if (Custom_AppointmentType == null)
            {
                myCommand.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType;
            }


            if (Custom_SubType == null)
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType;
            }

            

            // The connection must be open before ProcessAppointmentReader runs, because that
            // method executes the command directly. The finally block closes the connection even
            // when reading throws.
            try
            {
                myConnection.Open();
                ProcessAppointmentReader(myCommand);

            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;

            }
        }

        /// <summary>
        /// Loads by UniqueID alone but through the same reader as Read, so both methods fill the
        /// same properties in the same way.
        /// </summary>
        public void GetByID(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspGetAppointmentByID";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@UniqueID", SqlDbType.Int).Value = UniqueID;

            try
            {
                myConnection.Open();
                ProcessAppointmentReader(myCommand);

            }
            catch 
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;

            }
        }

        /// <summary>
        /// Expects the command's connection to be open already. It also expects the result columns
        /// in a fixed order, 0 to 17, matching the properties below; for example column 2 goes to
        /// StartDate and column 17 to Custom_BranchID. If the procedure's column order changes,
        /// values land in the wrong properties or a typed getter throws.
        /// </summary>
        private void ProcessAppointmentReader(SqlCommand myCommand)
        {
            try
            {

                SqlDataReader myReader = null;

                myReader = myCommand.ExecuteReader();
                // Each row is applied in turn, so with several rows the properties end up holding
                // the last row's values. With no rows nothing is assigned and the instance keeps
                // its earlier values.
                while (myReader.Read())
                {
                    // A NULL column skips the assignment rather than clearing the property. For
                    // example, if a previous load set Location and the new row's Location is NULL,
                    // Location keeps the old value.
                    if (!myReader.IsDBNull(0))
                    {
                        UniqueID = myReader.GetInt32(0);
                    }
                    if (!myReader.IsDBNull(1))
                    {
                        Type = myReader.GetInt32(1);
                    }
                    if (!myReader.IsDBNull(2))
                    {
                        StartDate = myReader.GetDateTime(2);
                    }
                    if (!myReader.IsDBNull(3))
                    {
                        EndDate = myReader.GetDateTime(3);
                    }
                    if (!myReader.IsDBNull(4))
                    {
                        AllDay = myReader.GetBoolean(4);
                    }
                    if (!myReader.IsDBNull(5))
                    {
                        Subject = myReader.GetString(5);
                    }
                    if (!myReader.IsDBNull(6))
                    {
                        Location = myReader.GetString(6);
                    }
                    if (!myReader.IsDBNull(7))
                    {
                        Description = myReader.GetString(7);
                    }
                    if (!myReader.IsDBNull(8))
                    {
                        Status = myReader.GetInt32(8);
                    }
                    if (!myReader.IsDBNull(9))
                    {
                        Label = myReader.GetInt32(9);
                    }
                    if (!myReader.IsDBNull(10))
                    {
                        ResourceID = myReader.GetString(10);
                    }
                    if (!myReader.IsDBNull(11))
                    {
                        ReminderInfo = myReader.GetString(11);
                    }
                    if (!myReader.IsDBNull(12))
                    {
                        RecurrenceInfo = myReader.GetString(12);
                    }
                    if (!myReader.IsDBNull(13))
                    {
                        OutLookEntryID = myReader.GetString(13);
                    }
                    if (!myReader.IsDBNull(14))
                    {
                        Custom_AppointmentType = myReader.GetString(14);
                    }
                    if (!myReader.IsDBNull(15))
                    {
                        Custom_SubType = myReader.GetString(15);
                    }
                    if (!myReader.IsDBNull(16))
                    {
                        Custom_LinkedID = myReader.GetString(16);
                    }

                    if (!myReader.IsDBNull(17))
                    {
                        Custom_BranchID = myReader.GetInt32(17);
                    }
                }

                myReader.Close();

            }
            catch
            {
                throw;
            }

        }


        public int Update(string pConn)
        {

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspUpdateAppointment";
            myCommand.CommandType = CommandType.StoredProcedure;
                        
            myCommand.Parameters.Add("@UniqueID", SqlDbType.Int).Value = UniqueID;
            myCommand.Parameters.Add("@Type", SqlDbType.Int).Value = Type;
            myCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate;
            myCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = EndDate;
            myCommand.Parameters.Add("@AllDay", SqlDbType.Bit).Value = AllDay;
            myCommand.Parameters.Add("@Subject", SqlDbType.NVarChar, 256).Value = Subject;
            myCommand.Parameters.Add("@Location", SqlDbType.NVarChar, 256).Value = Location;
            myCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 2048).Value = Description;
            myCommand.Parameters.Add("@Status", SqlDbType.Int).Value = Status;
            myCommand.Parameters.Add("@Label", SqlDbType.Int).Value = Label;

            // A null, empty or whitespace-only ResourceID is sent as SQL NULL. A size of -1
            // declares an nvarchar(max) parameter with no length limit.
            if (String.IsNullOrWhiteSpace(ResourceID))
            {
                myCommand.Parameters.Add("@ResourceID", SqlDbType.NVarChar, -1).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@ResourceID", SqlDbType.NVarChar, -1).Value = ResourceID;
            }
            myCommand.Parameters.Add("@ReminderInfo", SqlDbType.NVarChar, 2024).Value = ReminderInfo;
            myCommand.Parameters.Add("@RecurrenceInfo", SqlDbType.NVarChar, 2024).Value = RecurrenceInfo;

            if (OutLookEntryID == null)
            {
                myCommand.Parameters.Add("@OutLookEntryID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@OutLookEntryID", SqlDbType.Int).Value = OutLookEntryID;
            }
            myCommand.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType;

            // A null subtype or linked ID becomes SQL NULL, while an empty string is sent as it
            // is.
            if (Custom_SubType == null)
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType;
            }

            if (Custom_LinkedID == null)
            {
                myCommand.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID;
            }

            // Branch 0 is sent as SQL NULL, the same as in Read and Delete.
            if (Custom_BranchID == 0)
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID;
            }

            // This output parameter carries the row's identity back. Its value is read only after
            // ExecuteNonQuery returns, because output values are filled in once the command
            // completes.
            SqlParameter paramOut = myCommand.Parameters.Add("@Identity", SqlDbType.Int);
            paramOut.Direction = ParameterDirection.Output;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // Example: if the procedure sets @Identity to 57, UniqueID becomes 57 and Update
                // returns 57.
                UniqueID = Convert.ToInt32(myCommand.Parameters["@Identity"].Value);
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }

            return UniqueID;
        }
        
        /// <summary>
        /// Deletes by the Custom_ key fields rather than by UniqueID, so it needs the same type,
        /// subtype, branch and linked ID that identify the appointment in Read.
        /// </summary>
        public void Delete(string pConn)
        {
            SqlConnection myConnection = new SqlConnection (pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspDeleteAppointment";
            myCommand.CommandType = CommandType.StoredProcedure;

            myCommand.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType;
            if (Custom_SubType == null)
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType;
            }

            if (Custom_BranchID == 0)
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID;
            }

            myCommand.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // UniqueID is cleared only after the command succeeds; if it throws, UniqueID
                // keeps its value.
                UniqueID = 0;
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
        }

        /// <summary>
        /// Deletes by UniqueID, which must already be set, for example by GetByID or Update.
        /// </summary>
        public void DeleteByID(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspDeleteAppointmentByID";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@UniqueID", SqlDbType.Int).Value = UniqueID;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // As in Delete, UniqueID is reset only when the command completes without an
                // exception.
                UniqueID = 0;
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
        }

        #endregion
    }

    #endregion


}
