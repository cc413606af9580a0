/*
 * Loads, saves and deletes the tags attached to a case, each through its own stored procedure.
 * Every method opens a fresh SqlConnection from the connection string it is given and disposes it
 * in a finally block. Read returns new CaseTag objects filled with ID and Tag. AddUpdate saves the
 * current instance's ID and Tag, then stores the ID the procedure returns. Delete removes the row
 * matching the instance's ID.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;

namespace SOLMELIN
{
		public class CaseTag
	    {
				public int ID { get; set; }
				public string Tag { get; set; }
				public bool Updated { get; set; }
				public bool Deleted { get; set; }


				public bool AddUpdate(string pConn, int pCaseID, string pUserID)
				{
					// Declare
					SqlConnection con = new SqlConnection(pConn);
					SqlCommand cmd = con.CreateCommand();
					cmd.CommandType = System.Data.CommandType.StoredProcedure;
					cmd.CommandText = "uspUpdateCaseTag";
					cmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = ID;
					cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
					cmd.Parameters.Add("@Tag", System.Data.SqlDbType.NVarChar, 50).Value = Tag;
					// This output parameter carries the ID returned by the procedure and is read
					// back by name once ExecuteNonQuery completes.
					System.Data.SqlClient.SqlParameter theOutParm = cmd.Parameters.Add("@OutID", System.Data.SqlDbType.Int);
					theOutParm.Direction = System.Data.ParameterDirection.Output;

					// Execute
					try
					{
						// Open Connection
						con.Open();

                        // Execute
                        cmd.ExecuteNonQuery();

                        // update the id
                        ID = Convert.ToInt32(cmd.Parameters["@OutID"].Value);
					}
					catch (Exception ex)
					{
						// Just re-throw for the moment
						throw;
					}
					finally
					{
						// The finally block runs on success and on the rethrow path alike, so the
						// connection and command are released even when the call fails.
						con.Close();
						con.Dispose();
						con = null;
						cmd.Dispose();
						cmd = null;
					}
					// True is only reached on success; any failure leaves as an exception, so
					// false is never returned.
					return true;
				}

				
				/// <summary>
				/// Uses nothing from the current instance. Each returned tag has only ID and Tag
				/// set, with Updated and Deleted left false. A case with no tags yields an empty
				/// list, not null.
				/// </summary>
				public List<CaseTag> Read(string pConn, int pCaseID, string pUserID)
				{
                    // Declare
                    List<CaseTag> oReturn = new List<CaseTag>();
                    SqlConnection con = new SqlConnection(pConn);
                    SqlCommand cmd = con.CreateCommand();
                    cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
                    cmd.CommandText = "uspGetCaseTags";
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;

                    // Execute
                    try
                    {
                        // Open the connection
                        con.Open();

                        // Columns are read by position, 0 as ID and 1 as Tag, so this depends on
                        // the column order uspGetCaseTags returns.
                        SqlDataReader myReader = cmd.ExecuteReader();

                        // Beat on the data
                        while (myReader.Read())
                        {
                            CaseTag theCaseTag = new CaseTag();
                            // A NULL column is skipped, leaving ID at 0 or Tag at null on that
                            // tag.
                            if (!myReader.IsDBNull(0))
                                theCaseTag.ID = myReader.GetInt32(0);   //ID
                            if (!myReader.IsDBNull(1))
                                theCaseTag.Tag = myReader.GetString(1);   //Tag

                            // Add to the list
                            oReturn.Add(theCaseTag);
                        }

                        // Close the Reader
                        myReader.Close();

                    }
                    catch (Exception ex)
                    {
                        // Just re-throw for the moment
                        throw;
                    }
                    finally
                    {
                        con.Close();
                        con.Dispose();
                        con = null;
                        cmd.Dispose();
                        cmd = null;
                    }
                    return oReturn;
                }

                
                /// <summary>
                /// Deletes by this instance's ID alone, so the ID must already hold the database
                /// value, for example one set by Read or AddUpdate.
                /// </summary>
                public bool Delete(string pConn)
                {
					// Declare
					SqlConnection con = new SqlConnection(pConn);
					SqlCommand cmd = con.CreateCommand();
					cmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = ID;
					cmd.CommandText = "uspDeleteCaseTag";
					cmd.CommandType = System.Data.CommandType.StoredProcedure;


					// Execute
					try
					{
						// Open Connection
						con.Open();

						// Execute
						cmd.ExecuteNonQuery();

					}
					catch (Exception ex)
					{
						// Just re-throw for the moment
						throw;
					}
					finally
					{
						con.Close();
						con.Dispose();
						con = null;
						cmd.Dispose();
						cmd = null;
					}
					return true;
                }

		}
} 
