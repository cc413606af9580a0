/*
 * Loads the dynamic entities for a case type, subtype and case, and separately the fields of one
 * entity, through two stored procedures. Read replaces DynamicEntityList with one DynamicEntity
 * per returned row and leaves each entity's field list null. ReadEntityFields takes an entity's
 * ID, name and details index and returns its fields as a new list, without touching
 * DynamicEntityList. Both methods send SQL NULL for empty strings and zero IDs. Each call opens
 * and closes its own connection and rethrows database errors.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class DynamicEntities
    {

        /// <summary>
        /// Public field that Read replaces with a new list rather than clearing, so a reference
        /// taken earlier keeps the old entries.
        /// </summary>
        public List<DynamicEntity> DynamicEntityList = new List<DynamicEntity>();

        public void Read(string pConn, string pCaseType, string pCaseSubType, int pCaseID)
        {

            DynamicEntityList = new List<DynamicEntity>();
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();

            myCommand.CommandText = "uspGetDynamicEntitiesv2";
            myCommand.CommandType = CommandType.StoredProcedure;
            // Null and empty case types are both sent as SQL NULL; the same rule applies to the
            // subtype.
            if (string.IsNullOrEmpty(pCaseType))
            {
                myCommand.Parameters.Add("@CaseType", SqlDbType.Char, 1).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseType", SqlDbType.Char, 1).Value = pCaseType;
            }
            if (string.IsNullOrEmpty(pCaseSubType))
            {
                myCommand.Parameters.Add("@CaseSubType", SqlDbType.VarChar, 2).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseSubType", SqlDbType.VarChar, 2).Value = pCaseSubType;
            }

            // A case ID of 0 is treated as no case and sent as NULL, so 0 cannot select a real
            // case here.
            if (pCaseID == 0)
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            }
            // This method always sends 0 for both CMCPortalUser and ProfileID.
            myCommand.Parameters.Add("@CMCPortalUser", SqlDbType.Bit).Value = 0;
            myCommand.Parameters.Add("@ProfileID", SqlDbType.Int).Value = 0;

            try
            {
                myConnection.Open();
                SqlDataReader rdr = myCommand.ExecuteReader();
                while (rdr.Read())
                {
                    DynamicEntity myDynamicEntity = new DynamicEntity();
                    if (!rdr.IsDBNull(0)) myDynamicEntity.ID = rdr.GetInt32(0);
                    // Convert.ToChar needs a string of exactly one character, so an empty or
                    // longer entity type throws FormatException.
                    if (!rdr.IsDBNull(1)) myDynamicEntity.EntityType = System.Convert.ToChar(rdr.GetString(1));
                    if (!rdr.IsDBNull(2)) myDynamicEntity.EntityName = rdr.GetString(2);
                    if (!rdr.IsDBNull(3)) myDynamicEntity.EntityLabel = rdr.GetString(3);
                    if (!rdr.IsDBNull(4)) myDynamicEntity.Parent = rdr.GetString(4);
                    if (!rdr.IsDBNull(5)) myDynamicEntity.MultiplePerCase = rdr.GetBoolean(5); else myDynamicEntity.MultiplePerCase = false;
                    // Columns 6 to 8 are read only for organisation entities, and columns 9 to 10
                    // only for person entities. Other entity types leave both sets unset, and
                    // columns 11 to 13 are never read.
                    if (myDynamicEntity.EntityType == MyEnums.Dynamic_EntityOrg)
                    {
                        if (!rdr.IsDBNull(6)) myDynamicEntity.CaseOrgID = rdr.GetInt32(6);
                        if (!rdr.IsDBNull(7)) myDynamicEntity.OrgID = rdr.GetString(7);
                        if (!rdr.IsDBNull(8)) myDynamicEntity.OrgContactID = rdr.GetString(8);
                    }
                    else if (myDynamicEntity.EntityType == MyEnums.Dynamic_EntityPerson)
                    {
                        if (!rdr.IsDBNull(9)) myDynamicEntity.CasePersonID = rdr.GetInt32(9);
                        if (!rdr.IsDBNull(10)) myDynamicEntity.ThirdPartyID = rdr.GetString(10);
                    }
                    // From column 14 onwards, values are read for every entity type.
                    if (!rdr.IsDBNull(14)) myDynamicEntity.LetterFolder = rdr.GetString(14);
                    if (!rdr.IsDBNull(15)) myDynamicEntity.SelectFromList = rdr.GetBoolean(15);
                    if (!rdr.IsDBNull(16)) myDynamicEntity.NameOnlyMandatory = rdr.GetBoolean(16);
                    if (!rdr.IsDBNull(17)) myDynamicEntity.OpenByDefault = rdr.GetBoolean(17);
                    if (!rdr.IsDBNull(18)) myDynamicEntity.DetailsIndex = rdr.GetInt32(18);
                    // The display name starts as EntityName, so a NULL column 19 keeps it. For
                    // example, EntityName "Bank" with a NULL display name shows "Bank".
                    myDynamicEntity.DisplayEntityName = myDynamicEntity.EntityName;
                    if (!rdr.IsDBNull(19)) myDynamicEntity.DisplayEntityName = rdr.GetString(19);
                    if (!rdr.IsDBNull(20)) myDynamicEntity.CaseID = rdr.GetInt32(20);
                    if (!rdr.IsDBNull(21)) myDynamicEntity.Ref = rdr.GetString(21);
                    if (!rdr.IsDBNull(22)) myDynamicEntity.Closeable = rdr.GetBoolean(22);
                    // GetInt16 expects a smallint column; any other integer type throws
                    // InvalidCastException.
                    if (!rdr.IsDBNull(23)) myDynamicEntity.ParentImageIndex = rdr.GetInt16(23);
                    
                    // Fields are not loaded here; ReadEntityFields returns them separately.
                    myDynamicEntity.DynamicFieldList = null;

                    DynamicEntityList.Add(myDynamicEntity);
                }
                rdr.Close();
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
        /// Returns the fields of one entity in the order the procedure returns them. The list is
        /// empty, not null, when no rows come back.
        /// </summary>
        public List<DynamicField> ReadEntityFields(string pConn, string pCaseType, string pCaseSubType, 
            int pEntityID, string pEntityName, int pCaseID, string pOrgID, string pPersonID, int pDetailsIndex)
        {

            List<DynamicField> myNewdynamicFields = null;
         

            myNewdynamicFields = new List<DynamicField>();
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();

            myCommand.CommandText = "uspGetDynamicEntityFieldsv2";
            myCommand.CommandType = CommandType.StoredProcedure;
            if (string.IsNullOrEmpty(pCaseType))
            { myCommand.Parameters.Add("@CaseType", SqlDbType.Char, 1).Value = DBNull.Value; }
            else
            {
                myCommand.Parameters.Add("@CaseType", SqlDbType.Char, 1).Value = pCaseType;
            }
            if (string.IsNullOrEmpty(pCaseSubType))
            {
                myCommand.Parameters.Add("@CaseSubType", SqlDbType.VarChar, 2).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseSubType", SqlDbType.VarChar, 2).Value = pCaseSubType;
            }
            // Unlike the other inputs, EntityID and EntityName are passed as given, with no
            // mapping of 0 or empty to NULL.
            myCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = pEntityID;
            myCommand.Parameters.Add("@EntityName", SqlDbType.VarChar, 50).Value = pEntityName;
            if (pCaseID == 0)
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            }
            // An empty organisation or person ID is sent as NULL, so the procedure receives at
            // most the IDs that are actually present.
            if (string.IsNullOrEmpty(pOrgID))
            {
                myCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = pOrgID;
            }
            if (string.IsNullOrEmpty(pPersonID))
            {
                myCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = pPersonID;
            }
            // A details index of 0 is sent as NULL, and the reader below maps a NULL index back to
            // 0, so 0 means no index in both directions.
            if (pDetailsIndex == 0)
            {
                myCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@DetailsIndex", SqlDbType.Int).Value = pDetailsIndex;
            }
            
            try
            {
                myConnection.Open();
                SqlDataReader rdr = myCommand.ExecuteReader();
                
                DynamicField dynamicField;

                while (rdr.Read())
                {
                    dynamicField = new DynamicField();
                    if (!rdr.IsDBNull(0)) dynamicField.ID = rdr.GetInt32(0);
                    if (!rdr.IsDBNull(1)) dynamicField.FieldType = rdr.GetString(1);
                    if (!rdr.IsDBNull(2)) dynamicField.FieldName = rdr.GetString(2);
                    if (!rdr.IsDBNull(3)) dynamicField.FieldLabel = rdr.GetString(3);
                    if (!rdr.IsDBNull(4)) dynamicField.FieldMinValue = rdr.GetString(4);
                    if (!rdr.IsDBNull(5)) dynamicField.FieldMaxvalue = rdr.GetString(5);
                    if (!rdr.IsDBNull(6)) dynamicField.FieldDisplayWidth = rdr.GetInt32(6);
                    if (!rdr.IsDBNull(7)) dynamicField.FieldDisplayHeight = rdr.GetInt32(7);
                    if (!rdr.IsDBNull(8)) dynamicField.FieldParmCodeListID = rdr.GetInt32(8);
                    if (!rdr.IsDBNull(9)) dynamicField.FieldDisplayControlType = rdr.GetString(9);
                    if (!rdr.IsDBNull(10)) dynamicField.FieldEditMask = rdr.GetString(10);
                    if (!rdr.IsDBNull(11)) dynamicField.FieldMaskType = rdr.GetString(11);
                    if (!rdr.IsDBNull(12)) dynamicField.FieldMaxLength = rdr.GetInt32(12);
                    if (!rdr.IsDBNull(13)) dynamicField.FieldValue = rdr.GetString(13);
                    if (!rdr.IsDBNull(14)) dynamicField.FieldValueID = rdr.GetInt32(14);
                    if (!rdr.IsDBNull(15)) dynamicField.FieldMandatoryMessage = rdr.GetString(15);
                    if (!rdr.IsDBNull(16)) dynamicField.FieldKeyField = rdr.GetBoolean(16);
                    if (!rdr.IsDBNull(17)) dynamicField.FieldURLString = rdr.GetString(17);
                    // A NULL index is set to 0 explicitly, matching the outgoing rule for
                    // @DetailsIndex.
                    if (!rdr.IsDBNull(18)) dynamicField.DetailsIndex = rdr.GetInt32(18); else dynamicField.DetailsIndex = 0;
                    if (!rdr.IsDBNull(19)) dynamicField.FieldCalculation = rdr.GetString(19);
                    if (!rdr.IsDBNull(20)) dynamicField.FieldMandatoryCaseTypes = rdr.GetString(20);
                    if (!rdr.IsDBNull(21)) dynamicField.HiddenField = rdr.GetBoolean(21);
                    if (!rdr.IsDBNull(22)) dynamicField.FieldReadOnly = rdr.GetBoolean(22);
                    
                    myNewdynamicFields.Add(dynamicField);
                }
                rdr.Close();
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
            return myNewdynamicFields;
        }
    }
}
