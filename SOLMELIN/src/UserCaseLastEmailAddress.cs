/*
 * Stores and fetches the e-mail address last recorded for a user and case, through two stored
 * procedures keyed on UserID and CaseID. AddUpdate writes EmailAddress for the pair, and Read
 * fills EmailAddress from an output parameter. Each call uses its own connection, built from the
 * string passed in and closed before the method returns.
 */
using System;
using System.Data;
using System.Data.SqlClient;
 
 
public class UserCaseLastEmailAddress
{
    #region < Declarations >
 

    public int ID { get; set; } = 0;
     
    public string UserID { get; set; } = null;     

    public int CaseID { get; set; } = 0;      

    public string EmailAddress { get; set; } = null;  

    #endregion

    #region < Methods >

    /// <summary>
    /// The key comes from the UserID and CaseID properties. The method returns true whenever the
    /// call completes, because failures surface as thrown exceptions rather than as false.
    /// </summary>
    public bool AddUpdate(string pConn, string pUserID)
    {
        SqlConnection myConnection = new SqlConnection(pConn);
        SqlCommand myCommand = myConnection.CreateCommand();
        myCommand.CommandType = CommandType.StoredProcedure;
        myCommand.CommandText = "uspUpdateUserCaseLastEmailAddress";

        myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = UserID;
        myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
        myCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = EmailAddress;

        try
        {
            myConnection.Open();
            myCommand.ExecuteNonQuery();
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
        return true;
    }

    /// <summary>
    /// Set UserID and CaseID first. A NULL output arrives as DBNull, which Convert.ToString turns
    /// into an empty string rather than null.
    /// </summary>
    public void Read(string pConn)
    {
        SqlConnection myConnection = new SqlConnection(pConn);
        SqlCommand myCommand = myConnection.CreateCommand();
        myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = UserID;
        myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

        // Size 100 caps the returned text, so a longer value from the procedure would be cut to
        // 100 characters.
        SqlParameter paramOut = myCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100);
        paramOut.Direction = ParameterDirection.Output;
 
        myCommand.CommandText = "uspGetUserCaseLastEmailAddress";
        myCommand.CommandType = CommandType.StoredProcedure;

        try
        {
            myConnection.Open();
            myCommand.ExecuteNonQuery();
            EmailAddress = Convert.ToString(myCommand.Parameters["@EmailAddress"].Value);  
           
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
