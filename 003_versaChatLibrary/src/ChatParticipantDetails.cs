/*
 * Keeps one chat participant's row in tbl_VersaChatParticipants, keyed by session GUID and email
 * address, and loads, inserts, closes and counts such rows through Enterprise Library SqlDatabase
 * commands. Callers must set SqlConnectionString and the key properties before calling a data
 * method, because each method builds a new SqlDatabase from that string and reads the instance
 * fields. Joining first asks GetNextSessionCount for the highest SessionCount already stored for
 * the same session and email, then inserts a row numbered one higher. Loading copies the first
 * matching row back into the fields, and leaving stamps DateLeave on rows chosen by its arguments
 * rather than the fields.
 */
namespace versaChatLibrary
{
    using System.Runtime.CompilerServices;
    using Microsoft.VisualBasic.CompilerServices;
    using Microsoft.VisualBasic;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data.Common;
    using System.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using System.Data.SqlClient;

    public class ChatParticipantDetails
    {
        private string _strSqlConnectionString;
        private System.Guid _guidSessionID;
        private System.DateTime _datDateJoined;
        /// <summary>
        /// Stays default(DateTime), which is DateTime.MinValue, until a load finds a non-null
        /// DateLeave, so MinValue means either "not loaded" or "still in the conversation".
        /// </summary>
        private System.DateTime _datDateLeave;
        private string _strFirstName;
        private string _strLastName;
        private string _strEmailAddress;
        private bool _blnIsSystemUser;
        private bool _blnInvisible;
        private string _strClientAddress;

        public ChatParticipantDetails()
        {
            _strSqlConnectionString = string.Empty;
            _guidSessionID = default(System.Guid);
            _datDateJoined = default(System.DateTime);
            _datDateLeave = default(System.DateTime);
            _strFirstName = string.Empty;
            _strLastName = string.Empty;
            _strEmailAddress = string.Empty;
            _blnIsSystemUser = false;
            _blnInvisible = false;
            _strClientAddress = string.Empty;
        }

        public string SqlConnectionString
        {
            get { return _strSqlConnectionString; }
            set { _strSqlConnectionString = value; }
        }

        public System.Guid SessionID
        {
            get { return _guidSessionID; }
            set { _guidSessionID = value; }
        }

        public System.DateTime DateJoined
        {
            get { return _datDateJoined; }
            set { _datDateJoined = value; }
        }

        /// <summary>
        /// Read-only: only GetChatParticipantDetails changes it, and ParticipantLeavesConversation
        /// writes the database without updating this field.
        /// </summary>
        public System.DateTime DateLeave
        {
            get { return _datDateLeave; }
        }

        public string ClientAddress
        {
            get { return _strClientAddress; }
            set { _strClientAddress = value; }
        }

        public string FirstName
        {
            get { return _strFirstName; }
            set { _strFirstName = value; }
        }

        public string LastName
        {
            get { return _strLastName; }
            set { _strLastName = value; }
        }

        public string EmailAddress
        {
            get { return _strEmailAddress; }
            set { _strEmailAddress = value; }
        }

        public bool IsSystemUser
        {
            get { return _blnIsSystemUser; }
            set { _blnIsSystemUser = value; }
        }

        public bool Invisible
        {
            get { return _blnInvisible; }
            set { _blnInvisible = value; }
        }

