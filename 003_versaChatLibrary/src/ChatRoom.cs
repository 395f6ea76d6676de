namespace versaChatLibrary
{
    using Microsoft.VisualBasic.CompilerServices;
    using Microsoft.VisualBasic;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data.Common;
    using System.Data;
    using System.Data.SqlClient;

    /// <summary>
    /// A chat session (tbl_VersaChatSession). Each query opens its own SqlDatabase from
    /// SqlConnectionString, so that property must be set before any database method is called.
    /// </summary>
    public class ChatRoom
    {
        private string _strSqlConnectionString;
        private System.Guid _guidSessionID;
        private string _strSessionCode;
        private string _strCreatedBy;
        private bool _blnIsPrivate;
        private System.DateTime _datDateCreated;

        public ChatRoom()
        {
            _strSqlConnectionString = string.Empty;
            _guidSessionID = default(System.Guid);
            _strSessionCode = string.Empty;
            _strCreatedBy = string.Empty;
            _blnIsPrivate = false;
            _datDateCreated = default(System.DateTime);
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

        public string SessionCode
        {
            get { return _strSessionCode; }
            set { _strSessionCode = value; }
        }

        public string CreatedBy
        {
            get { return _strCreatedBy; }
            set { _strCreatedBy = value; }
        }

        public bool IsPrivate
        {
            get { return _blnIsPrivate; }
            set { _blnIsPrivate = value; }
        }

        /// <summary>
        /// Opens a new session created by CreatedBy: a new SessionID and a short SessionCode that a
        /// customer can quote and an operator joins by. The session needs attention until a
        /// system user joins it.
        /// </summary>
        public void InitiateChatSession()
        {
            string strSQL = string.Empty;

            _guidSessionID = System.Guid.NewGuid();
            _strSessionCode = Strings.UCase(Strings.Left(System.Guid.NewGuid().ToString("N"), 8));
            _datDateCreated = DateAndTime.Now;

            strSQL = "INSERT INTO tbl_VersaChatSession (SessionID, SessionCode, CreatedBy, DateCreated, RequiresAttention, IsPrivate) " +
            " Values (@SessionID, @SessionCode, @CreatedBy, @DateCreated, 1, @IsPrivate)";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            objDatabase.AddInParameter(objSQLCommand, "SessionCode", SqlDbType.NVarChar, _strSessionCode);
            objDatabase.AddInParameter(objSQLCommand, "CreatedBy", SqlDbType.NVarChar, _strCreatedBy ?? string.Empty);
            objDatabase.AddInParameter(objSQLCommand, "DateCreated", SqlDbType.DateTime, _datDateCreated);
            objDatabase.AddInParameter(objSQLCommand, "IsPrivate", SqlDbType.Bit, _blnIsPrivate);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();
        }

        /// <summary>
        /// Looks the session up by SessionID when it is set, otherwise by SessionCode, and fills
        /// the other fields. Returns false when no session matches.
        /// </summary>
        public bool GetChatRoomDetails()
        {
            bool blnSuccess = false;
            string strSQL = string.Empty;

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand;
            if (_guidSessionID != System.Guid.Empty)
            {
                strSQL = "SELECT * FROM tbl_VersaChatSession WHERE SessionID = @SessionID";
                objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
                objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            }
            else
            {
                strSQL = "SELECT * FROM tbl_VersaChatSession WHERE SessionCode = @SessionCode";
                objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
                objDatabase.AddInParameter(objSQLCommand, "SessionCode", SqlDbType.NVarChar, _strSessionCode ?? string.Empty);
            }
            SqlDataReader objResult = (SqlDataReader)objDatabase.ExecuteReader(objSQLCommand);

            if (objResult.Read() == true)
            {
                blnSuccess = true;
                _guidSessionID = (System.Guid)objResult["SessionID"];
                _strSessionCode = Conversions.ToString(objResult["SessionCode"]);
                _strCreatedBy = Conversions.ToString(objResult["CreatedBy"]);
                _blnIsPrivate = !Information.IsDBNull(objResult["IsPrivate"]) && Conversions.ToBoolean(objResult["IsPrivate"]);
                if (!Information.IsDBNull(objResult["DateCreated"]))
                {
                    _datDateCreated = Conversions.ToDate(objResult["DateCreated"]);
                }
            }

            objResult.Close();
            objResult = null;
            objSQLCommand.Dispose();

            return blnSuccess;
        }

        /// <summary>
        /// Records the time the session ended; a terminated session is no longer listed, joined
        /// by a system chat or refreshed.
        /// </summary>
        public void TerminateChatSession()
        {
            string strSQL = string.Empty;

            strSQL = "UPDATE tbl_VersaChatSession SET DateTerminated = @DateTerminated WHERE SessionID = @SessionID";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "DateTerminated", SqlDbType.DateTime, DateAndTime.Now);
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, _guidSessionID);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();
        }
    }
}
