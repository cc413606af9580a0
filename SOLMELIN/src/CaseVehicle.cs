/*
 * Holds one vehicle's details for a case and copies them to and from SQL Server through stored
 * procedures. Each call opens and closes its own connection from the passed connection string.
 * Read blanks the fields, fills them from rows matched on case, person and the current
 * Registration, and returns the row count. Update writes the vehicle, then adds, updates or
 * removes the keeper and driver links through their own procedures, depending on whether
 * RegKeeperID and DriverID are null. Registration is the vehicle key in every call, so it must be
 * set before Read, Update or any keeper or driver method.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class CaseVehicle
    {
        /// <summary>
        /// Every method here sends this as a VarChar(10) parameter, and Read does not clear it, so
        /// the caller sets it to choose the vehicle. Read then overwrites it from column 2 when
        /// that column is not null.
        /// </summary>
        public string Registration { get; set; }          
        public string Make { get; set; }
        public string Model { get; set; }
        public string Colour { get; set; }
        public int Year { get; set; }
        /// <summary>
        /// DateTime.MinValue means no date. Read sets it when the column is null, and Update then
        /// sends a database null; TaxExpireDate works the same way.
        /// </summary>
        public DateTime MOTExpireDate { get; set; }
        public DateTime TaxExpireDate { get; set; }
        public float Value { get; set; }
        public string Damage { get; set; }
        public string Notes { get; set; }
        public int NoOfOccupants { get; set; }
        /// <summary>
        /// The flag fields are single characters. Read leaves '\0' when the column is null, and
        /// each flag goes back to the database as a Char(1) parameter.
        /// </summary>
        public char TotalLoss { get; set; }
        public string RepairStatus { get; set; }
        public float RepairCost { get; set; }
        public char ClientClaimingDamage { get; set; }
        public char ClaimThruClientInsurer { get; set; }
        public char ClaimThruClientAltCompany { get; set; }
        public char AltVehEntitled { get; set; }
        public char DefInsurerInspectRepair { get; set; }
        public string VehicleLocation { get; set; }
        public string VehicleLocationContactDetails { get; set; }
        public int EngineSize { get; set; }
        public char OwnInsurerProvidedVehicle { get; set; }
        /// <summary>
        /// Update treats null and empty differently. Null deletes the keeper link. Empty, which
        /// Read leaves when the column is null, makes AddUpdateKeeper skip the database, so the
        /// stored link stays. DriverID follows the same rule.
        /// </summary>
        public string RegKeeperID { get; set; }
        public string DriverID { get; set; }

        public void Update( string pConn, string pUserID, int pCaseID, string pPersonID )
        {
            SqlConnection cnn = new SqlConnection( pConn );
            SqlCommand cmd = cnn.CreateCommand();


            cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
            cmd.Parameters.Add( "@PersonID", SqlDbType.VarChar, 10 ).Value = pPersonID;
            cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;
            cmd.Parameters.Add( "@Make", SqlDbType.VarChar, 50 ).Value = Make;
            cmd.Parameters.Add( "@Model", SqlDbType.VarChar, 50 ).Value = Model;
            cmd.Parameters.Add( "@Colour", SqlDbType.VarChar, 50 ).Value = Colour;
            cmd.Parameters.Add( "@Year", SqlDbType.Int ).Value = Year;
            // .Date drops the time of day, so a value with a time part is stored at midnight.
            if ( MOTExpireDate == DateTime.MinValue )
                cmd.Parameters.Add( "@MOTExpireDate", SqlDbType.DateTime ).Value = DBNull.Value;
            else
                cmd.Parameters.Add( "@MOTExpireDate", SqlDbType.DateTime ).Value = MOTExpireDate.Date;
            if ( TaxExpireDate == DateTime.MinValue )
                cmd.Parameters.Add( "@TaxExpireDate", SqlDbType.DateTime ).Value = DBNull.Value;
            else
                cmd.Parameters.Add( "@TaxExpireDate", SqlDbType.DateTime ).Value = TaxExpireDate.Date;
            cmd.Parameters.Add( "@Value", SqlDbType.Float ).Value = Value;
            // Size -1 makes the parameter nvarchar(max).
            cmd.Parameters.Add( "@Damage", SqlDbType.NVarChar, -1 ).Value = Damage;
            cmd.Parameters.Add( "@Notes", SqlDbType.NVarChar, -1 ).Value = Notes;
            cmd.Parameters.Add( "@UserID", SqlDbType.NVarChar, 50 ).Value = pUserID;
            cmd.Parameters.Add( "@NoOfOccupants", SqlDbType.Int ).Value = NoOfOccupants;
            cmd.Parameters.Add( "@TotalLoss", SqlDbType.Char, 1 ).Value = TotalLoss;
            cmd.Parameters.Add( "@RepairStatus", SqlDbType.VarChar, 50 ).Value = RepairStatus;
            cmd.Parameters.Add( "@RepairCost", SqlDbType.Float ).Value = RepairCost;
            cmd.Parameters.Add( "@ClientClaimingDamage", SqlDbType.Char, 1 ).Value = ClientClaimingDamage;
            cmd.Parameters.Add( "@ClaimThruClientInsurer", SqlDbType.Char, 1 ).Value = ClaimThruClientInsurer;
            cmd.Parameters.Add( "@ClaimThruClientAltCompany", SqlDbType.Char, 1 ).Value = ClaimThruClientAltCompany;
            cmd.Parameters.Add( "@AltVehEntitled", SqlDbType.Char, 1 ).Value = AltVehEntitled;
            cmd.Parameters.Add( "@DefInsurerInspectRepair", SqlDbType.Char, 1 ).Value = DefInsurerInspectRepair;
            cmd.Parameters.Add( "@VehicleLocation", SqlDbType.NVarChar, -1 ).Value = VehicleLocation;
            cmd.Parameters.Add( "@VehicleLocationContactDetails", SqlDbType.NVarChar, -1 ).Value = VehicleLocationContactDetails;
            cmd.Parameters.Add( "@OwnInsurerProvidedVehicle", SqlDbType.Char, 1 ).Value = OwnInsurerProvidedVehicle;

            cmd.CommandText = "uspUpdateCaseVehicle";
            cmd.CommandType = CommandType.StoredProcedure;


            // A failure is rethrown unchanged. The finally block always releases this connection
            // and command before the keeper and driver steps, which open their own connections.
            try
            {
                cnn.Open();
                cmd.ExecuteNonQuery();     
            }
            catch
            {
                throw;
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                cnn = null;

                cmd.Dispose();
                cmd = null;

                // These calls sit in finally, so they also run after the vehicle update has
                // thrown, and an exception from one of them replaces the first. Example:
                // RegKeeperID null calls DeleteKeeper, "" does nothing in AddUpdateKeeper, and any
                // other value runs uspUpdateCaseVehicleKeeper.
                if ( RegKeeperID != null )
                {
                    AddUpdateKeeper( pConn, pCaseID );
                }
                else
                {
                    DeleteKeeper( pConn, pCaseID );
                }


                if ( DriverID != null )
                {
                    AddUpdateDriver( pConn, pCaseID );
                }
                else
                {
                    DeleteDriver( pConn, pCaseID );
                }
            }
        }

        /// <summary>
        /// A return of 0 means nothing matched, and the fields keep the blank values set first.
        /// With several rows, each non-null column overwrites the previous row's value.
        /// </summary>
        public int Read( string pConn, int pCaseID, string pPersonID )
        {
            // Blanking every field first stops values from an earlier Read surviving a null
            // column. Registration is kept because it is the lookup key. NoOfOccupants is only
            // reset inside the row loop, so it keeps its old value when no row comes back.
            Make = "";
            Model = "";
            Colour = "";
            Year = 0;
            MOTExpireDate = DateTime.MinValue;
            TaxExpireDate = DateTime.MinValue;
            Value = 0;
            Damage = "";
            Notes = "";
            RegKeeperID="";
            DriverID="";
            TotalLoss='\0';
            RepairStatus="";
            RepairCost=0;
            ClientClaimingDamage='\0';
            ClaimThruClientInsurer='\0';
            ClaimThruClientAltCompany='\0';
            AltVehEntitled='\0';
            DefInsurerInspectRepair='\0';
            VehicleLocation="";
            VehicleLocationContactDetails="";
            EngineSize=0;
            OwnInsurerProvidedVehicle='\0';


            int lc = 0;

            SqlConnection cnn = new SqlConnection( pConn );
            SqlCommand cmd = cnn.CreateCommand();

            cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
            cmd.Parameters.Add( "@PersonID", SqlDbType.VarChar, 10 ).Value = pPersonID;
            cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;

            cmd.CommandText = "uspRetrieveCaseVehicle";
            cmd.CommandType = CommandType.StoredProcedure;
            
            try
            {
                cnn.Open();

                SqlDataReader reader = cmd.ExecuteReader();

                while ( reader.Read() )
                {
                    ++lc;

                    // Columns are read by position. Columns 0, 1, 12 and 13 are skipped, and no
                    // column feeds EngineSize, so it stays 0 after Read.
                    if (! reader.IsDBNull(2 )) Registration = reader.GetString( 2 );
                    if (! reader.IsDBNull(3 )) Make = reader.GetString( 3 );
                    if (! reader.IsDBNull(4 )) Model = reader.GetString( 4 );
                    if (! reader.IsDBNull(5 )) Colour = reader.GetString( 5 );
                    if (! reader.IsDBNull(6 )) Year = reader.GetInt32( 6 );
                    if (! reader.IsDBNull(7 )) MOTExpireDate = reader.GetDateTime( 7 );
                    if (! reader.IsDBNull(8 )) TaxExpireDate = reader.GetDateTime( 8 );
                    if (! reader.IsDBNull(9 )) Value = reader.GetFloat(9);
                    if (! reader.IsDBNull(10)) Damage = reader.GetString( 10 );
                    if (! reader.IsDBNull(11)) Notes = reader.GetString( 11 );
                    if (! reader.IsDBNull(14)) RepairCost = reader.GetFloat( 14 );
                    if (! reader.IsDBNull(15)) RegKeeperID = reader.GetString( 15 );

                    // Unlike the other columns, a null here resets the field to 0 instead of
                    // keeping the earlier value.
                    if (! reader.IsDBNull(16)) NoOfOccupants = reader.GetInt32( 16 );
                    else NoOfOccupants = 0;
                    if (! reader.IsDBNull(17)) DriverID = reader.GetString( 17 );


                    // Convert.ToChar takes the string's only character and throws FormatException
                    // unless the string is exactly one character long.
                    if (! reader.IsDBNull(18)) TotalLoss = Convert.ToChar( reader.GetString( 18 ) );
                    if (! reader.IsDBNull(19)) RepairStatus = reader.GetString( 19 );
                    if (! reader.IsDBNull(20)) ClientClaimingDamage = Convert.ToChar( reader.GetString( 20 ) );
                    if (! reader.IsDBNull(21)) ClaimThruClientInsurer = Convert.ToChar( reader.GetString( 21 ) );
                    if (! reader.IsDBNull(22)) ClaimThruClientAltCompany = Convert.ToChar( reader.GetString( 22 ) );
                    if (! reader.IsDBNull(23)) AltVehEntitled = Convert.ToChar( reader.GetString( 23 ) );
                    if (! reader.IsDBNull(24)) DefInsurerInspectRepair = Convert.ToChar( reader.GetString( 24 ) );
                    if (! reader.IsDBNull(25)) VehicleLocation = reader.GetString( 25 );
                    if (! reader.IsDBNull(26)) VehicleLocationContactDetails = reader.GetString( 26 );
                    if (! reader.IsDBNull(27)) OwnInsurerProvidedVehicle = Convert.ToChar( reader.GetString( 27 ) );
                }
                
            }
            catch
            {
                throw;
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                cnn = null;

                cmd.Dispose();
                cmd = null;
            }

            return lc;
        }
    
        /// <summary>
        /// Links RegKeeperID as keeper of this case's vehicle, keyed by case and Registration. It
        /// makes no database call when RegKeeperID is null or empty.
        /// </summary>
        public void AddUpdateKeeper(string pConn, int pCaseID)
        {
            if ( RegKeeperID == null | String.IsNullOrEmpty( RegKeeperID ) )
            {

            }
            else
            {
                SqlConnection cnn = new SqlConnection( pConn );
                SqlCommand cmd = cnn.CreateCommand();

                cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
                cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;
                cmd.Parameters.Add( "@RegKeeperID", SqlDbType.VarChar, 10 ).Value = RegKeeperID;

                cmd.CommandText = "uspUpdateCaseVehicleKeeper";
                cmd.CommandType = CommandType.StoredProcedure;

                try
                {
                    cnn.Open();

                    int RowsAffected = 0;

                    RowsAffected = cmd.ExecuteNonQuery();
                }
                catch
                {
                    throw;
                }
                finally
                {
                    cnn.Close();
                    cnn.Dispose();
                    cnn = null;

                    cmd.Dispose();
                    cmd = null;
                }
            }
        }
        
        /// <summary>
        /// Removes the keeper link for this case and Registration. Update calls it only when
        /// RegKeeperID is null.
        /// </summary>
        public void DeleteKeeper( string pConn, int pCaseID )
        {
            SqlConnection cnn = new SqlConnection( pConn );
            SqlCommand cmd = cnn.CreateCommand();

            cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
            cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;

            cmd.CommandText = "uspDeleteCaseVehicleKeeper";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                cnn.Open();

                int RowsAffected = 0;

                RowsAffected = cmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                cnn = null;

                cmd.Dispose();
                cmd = null;
            }
        }
    
        /// <summary>
        /// Works like AddUpdateKeeper for the driver: a null or empty DriverID sends nothing.
        /// </summary>
        public void AddUpdateDriver( string pConn, int pCaseID )
        {
            if ( DriverID == null || String.IsNullOrEmpty( DriverID ) )
            {

            }
            else
            {
                SqlConnection cnn = new SqlConnection( pConn );
                SqlCommand cmd = cnn.CreateCommand();

                cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
                cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;
                cmd.Parameters.Add( "@DriverID", SqlDbType.VarChar, 10 ).Value = DriverID;

                cmd.CommandText = "uspUpdateCaseDriver";
                cmd.CommandType = CommandType.StoredProcedure;

                try
                {
                    cnn.Open();

                    int RowsAffected = 0;

                    RowsAffected = cmd.ExecuteNonQuery();
                }
                catch
                {
                    throw;
                }
                finally
                {
                    cnn.Close();
                    cnn.Dispose();
                    cnn = null;

                    cmd.Dispose();
                    cmd = null;
                }
            }
        }


        /// <summary>
        /// Removes the driver link for this case and Registration. Update calls it only when
        /// DriverID is null.
        /// </summary>
        public void DeleteDriver( string pConn, int pCaseID )
        {
            SqlConnection cnn = new SqlConnection( pConn );
            SqlCommand cmd = cnn.CreateCommand();

            cmd.Parameters.Add( "@CaseID", SqlDbType.Int ).Value = pCaseID;
            cmd.Parameters.Add( "@Registration", SqlDbType.VarChar, 10 ).Value = Registration;

            cmd.CommandText = "uspDeleteCaseDriver";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                cnn.Open();

                int RowsAffected = 0;

                RowsAffected = cmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                cnn = null;

                cmd.Dispose();
                cmd = null;
            }
        }
    }
}
