namespace versaChatLibrary
{
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data.Common;
    using System.Data;

    /// <summary>
    /// The operators who take chats (tbl_VersaChatAvailableUsers) and how many rooms each holds.
    /// </summary>
    public class ChatAvailableUsers
    {
        private string _strSqlConnectionString;

        public ChatAvailableUsers(string SqlConnectionString)
        {
            _strSqlConnectionString = SqlConnectionString;
        }

        /// <summary>
        /// Adds Change (+1 on entering a room, -1 on leaving) to the operator's CurrentChatCount.
        /// </summary>
        public void UpdateUserChatCount(int HDUserID, int Change)
        {
            string strSQL = "UPDATE tbl_VersaChatAvailableUsers SET CurrentChatCount = ISNULL(CurrentChatCount, 0) + @Change WHERE HDUserID = @HDUserID";

            SqlDatabase objDatabase = new SqlDatabase(_strSqlConnectionString);
            DbCommand objSQLCommand = objDatabase.GetSqlStringCommand(strSQL);
            objDatabase.AddInParameter(objSQLCommand, "Change", SqlDbType.Int, Change);
            objDatabase.AddInParameter(objSQLCommand, "HDUserID", SqlDbType.Int, HDUserID);
            objDatabase.ExecuteNonQuery(objSQLCommand);
            objSQLCommand.Dispose();
        }
    }
}