        /// <summary>
        /// Returns true only when a row matches SessionID and EmailAddress; otherwise it returns
        /// false and leaves every field as it was. The query has no ORDER BY, so when the same
        /// email joined the session more than once, the fields come from whichever matching row the
        /// server returns first.
        /// </summary>
        public bool GetChatParticipantDetails()
        {
            bool blnSuccess = false;
            string strSQL = string.Empty;

            strSQL = "SELECT * FROM tbl_VersaChatParticipants WHERE SessionID = @SessionID AND EmailAddress = @EmailAddress";


            SqlDatabase objVersaWebModuleData = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objVersaWebModuleData.GetSqlStringCommand(strSQL);
            objVersaWebModuleData.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            // A null EmailAddress is sent as an empty string, so it is compared as an empty
            // address rather than left without a value.
            objVersaWebModuleData.AddInParameter(objSQLCommand, "EmailAddress", SqlDbType.NVarChar, _strEmailAddress ?? string.Empty);
            SqlDataReader objResult = (SqlDataReader)objVersaWebModuleData.ExecuteReader(objSQLCommand);

            if (objResult.Read() == true)
            {
                blnSuccess = true;
                // DateJoined, FirstName, LastName and IsSystemUser are converted without a DBNull
                // check, so those columns are expected to hold values in every row.
                _datDateJoined = Conversions.ToDate(objResult["DateJoined"]);
                // The nullable columns fall back to defaults on DBNull so that values from an
                // earlier load on the same instance are not left behind.
                if(!Information.IsDBNull(objResult["DateLeave"]))
                {
                    _datDateLeave = Conversions.ToDate(objResult["DateLeave"]);
                }
                else
                {
                    _datDateLeave = default(System.DateTime);
                }                
                _strFirstName = Conversions.ToString(objResult["FirstName"]);
                _strLastName = Conversions.ToString(objResult["LastName"]);
                _blnIsSystemUser = Conversions.ToBoolean(objResult["IsSystemUser"]);
                if(!Information.IsDBNull(objResult["Invisible"]))
                {
                    _blnInvisible = Conversions.ToBoolean(objResult["Invisible"]);
                }
                else
                {
                    _blnInvisible = false;
                }


                if (!Information.IsDBNull(objResult["ClientAddress"]))
                {
                    _strClientAddress = Conversions.ToString(objResult["ClientAddress"]);
                }
                else
                {
                    _strClientAddress = "";
                }
            }

            objResult.Close();
            objResult = null;
            objSQLCommand.Dispose();

            return blnSuccess;
        }

