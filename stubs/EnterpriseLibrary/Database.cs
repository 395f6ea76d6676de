// Stand-in for Microsoft.Practices.EnterpriseLibrary.Data (Database, UpdateBehavior) and
// Microsoft.Practices.EnterpriseLibrary.Data.Sql (SqlDatabase), which no package registry serves.
// Only the members the suite calls, doing the work on System.Data.SqlClient. Readers are the real
// SqlDataReader (the callers cast them), opened with CommandBehavior.CloseConnection. Inside an
// ambient System.Transactions transaction the commands of one connection string share one connection.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Transactions;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public enum UpdateBehavior
    {
        Standard,
        Continue,
        Transactional
    }

    public abstract class Database
    {
        private readonly string connectionString;
        private readonly DbProviderFactory factory;
        private static readonly Dictionary<string, DbConnection> transactionConnections = new Dictionary<string, DbConnection>();

        protected Database(string connectionString, DbProviderFactory dbProviderFactory)
        {
            this.connectionString = connectionString;
            this.factory = dbProviderFactory;
        }

        public string ConnectionString
        {
            get { return connectionString; }
        }

        public virtual DbConnection CreateConnection()
        {
            DbConnection connection = factory.CreateConnection();
            connection.ConnectionString = connectionString;
            return connection;
        }

        public virtual DbCommand GetSqlStringCommand(string query)
        {
            return CreateCommand(CommandType.Text, query);
        }

        public virtual DbCommand GetStoredProcCommand(string storedProcedureName)
        {
            return CreateCommand(CommandType.StoredProcedure, storedProcedureName);
        }

        private DbCommand CreateCommand(CommandType commandType, string commandText)
        {
            DbCommand command = factory.CreateCommand();
            command.CommandType = commandType;
            command.CommandText = commandText;
            return command;
        }

        protected virtual string BuildParameterName(string name)
        {
            return name;
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = BuildParameterName(name);
            parameter.DbType = dbType;
            parameter.Direction = ParameterDirection.Input;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, string sourceColumn, DataRowVersion sourceVersion)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = BuildParameterName(name);
            parameter.DbType = dbType;
            parameter.Direction = ParameterDirection.Input;
            parameter.SourceColumn = sourceColumn;
            parameter.SourceVersion = sourceVersion;
            command.Parameters.Add(parameter);
        }

        public virtual object GetParameterValue(DbCommand command, string name)
        {
            return command.Parameters[BuildParameterName(name)].Value;
        }

        // Opens the connection a command runs on: the transaction's shared one, or a new one the
        // caller closes (ownsConnection).
        private DbConnection OpenConnection(out bool ownsConnection)
        {
            Transaction current = Transaction.Current;
            if (current != null)
            {
                string key = current.TransactionInformation.LocalIdentifier + "|" + connectionString;
                lock (transactionConnections)
                {
                    DbConnection shared;
                    if (!transactionConnections.TryGetValue(key, out shared))
                    {
                        shared = CreateConnection();
                        shared.Open();
                        transactionConnections.Add(key, shared);
                        current.TransactionCompleted += (sender, e) =>
                        {
                            lock (transactionConnections) { transactionConnections.Remove(key); }
                            shared.Dispose();
                        };
                    }
                    ownsConnection = false;
                    return shared;
                }
            }
            DbConnection connection = CreateConnection();
            connection.Open();
            ownsConnection = true;
            return connection;
        }

        public virtual IDataReader ExecuteReader(DbCommand command)
        {
            bool ownsConnection;
            command.Connection = OpenConnection(out ownsConnection);
            try
            {
                return command.ExecuteReader(ownsConnection ? CommandBehavior.CloseConnection : CommandBehavior.Default);
            }
            catch
            {
                if (ownsConnection) command.Connection.Close();
                throw;
            }
        }

        public IDataReader ExecuteReader(CommandType commandType, string commandText)
        {
            return ExecuteReader(CreateCommand(commandType, commandText));
        }

        public virtual int ExecuteNonQuery(DbCommand command)
        {
            bool ownsConnection;
            command.Connection = OpenConnection(out ownsConnection);
            try
            {
                return command.ExecuteNonQuery();
            }
            finally
            {
                if (ownsConnection) command.Connection.Close();
            }
        }

        public int ExecuteNonQuery(CommandType commandType, string commandText)
        {
            return ExecuteNonQuery(CreateCommand(commandType, commandText));
        }

        public int ExecuteNonQuery(DbTransaction transaction, CommandType commandType, string commandText)
        {
            DbCommand command = CreateCommand(commandType, commandText);
            command.Connection = transaction.Connection;
            command.Transaction = transaction;
            return command.ExecuteNonQuery();
        }

        public virtual object ExecuteScalar(DbCommand command)
        {
            bool ownsConnection;
            command.Connection = OpenConnection(out ownsConnection);
            try
            {
                return command.ExecuteScalar();
            }
            finally
            {
                if (ownsConnection) command.Connection.Close();
            }
        }

        public virtual void LoadDataSet(DbCommand command, DataSet dataSet, string tableName)
        {
            bool ownsConnection;
            command.Connection = OpenConnection(out ownsConnection);
            try
            {
                DbDataAdapter adapter = factory.CreateDataAdapter();
                adapter.SelectCommand = command;
                adapter.Fill(dataSet, tableName);
            }
            finally
            {
                if (ownsConnection) command.Connection.Close();
            }
        }

        public virtual DataSet ExecuteDataSet(DbCommand command)
        {
            DataSet dataSet = new DataSet();
            dataSet.Locale = System.Globalization.CultureInfo.InvariantCulture;
            LoadDataSet(command, dataSet, "Table");
            return dataSet;
        }

        public DataSet ExecuteDataSet(CommandType commandType, string commandText)
        {
            return ExecuteDataSet(CreateCommand(commandType, commandText));
        }

        public int UpdateDataSet(DataSet dataSet, string tableName, DbCommand insertCommand, DbCommand updateCommand, DbCommand deleteCommand, UpdateBehavior updateBehavior)
        {
            bool ownsConnection;
            DbConnection connection = OpenConnection(out ownsConnection);
            DbTransaction transaction = null;
            try
            {
                if (updateBehavior == UpdateBehavior.Transactional && ownsConnection)
                    transaction = connection.BeginTransaction();
                DbDataAdapter adapter = factory.CreateDataAdapter();
                foreach (DbCommand command in new[] { insertCommand, updateCommand, deleteCommand })
                {
                    if (command == null) continue;
                    command.Connection = connection;
                    command.Transaction = transaction;
                }
                adapter.InsertCommand = insertCommand;
                adapter.UpdateCommand = updateCommand;
                adapter.DeleteCommand = deleteCommand;
                adapter.ContinueUpdateOnError = updateBehavior == UpdateBehavior.Continue;
                int rows = adapter.Update(dataSet.Tables[tableName]);
                if (transaction != null) transaction.Commit();
                return rows;
            }
            catch
            {
                if (transaction != null) transaction.Rollback();
                throw;
            }
            finally
            {
                if (ownsConnection) connection.Close();
            }
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
{
    public class SqlDatabase : Database
    {
        public SqlDatabase(string connectionString)
            : base(connectionString, SqlClientFactory.Instance)
        {
        }

        // Parameter names take the "@" prefix that SQL Server expects, as the callers leave it off.
        protected override string BuildParameterName(string name)
        {
            if (name != null && name.Length > 0 && name[0] != '@')
                return "@" + name;
            return name;
        }

        public void AddInParameter(DbCommand command, string name, SqlDbType sqlDbType, object value)
        {
            SqlParameter parameter = new SqlParameter(BuildParameterName(name), sqlDbType);
            parameter.Direction = ParameterDirection.Input;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        public void AddOutParameter(DbCommand command, string name, SqlDbType sqlDbType, int size)
        {
            SqlParameter parameter = new SqlParameter(BuildParameterName(name), sqlDbType, size);
            parameter.Direction = ParameterDirection.Output;
            parameter.Value = DBNull.Value;
            command.Parameters.Add(parameter);
        }
    }
}
