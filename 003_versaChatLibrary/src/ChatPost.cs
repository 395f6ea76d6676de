namespace versaChatLibrary
{
    using Microsoft.VisualBasic.CompilerServices;
    using Microsoft.VisualBasic;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data.Common;
    using System.Data;

    /// <summary>
    /// The posts of a chat session (tbl_VersaChatPost), numbered per session by ActionCount.
    /// </summary>
    public class ChatPost
    {
        private string _strSqlConnectionString;

        public ChatPost(string SqlConnectionString)
        {
            _strSqlConnectionString = SqlConnectionString;
        }

        /// <summary>
        /// Stores one post and returns its ActionCount, one more than the session's last. The last
        /// argument is taken as every caller passes it (false); the table holds no column for it.
        /// </summary>
        public int SaveUserPost(System.Guid SessionID, string EmailAddress, string PostedMessage, bool blnFlag)
        {
            int intActionCount = 0;
            string strSQL = string.Empty;

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objDatabase.GetSqlStringCommand("SELECT MAX(ActionCount) As ActionCount FROM tbl_VersaChatPost WHERE SessionID = @SessionID");
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, SessionID);
            DataSet objResult = objDatabase.ExecuteDataSet(objSQLCommand);
            objSQLCommand.Dispose();

            if (objResult.Tables[0].Rows.Count > 0 && !Information.IsDBNull(objResult.Tables[0].Rows[0]["ActionCount"]))
            {
                intActionCount = Conversions.ToInteger(objResult.Tables[0].Rows[0]["ActionCount"]);
            }
            intActionCount = intActionCount + 1;

            strSQL = "INSERT INTO tbl_VersaChatPost (SessionID, EmailAddress, PostedMessage, ActionCount, DatePosted) " +
            " Values (@SessionID, @EmailAddress, @PostedMessage, @ActionCount, @DatePosted)";
            objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "SessionID", SqlDbType.UniqueIdentifier, SessionID);
            objDatabase.AddInParameter(objSQLCommand, "EmailAddress", SqlDbType.NVarChar, EmailAddress ?? string.Empty);
            objDatabase.AddInParameter(objSQLCommand, "PostedMessage", SqlDbType.NVarChar, PostedMessage ?? string.Empty);
            objDatabase.AddInParameter(objSQLCommand, "ActionCount", SqlDbType.Int, intActionCount);
            objDatabase.AddInParameter(objSQLCommand, "DatePosted", SqlDbType.DateTime, DateAndTime.Now);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();

            return intActionCount;
        }
    }
}