        /// <summary>
        /// Adds a new participant row rather than reusing an old one. If this email has already
        /// joined this session twice (SessionCount 1 and 2), the new row gets SessionCount 3.
        /// DateLeave is not in the column list, so the new row begins with no leave time from this
        /// code.
        /// </summary>
        public void ParticipantEntersConversation()
        {
            string strSQL = string.Empty;
            int intSessionCount = -1;

            // The count is fetched before the INSERT is built, in its own query and command.
            intSessionCount = GetNextSessionCount();
            strSQL = "INSERT INTO tbl_VersaChatParticipants (SessionID, ClientAddress, EmailAddress, SessionCount, DateJoined, FirstName, LastName, IsSystemUser, Invisible) " + 
            " Values (@SessionID, @ClientAddress, @EmailAddress, @SessionCount, @DateJoined, @FirstName, @LastName, @IsSystemUser, @Invisible)";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand;

            objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            objDatabase.AddInParameter(objSQLCommand, "ClientAddress", SqlDbType.NVarChar, _strClientAddress);
            objDatabase.AddInParameter(objSQLCommand, "EmailAddress", SqlDbType.NVarChar, _strEmailAddress);
            objDatabase.AddInParameter(objSQLCommand, "SessionCount", SqlDbType.Int, intSessionCount);
            // The join time comes from the local clock, formatted to whole seconds, so fractions
            // of a second are dropped before the value reaches the DateTime parameter.
            objDatabase.AddInParameter(objSQLCommand, "DateJoined", SqlDbType.DateTime, Strings.Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"));
            objDatabase.AddInParameter(objSQLCommand, "FirstName", SqlDbType.NVarChar, _strFirstName);
            objDatabase.AddInParameter(objSQLCommand, "LastName", SqlDbType.NVarChar, _strLastName);
            objDatabase.AddInParameter(objSQLCommand, "IsSystemUser", SqlDbType.Bit, _blnIsSystemUser);
            objDatabase.AddInParameter(objSQLCommand, "Invisible", SqlDbType.Bit, _blnInvisible);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();

            
        }

        /// <summary>
        /// Matches on the sessionID and email arguments, not on the instance fields. Every row for
        /// that session and email gets the same DateLeave, including rows from earlier joins that
        /// already had one.
        /// </summary>
        public void ParticipantLeavesConversation(System.Guid sessionID, string email)
        {
            string strSQL = string.Empty;

            strSQL = "UPDATE tbl_VersaChatParticipants SET DateLeave = @DateLeave WHERE SessionID = @SessionID AND EmailAddress = @EmailAddress";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand;

            objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            // Uses the same local clock and whole-second format as the join time, so DateJoined
            // and DateLeave can be compared directly.
            objDatabase.AddInParameter(objSQLCommand, "DateLeave", SqlDbType.DateTime, Strings.Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"));
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, sessionID);
            // A null email is sent as an empty string, the same as in the lookup queries.
            objDatabase.AddInParameter(objSQLCommand, "EmailAddress", SqlDbType.NVarChar, email ?? string.Empty);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();
        }

        /// <summary>
        /// Counts rows for this instance's SessionID that are system users, still present
        /// (DateLeave IS NULL) and in a session with RequiresAttention = 0; the inner join drops
        /// participant rows that have no matching tbl_VersaChatSession row. Returns 0 when nothing
        /// matches.
        /// </summary>
        public int NumberSystemParticipants()
        {
            int intNumParticipants = 0;
            string strSQL = string.Empty;

            strSQL = "SELECT COUNT(tbl_VersaChatParticipants.SessionID) As NumRec FROM tbl_VersaChatParticipants INNER JOIN tbl_VersaChatSession ON tbl_VersaChatSession.SessionID = tbl_VersaChatParticipants.SessionID " +
                " WHERE (tbl_VersaChatParticipants.SessionID = @SessionID) AND (IsSystemUser = 1) AND (RequiresAttention = 0) AND (DateLeave IS NULL)";


            SqlDatabase objVersaWebModuleData = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objVersaWebModuleData.GetSqlStringCommand(strSQL);
            objVersaWebModuleData.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            SqlDataReader objResult = (SqlDataReader)objVersaWebModuleData.ExecuteReader(objSQLCommand);

            // COUNT returns a single row even when no rows match, so the DBNull check only guards
            // the conversion.
            if (objResult.Read() == true)
            {
                if (!Information.IsDBNull(objResult["NumRec"]))
                {
                    intNumParticipants = Conversions.ToInteger(objResult["NumRec"]);
                }
            }

            objResult.Close();
            objResult = null;
            objSQLCommand.Dispose();

            return intNumParticipants;
        }

        /// <summary>
        /// Reads the properties SessionID and EmailAddress, which return the same fields that the
        /// public methods use.
        /// </summary>
        private int GetNextSessionCount()
        {
            int intSessionCount = 0;
            string strSQL = string.Empty;

            // MAX without GROUP BY always returns exactly one row, and that row holds NULL when
            // the session and email have no rows yet.
            strSQL = "SELECT MAX(SessionCount) As SessionCount FROM tbl_VersaChatParticipants WHERE SessionID = @SessionID AND EmailAddress = @EmailAddress";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, SessionID);
            objDatabase.AddInParameter(objSQLCommand, "EmailAddress", SqlDbType.NVarChar, EmailAddress ?? string.Empty);
            DataSet objResult = new DataSet();
            // ExecuteDataSet reads the whole result into memory, which is why the command can be
            // disposed before the rows are examined.
            objResult = objDatabase.ExecuteDataSet(objSQLCommand);
            objSQLCommand.Dispose();

            if (objResult.Tables[0].Rows.Count > 0)
            {
                // A NULL maximum leaves the count at 0, so a first join is numbered 1.
                if (!Information.IsDBNull(objResult.Tables[0].Rows[0]["SessionCount"]))
                {
                    intSessionCount = Conversions.ToInteger(objResult.Tables[0].Rows[0]["SessionCount"]);
                }
            }

            // The checked addition throws OverflowException instead of wrapping to a negative
            // number if the stored maximum is already int.MaxValue.
            intSessionCount = checked(intSessionCount + 1);

            return intSessionCount;

        }
    }
}
