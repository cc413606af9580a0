/*
 * Loads the field definitions for a named dynamic entity, and saves, deletes and numbers that
 * entity's rows for a case. Each method opens its own SQL Server connection from the passed
 * connection string and calls one stored procedure. EntityType decides which procedure a write
 * uses, and UpdateFixedData does nothing for Dynamic_EntityDetails. UpdateFixedData writes the
 * fixed case row and copies the returned key into CaseOrgID or CasePersonID, while
 * UpdateDynamicData writes the changed values in DynamicFieldList against keys the caller passes
 * in. GetNextDynamicDataDetailsIndex fills DetailsIndex, which UpdateFixedData and Delete then
 * send.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Holds an entity's definition, its saved keys for one case and its display state in one
    /// object; the write methods read and update these properties instead of taking most values as
    /// arguments.
    /// </summary>
    public class DynamicEntity
    {
        public int ID { get; set; }             
        /// <summary>
        /// Compared against MyEnums.Dynamic_EntityOrg, Dynamic_EntityPerson and
        /// Dynamic_EntityDetails to pick the stored procedure in UpdateFixedData and Delete, and
        /// sent as a one-character value by GetNextDynamicDataDetailsIndex.
        /// </summary>
        public Char EntityType { get; set;}        
        public string EntityName { get; set; }
        public string EntityLabel { get; set; }
        public string Parent { get; set; }
        public bool MultiplePerCase { get; set; }
        public string LetterFolder { get; set; }
        public bool SelectFromList { get; set; }
        public bool NameOnlyMandatory { get; set; }

        // Data Properties
        public int CaseID { get; set; }
        public string Ref { get; set; }
        /// <summary>
        /// Zero means no case-organisation row is saved yet; UpdateFixedData sends zero as NULL and
        /// then replaces this with the key the procedure returns.
        /// </summary>
        public int CaseOrgID { get; set; }
        public string OrgID { get; set; }
        public string OrgContactID { get; set; }
        public Org CachedOrg { get; set; }
        /// <summary>
        /// Follows the same zero-means-new rule as CaseOrgID, for person entities.
        /// </summary>
        public int CasePersonID { get; set; }
        public string ThirdPartyID { get; set; }
        public ThirdParty CachedThirdParty { get; set; }
        public bool EntityUpdated { get; set; }
        public bool EntityDeleted { get; set; }
        /// <summary>
        /// Must be non-null before UpdateDynamicData, which walks it and writes only the entries
        /// whose FieldUpdated is set.
        /// </summary>
        public List<DynamicField> DynamicFieldList { get; set; }
        public bool OpenByDefault { get; set; }
        public string DisplayEntityName { get; set; }
        /// <summary>
        /// Filled by GetNextDynamicDataDetailsIndex; UpdateFixedData sends it for org and person
        /// entities, and Delete uses it to pick a details row.
        /// </summary>
        public int DetailsIndex { get; set; }

        // Display Properties
        public int idx { get; set; }
        public bool Closeable { get; set; }
        public int ParentImageIndex { get; set; }

        /// <summary>
        /// Runs the field-definition procedure for EntityName and maps each result row to a new
        /// DynamicField; it returns a new list, which is empty when no rows match, and does not
        /// assign DynamicFieldList.
        /// </summary>
        public List<DynamicField> GetFieldsByEntityName(string pConn)
        {
            List<DynamicField> pList = null;
            pList = new List<DynamicField>();

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();
            sqlCommand.CommandText = "uspGetDynamicEntityFieldsByEntityName";
            sqlCommand.CommandType = CommandType.StoredProcedure;
            sqlCommand.Parameters.Add("@EntityName", SqlDbType.VarChar, 50).Value = EntityName;
            try
            {
                Conn.Open();
                var reader = sqlCommand.ExecuteReader();
                while (reader.Read())
                {
                    DynamicField l = new DynamicField();

                    // Columns are read by position, so the procedure must return them in this
                    // order: ID, type, name, label, min, max, width, height, code list, control
                    // type, edit mask, mask type, max length, URL, calculation, read-only. A NULL
                    // column leaves that property at its default.
                    if (!reader.IsDBNull(0))
                        l.ID = reader.GetInt32(0);
                    if (!reader.IsDBNull(1))
                        l.FieldType = reader.GetString(1);
                    if (!reader.IsDBNull(2))
                        l.FieldName = reader.GetString(2);
                    if (!reader.IsDBNull(3))
                        l.FieldLabel = reader.GetString(3);
                    if (!reader.IsDBNull(4))
                        l.FieldMinValue = reader.GetString(4);
                    if (!reader.IsDBNull(5))
                        l.FieldMaxvalue = reader.GetString(5);
                    if (!reader.IsDBNull(6))
                        l.FieldDisplayWidth = reader.GetInt32(6);
                    if (!reader.IsDBNull(7))
                        l.FieldDisplayHeight = reader.GetInt32(7);
                    if (!reader.IsDBNull(8))
                        l.FieldParmCodeListID = reader.GetInt32(8);
                    if (!reader.IsDBNull(9))
                        l.FieldDisplayControlType = reader.GetString(9);
                    if (!reader.IsDBNull(10))
                        l.FieldEditMask = reader.GetString(10);
                    if (!reader.IsDBNull(11))
                        l.FieldMaskType = reader.GetString(11);
                    if (!reader.IsDBNull(12))
                        l.FieldMaxLength = reader.GetInt32(12);
                    if (!reader.IsDBNull(13))
                        l.FieldURLString = reader.GetString(13);
                    if (!reader.IsDBNull(14))
                        l.FieldCalculation = reader.GetString(14);
                    if (!reader.IsDBNull(15))
                        l.FieldReadOnly = reader.GetBoolean(15);

                    pList.Add(l);
                }
                reader.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }

            return pList;
        }

        /// <summary>
        /// Inserts or updates the fixed case row for an org or person entity in one procedure call,
        /// then stores the key the procedure returns so that later calls target the same row.
        /// </summary>
        public void UpdateFixedData(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();
            sqlCommand.CommandType = CommandType.StoredProcedure;

            // A zero CaseID is sent as NULL rather than 0.
            if (CaseID == 0)
            {
                sqlCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                sqlCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            }

            // Null, empty and whitespace-only references such as "  " are all sent as NULL; any
            // other value is sent as it is, without trimming.
            if (Ref == null || string.IsNullOrEmpty(Ref.Trim()))
            {
                sqlCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 50).Value = DBNull.Value;
            }
            else
            {
                sqlCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 50).Value = Ref;
            }
         
            // These two are sent for every kind without the zero-to-NULL mapping that the keys
            // get.
            sqlCommand.Parameters.Add("@DisplayEntityName", SqlDbType.VarChar, 50).Value = DisplayEntityName;
            sqlCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = DetailsIndex;

            if (EntityType == MyEnums.Dynamic_EntityOrg)
            {
                sqlCommand.CommandText = "uspUpdateCaseOrg";

                // Worked case: a new org has CaseOrgID 0, so @CaseOrgID goes as NULL; if the
                // procedure returns 42 in @NewCaseOrgID, CaseOrgID becomes 42 and the next save
                // sends 42.
                if (CaseOrgID == 0)
                    sqlCommand.Parameters.Add("@CaseOrgID", SqlDbType.Int).Value = DBNull.Value;
                else
                    sqlCommand.Parameters.Add("@CaseOrgID", SqlDbType.Int).Value = CaseOrgID;

                if (OrgID == null || string.IsNullOrEmpty(OrgID.Trim()))
                    sqlCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = DBNull.Value;
                else
                    sqlCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = OrgID;

                if (OrgContactID == null || string.IsNullOrEmpty(OrgContactID.Trim()))
                    sqlCommand.Parameters.Add("@OrgContactID", SqlDbType.VarChar, 10).Value = DBNull.Value;
                else
                    sqlCommand.Parameters.Add("@OrgContactID", SqlDbType.VarChar, 10).Value = OrgContactID;

                // Output parameter that carries the saved row's key back; it is read only after
                // ExecuteNonQuery has run.
                SqlParameter newCaseOrgIdParam = sqlCommand.Parameters.Add("@NewCaseOrgID", SqlDbType.Int);
                newCaseOrgIdParam.Direction = ParameterDirection.Output;
            }
            else if (EntityType == MyEnums.Dynamic_EntityPerson)
            {
                sqlCommand.CommandText = "uspUpdateCasePerson";

                if (CasePersonID == 0)
                    sqlCommand.Parameters.Add("@CasePersonID", SqlDbType.Int).Value = DBNull.Value;
                else
                    sqlCommand.Parameters.Add("@CasePersonID", SqlDbType.Int).Value = CasePersonID;

                // Uses the same null-or-blank rule as Ref; the ID parameter is declared as 10
                // characters.
                if (ThirdPartyID == null || string.IsNullOrEmpty(ThirdPartyID.Trim()))
                    sqlCommand.Parameters.Add("@ThirdPartyID", SqlDbType.VarChar, 10).Value = DBNull.Value;
                else
                    sqlCommand.Parameters.Add("@ThirdPartyID", SqlDbType.VarChar, 10).Value = ThirdPartyID;

                SqlParameter newCasePersonIdParam = sqlCommand.Parameters.Add("@NewCasePersonID", SqlDbType.Int);
                newCasePersonIdParam.Direction = ParameterDirection.Output;
            }
            else if (EntityType == MyEnums.Dynamic_EntityDetails)
            {
                // Details entities have no fixed row here, so the method returns before any
                // connection is opened and nothing is sent.
                return;
            }

            try
            {
                Conn.Open();
                int numInserted = 0;
                numInserted = sqlCommand.ExecuteNonQuery();
                // The key is copied back only for the kind that declared the matching output
                // parameter.
                if (EntityType == MyEnums.Dynamic_EntityOrg)
                {
                    CaseOrgID = Convert.ToInt32(sqlCommand.Parameters["@NewCaseOrgID"].Value);
                }
                else if (EntityType == MyEnums.Dynamic_EntityPerson)
                {
                    CasePersonID = Convert.ToInt32(sqlCommand.Parameters["@NewCasePersonID"].Value);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                // Cleanup runs on success and on failure, so the connection is released even when
                // the procedure throws, and the catch passes the original exception on unchanged.
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
        }

        /// <summary>
        /// Writes each changed field value in DynamicFieldList as its own procedure call over one
        /// shared connection. The keys come from the arguments, not from this object's CaseOrgID or
        /// CasePersonID, and each zero key is sent as NULL.
        /// </summary>
        public void UpdateDynamicData(string pConn, int pDynamicEntityID, int pCaseDynamicOrgID, int pCaseDynamicPersonID, int pDetailsCaseID, int pDetailsIndex)
        {
            SqlConnection Conn = new SqlConnection(pConn);

            try
            {
                Conn.Open();
                // No transaction wraps the loop, so if one field's call throws, the values already
                // written stay written and the remaining fields are not attempted.
                foreach (DynamicField DF in DynamicFieldList)
                {
                    if (DF.FieldUpdated)
                    {
                        SqlCommand sqlCommand = Conn.CreateCommand();

                        // A zero FieldValueID sends @ID as NULL; a non-zero value passes the
                        // existing value row's ID.
                        if (DF.FieldValueID == 0)
                            sqlCommand.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value;
                        else
                            sqlCommand.Parameters.Add("@ID", SqlDbType.Int).Value = DF.FieldValueID;

                        if (pCaseDynamicOrgID == 0)
                            sqlCommand.Parameters.Add("@CaseOrgID", SqlDbType.Int).Value = DBNull.Value;
                        else
                            sqlCommand.Parameters.Add("@CaseOrgID", SqlDbType.Int).Value = pCaseDynamicOrgID;

                        if (pCaseDynamicPersonID == 0)
                            sqlCommand.Parameters.Add("@CasePersonID", SqlDbType.Int).Value = DBNull.Value;
                        else
                            sqlCommand.Parameters.Add("@CasePersonID", SqlDbType.Int).Value = pCaseDynamicPersonID;

                        if (pDetailsCaseID == 0)
                            sqlCommand.Parameters.Add("@DetailsCaseID", SqlDbType.Int).Value = DBNull.Value;
                        else
                            sqlCommand.Parameters.Add("@DetailsCaseID", SqlDbType.Int).Value = pDetailsCaseID;

                        if (pDetailsIndex == 0)
                            sqlCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = DBNull.Value;
                        else
                            sqlCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = pDetailsIndex;

                        sqlCommand.Parameters.Add("@FieldID", SqlDbType.Int).Value = DF.ID;
                        // Size -1 declares NVARCHAR(MAX), so a field value of any length is passed
                        // whole.
                        sqlCommand.Parameters.Add("@FieldValue", SqlDbType.NVarChar, -1).Value = DF.FieldValue;
                        // @EntityID takes the pDynamicEntityID argument, not this object's ID.
                        sqlCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = pDynamicEntityID;

                        sqlCommand.CommandText = "uspUpdateDynamicData";
                        sqlCommand.CommandType = CommandType.StoredProcedure;
                        int numInserted = 0;
                        numInserted = sqlCommand.ExecuteNonQuery();
                        // Each per-field command is disposed inside the loop, while the shared
                        // connection stays open until the finally block.
                        sqlCommand.Dispose();
                        sqlCommand = null;
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
            }
        }

        /// <summary>
        /// Removes the row for this entity's kind. Unlike UpdateFixedData, CaseID and the keys are
        /// sent as they are, so a zero reaches the procedure as 0 rather than NULL.
        /// </summary>
        public void Delete(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();
            sqlCommand.CommandType = CommandType.StoredProcedure;

            sqlCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            if (EntityType == MyEnums.Dynamic_EntityOrg)
            {
                sqlCommand.CommandText = "uspDeleteCaseOrg";
                sqlCommand.Parameters.Add("@CaseOrgID", SqlDbType.Int).Value = CaseOrgID;
            }
            else if (EntityType == MyEnums.Dynamic_EntityPerson)
            {
                sqlCommand.CommandText = "uspDeleteCasePerson";
                sqlCommand.Parameters.Add("@CasePersonID", SqlDbType.Int).Value = CasePersonID;
            }
            else if (EntityType == MyEnums.Dynamic_EntityDetails)
            {
                // Details rows are identified by entity ID and DetailsIndex together with CaseID.
                sqlCommand.CommandText = "uspDeleteCaseDynamicDataDetails";
                sqlCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = ID;
                sqlCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = DetailsIndex;
            }

            try
            {
                Conn.Open();
                int numInserted = 0;
                numInserted = sqlCommand.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
        }

        /// <summary>
        /// Asks the database for the next details index for this case, entity ID and kind, and
        /// stores it in DetailsIndex, overwriting any earlier value; the method itself returns
        /// nothing.
        /// </summary>
        public void GetNextDynamicDataDetailsIndex(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();
            sqlCommand.CommandType = CommandType.StoredProcedure;

            sqlCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            sqlCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = ID;
            // EntityType is sent as a single character, matching its Char type.
            sqlCommand.Parameters.Add("@EntityType", SqlDbType.Char, 1).Value = EntityType;
            SqlParameter nextDetailsIndexParam = sqlCommand.Parameters.Add("@NextDetailsIndex", SqlDbType.Int);
            nextDetailsIndexParam.Direction = ParameterDirection.Output;

            sqlCommand.CommandText = "uspGetNextDynamicDataDetailsIndex";

            try
            {
                Conn.Open();
                sqlCommand.ExecuteNonQuery();
                DetailsIndex = Convert.ToInt32(sqlCommand.Parameters["@NextDetailsIndex"].Value);
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
        }
    }

}
