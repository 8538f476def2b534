/**************************
 *DBProxy
 *一个数据库采用一个数据库操作类
**************************/
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Lorvinix.ShareModule;
namespace Lorvinix.DBProxy
{
    /// <summary>
    /// 数据库访问执行类.
    /// </summary>
    public class TAgent<tCommand, tConnection, tDataAdapter, tTransaction,tDataReader>
        : DBAgent
        where tCommand : DbCommand, IDbCommand, new()
        where tConnection : DbConnection, IDbConnection, new()
        where tDataAdapter : DbDataAdapter, IDbDataAdapter, new()
        where tTransaction : DbTransaction, IDbTransaction
        where tDataReader : DbDataReader, IDataReader
    {
        /// <summary>
        /// Records only which database kind this agent serves; the connection string is set
        /// separately, and createConnection throws while it is empty.
        /// </summary>
        public TAgent(SupportDb pDBType)
            : base()
        {
            currrentDBType = pDBType;
        }
        /// <summary>
        /// Chains to the type-only constructor first, so currrentDBType is set before the
        /// connection string is stored.
        /// </summary>
        public TAgent(string pConnectionString,SupportDb pDBType)
            : this(pDBType)
        {
            connectionString = pConnectionString;
        }
        /// <summary>
        /// Creates a new provider-specific connection of type tConnection from the stored string;
        /// it does not open the connection here.
        /// </summary>
        protected override void createConnection()
        {
            // An empty connection string raises NeedConnectionException instead of producing a
            // connection that could never open.
            if (connectionString.Length > 0)
            {
                connection = new tConnection();
                connection.ConnectionString = connectionString;
            }
            else
            {
                throw new NeedConnectionException("DBProxy.OdbcAgent需要数据库连接字符串生成数据库连接");
            }
        }

        /// <summary>
        ///  执行Add加入的SQL语句
        /// </summary>
        public override string executeSqlString(bool pClearSqlString = false, bool disableTran = false)
        {
            // The upgradeable read lock is held across the whole batch, so the list cannot change
            // between the empty check and the loop, and the later clear can upgrade to a write
            // lock without releasing it.
            mSqlListRWLock.EnterUpgradeableReadLock();
            try
            {
                //没有编辑就返回方法
                if (mySqlList.Count == 0)
                {
                    // An empty list is reported through the returned string, which is also stored
                    // in info; success returns String.Empty, so callers can treat any non-empty
                    // result as a problem.
                    info = "执行语句不能为空";
                    return info;
                }
                connectionBegin();
                var dbCommand = new tCommand();
                dbCommand.Connection = connection as tConnection;
                if (mCommandTimeout > 0)
                    dbCommand.CommandTimeout = mCommandTimeout;
                // lOwnTransaction marks whether this method started the transaction; only then
                // does it commit or roll back, and an outer transaction in _dbTran is left to its
                // owner.
                bool lOwnTransaction = false;
                if (_dbTran != null)
                {
                    dbCommand.Transaction = _dbTran as tTransaction;
                }
                else
                {
                    // With disableTran set and no outer transaction, each statement commits on its
                    // own, so a failure partway leaves the earlier statements applied.
                    if (!disableTran)
                    {
                        dbCommand.Transaction = dbCommand.Connection.BeginTransaction();
                        lOwnTransaction = true;
                    }
                }
                dbCommand.CommandType = CommandType.Text;
                // Holds the statement currently running so that the thrown DBProxyException names
                // the SQL that failed.
                var RawsqlText = string.Empty;
                try
                {
                    //具体执行
                    foreach (var sqlString in mySqlList)
                    {
                        RawsqlText = sqlString;
                        // Every statement reuses the same command, and results marked handleOK add
                        // to affectedRecord, which is not reset here; for example, three
                        // statements affecting 2, 0 and 5 rows add 7.
                        var lresult = executeSqlStringInternel(sqlString, dbCommand);
                        if (lresult.mResult == EMHandleResult.handleOK)
                        {
                            affectedRecord += lresult.mValue;
                        }
                    }
                    //看看是否需要清楚mySqlList的值,即是否用来执行下次操作
                    if (pClearSqlString)
                    {
                        // The list is cleared before the commit, so a commit that throws still
                        // leaves the list empty.
                        mSqlListRWLock.EnterWriteLock();
                        try
                        {
                            mySqlList.Clear();
                        }
                        finally
                        {
                            mSqlListRWLock.ExitWriteLock();
                        }
                    }
                    if (lOwnTransaction && dbCommand.Transaction != null)
                    {
                        dbCommand.Transaction.Commit();
                    }
                    return String.Empty;
                }
                catch (Exception ex)
                {
                    // Only a transaction this method began is rolled back; the error is rethrown
                    // wrapped with the failing SQL text.
                    if (lOwnTransaction && dbCommand.Transaction != null)
                    {
                        dbCommand.Transaction.Rollback();
                    }
                    throw new DBProxyException(ex.Message, ex, RawsqlText);
                }
                finally
                {
                    // connectionEnd(false) runs after the commit or rollback has finished, on both
                    // success and failure.
                    connectionEnd(false);
                }
            }
            finally
            {
                mSqlListRWLock.ExitUpgradeableReadLock();
            }
        }

        /// <summary>
        /// A separate ODBCAgent is used only to build the SQL text, sharing this agent's
        /// conditions, groups and object name; the query then runs on this agent's own connection
        /// and transaction.
        /// </summary>
        public override int getCount()
        {
            var lCount = 0;
            var loAgent = new ODBCAgent();
            loAgent.addSelect("count(*) as countNum");
            loAgent.conditions = this.conditions;
            loAgent.groupList = this.groupList;
            loAgent.objectName = this.objectName;
            var sql = loAgent.createSelect();
            // With GROUP BY, the plain count returns one row per group, so it is wrapped in an
            // outer count; three groups give a result of 3.
            if (loAgent.groupList != null && loAgent.groupList.Count > 0)
            {
                sql = string.Format("select count(*) as count1 from ({0}) as t1", sql);
            }
            connectionBegin();
            var dbc = new tCommand();
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.CommandText = sql;
            dbc.Connection = connection as tConnection;
            dbc.CommandType = System.Data.CommandType.Text;
            // Parameters come from loAgent, which holds the same conditions object as this agent.
            loAgent.bindParameters(dbc);
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            try
            {
                lCount = Convert.ToInt32(dbc.ExecuteScalar());
            }
            finally
            {
                connectionEnd(false);
            }
            return lCount;
        }

        /// <summary>
        /// Emits a SQL Server CONVERT with style 126 from the sortable "s" format
        /// (yyyy-MM-ddTHH:mm:ss), so fractional seconds are dropped.
        /// </summary>
        protected override string getDateTimeFormatForDB(DateTime pDateTime)
        {
            return " CONVERT(datetime,'" + pDateTime.ToString("s") + "',126)";
        }

        /// <summary>
        /// connectionBegin may switch the behavior to CloseConnection, in which case closing the
        /// reader also closes the connection.
        /// </summary>
        public override IDataReader executeReader(string strReader)
        {
            CommandBehavior lcommandBehavior = CommandBehavior.Default;
            connectionBegin(ref lcommandBehavior);
            var dbc = new tCommand();
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.CommandText = strReader;
            bindParameters(dbc);
            dbc.Connection = connection as tConnection;
            dbc.CommandType = System.Data.CommandType.Text;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            try
            {
                var aReader =dbc.ExecuteReader(lcommandBehavior) as tDataReader;
                // The flag records that the reader now owns the connection's closing.
                if(lcommandBehavior==CommandBehavior.CloseConnection)
                {
                    mCloseConnectionByReader = true;
                }
                return aReader;
            }
            finally
            {
                // connectionEnd(false) runs as soon as the reader is returned; the caller still
                // has to close the reader, for example through Dispose(IDataReader).
                connectionEnd(false);
            }
        }

        /// <summary>
        /// Unlike executeSqlString, this starts no transaction of its own and assigns
        /// affectedRecord rather than adding to it; an empty statement throws before any connection
        /// work.
        /// </summary>
        public override void executeNonQuery(string strSql)
        {
            if (strSql.Length == 0)
            {
                throw new DBProxyException("执行语句不能为空.");
            }
            connectionBegin();
            var dbc = new tCommand();
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.CommandText = strSql;
            dbc.Connection = connection as tConnection;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            try
            {
                var lResult = executeSqlStringInternel(strSql, dbc);
                if (lResult.mResult == EMHandleResult.handleOK)
                    affectedRecord = lResult.mValue;
                // info reports the row count from this call only.
                info = "执行成功,影响语句为" + affectedRecord.ToString() + "条";
            }
            catch (Exception ex)
            {
                throw new DBProxyException("executeNonQuery执行出错:" + ex.Message, ex, strSql);
            }
            finally
            {
                connectionEnd(false);
            }
        }

        /// <summary>
        /// Only the first row is read; the method returns null when no reader comes back or it has
        /// no rows, and a missing field name makes GetOrdinal throw.
        /// </summary>
        public override object readValue(string pFieldName)
        {
            var lReader = default(tDataReader);
            try
            {
                lReader = read() as tDataReader;
                if (lReader != null && lReader.HasRows)
                {
                    lReader.Read();
                    return lReader.GetValue(lReader.GetOrdinal(pFieldName));
                }
                return null;
            }
            finally
            {
                // The reader is closed in every case, including when the lookup throws.
                closeReader(lReader);
            }
        }

        /// <summary>
        /// Returns the first column of the first row, or null when the query yields no rows.
        /// </summary>
        protected override object executeSclar(string pSql)
        {
            if (pSql.Length == 0)
            {
                throw new DBProxyException("执行语句不能为空.");
            }
            connectionBegin();
            var dbc = new tCommand();
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.CommandText = pSql;
            bindParameters(dbc);
            dbc.Connection = connection as tConnection;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            try
            {
                return dbc.ExecuteScalar();
            }
            finally
            {
                connectionEnd(false);
            }
        }

        /// <summary>
        /// The result table is named by createFrom(), and affectedRecord receives the number of
        /// rows Fill added.
        /// </summary>
        protected override DataTable executeSelect(string sql)
        {
            connectionBegin();
            var dbc = new tCommand();
            dbc.CommandText = sql;
            bindParameters(dbc);
            dbc.Connection = connection as tConnection;
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            var adapter = new tDataAdapter();
            adapter.SelectCommand = dbc;
            var dt = new DataTable(createFrom());
            try
            {
                affectedRecord = adapter.Fill(dt);
                return dt;
            }
            finally
            {
                adapter.Dispose();
                dbc.Dispose();
                connectionEnd(false);
            }
        }

        /// <summary>
        /// This fills the agent's shared dataSet under the createFrom() table name, so repeated
        /// calls add rows to the same table instead of starting fresh.
        /// </summary>
        protected override DataSet executeSelectDS(string pSql)
        {
            connectionBegin();
            var dbc = new tCommand();
            dbc.CommandText = pSql;
            bindParameters(dbc);
            dbc.Connection = connection as tConnection;
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            try
            {
                var adapter = new tDataAdapter();
                adapter.SelectCommand = dbc;
                affectedRecord = adapter.Fill(dataSet, createFrom());
                return dataSet;
            }
            finally
            {
                connectionEnd(false);
            }
        }

        /// <summary>
        ///执行查询语句,返回DataSet的表中 
        /// </summary>
        /// <param name="pDS">查询表</param> 
        /// <param name="pSql">查询语句</param> 
        protected override void executeSelectToDS(DataSet pDS, string pSql)
        {
            // Fills the caller's DataSet under the createFrom() table name; rows are added to any
            // table already there with that name.
            connectionBegin();
            var dbc = new tCommand();
            dbc.CommandText = pSql;
            bindParameters(dbc);
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.Connection = connection as tConnection;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            var adapter = new tDataAdapter();
            adapter.SelectCommand = dbc;
            try
            {
                affectedRecord = adapter.Fill(pDS, createFrom());
            }
            finally
            {
                adapter.Dispose();
                dbc.Dispose();
                connectionEnd(false);
            }
        }

        /// <summary>
        /// 执行一条查询语句返回一个DataTable
        /// </summary>
        /// <param name="pTable">表名</param>
        /// <param name="pSql">sql语句</param>
        protected override string executeSelectToTable(DataTable pTable, string pSql)
        {
            connectionBegin();
            var dbc = new tCommand();
            dbc.CommandText = pSql;
            bindParameters(dbc);
            if (mCommandTimeout > 0)
                dbc.CommandTimeout = mCommandTimeout;
            dbc.Connection = connection as tConnection;
            if (_dbTran != null)
            {
                dbc.Transaction = _dbTran as tTransaction;
            }
            var adapter = new tDataAdapter();
            adapter.SelectCommand = dbc;
            // A table that is passed in has its rows cleared but keeps its columns, so Fill
            // replaces the rows rather than adding to them.
            if (pTable == null)
                pTable = new DataTable(createFrom());
            else
                pTable.Clear();
            try
            {
                affectedRecord = adapter.Fill(pTable);
                return String.Empty;
            }
            finally
            {
                adapter.Dispose();
                dbc.Dispose();
                connectionEnd(false);
            }
        }

        /// <summary>
        /// The reader is closed before the agent itself is disposed, so a reader opened with
        /// CloseConnection is finished before the agent's own cleanup runs.
        /// </summary>
        public override void Dispose(IDataReader reader)
        {
            closeReader(reader);

            Dispose();
        }
    }
}
