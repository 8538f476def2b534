/*
 * Administers SQL Server databases: it creates empty databases with data and log files, attaches,
 * detaches, drops, backs up, runs scripts inside a database, lists user databases, and counts or
 * kills the sessions using a database. Most operations copy the stored connection string with its
 * catalog switched to master and run statements through a SqlAgent. Names are bracket-escaped and
 * text is quote-doubled before being joined into DDL. Each step raises eProgressAdd through
 * reportProgress, scaled by the total set at construction. createDB chains createEmptyDB, then
 * executeSql, and calls removeDB when the script fails.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using Lorvinix.ShareModule;

using Lorvinix.DBProxy.DBArmor;
using System.Reflection.Emit;

namespace Lorvinix.DBProxy.DBManager
{
    /// <summary>
    /// Holds one reflected property together with its database attribute objects. mFieldName works
    /// out the column name from mFieldAttr and mFieldInfo.
    /// </summary>
    public class FieldEntity
    {
        public DBFieldAttribute mFieldAttr;
        public PropertyInfo mFieldInfo;
        public DBKeyAttribute mDBKey;
        public DBIndexAttribute mDBIndex;
        public DBUniqueAttribute mUnique;

        /// <summary>
        /// The explicit database field name from the attribute wins, and the property name is used
        /// when none is set. mFieldAttr must not be null.
        /// </summary>
        public string mFieldName
        {
            get
            {
                if (!String.IsNullOrEmpty(mFieldAttr.mDBFiledName))
                {
                    return mFieldAttr.mDBFiledName;
                }
                return mFieldInfo.Name;
            }
        }
    }


    //  mdf，LDF文件的创建，修改，删除，backup

    /// <summary>
    /// sql server数据库管理类
    /// 创建一个数据库并EXEC SQL脚本
    /// </summary>
    public class SQLDBManager
    {
        /// <summary>
        /// Kept as given. The master-bound methods copy it through SqlConnectionStringBuilder and
        /// change only the copy's catalog, and executeSql points its copy at the target database.
        /// </summary>
        string mConnString;
        /// <summary>
        /// Raised only by reportProgress, with this manager as sender. Each raise carries one
        /// step's scaled size, not a running total, and one operation's steps need not add up to
        /// the total. For example, a successful createEmptyDB reports 10+20+20+1 = 51 at a total of
        /// 100.
        /// </summary>
        public EventHandler<EventArgs> eProgressAdd;
        /// <summary>
        /// With the default total of 100, each step is reported at its own size.
        /// </summary>
        public SQLDBManager(string pConnString)
            : this(pConnString, 100)
        {

        }
        /// <summary>
        /// The constructor always overwrites this default.
        /// </summary>
        private int mProgressAll = 100;
        public SQLDBManager(string pConnString, int pProgressAll)
        {
            // Progress is scaled against this total, and the total is kept at 10 or more so that
            // small steps still round to at least 1.
            this.mProgressAll = Math.Max(10, pProgressAll);
            mConnString = pConnString;
        }

        /// <summary>
        /// A new string is built on every read, so mConnString itself is never changed. The builder
        /// throws if mConnString is not a valid SqlClient connection string.
        /// </summary>
        protected string masterConnectionString
        {
            get
            {
                SqlConnectionStringBuilder lBuilder = new SqlConnectionStringBuilder(mConnString);
                lBuilder.InitialCatalog = "master";
                return lBuilder.ConnectionString;
            }
        }

        /// <summary>
        /// Doubling ] lets a name sit safely inside [ ] brackets. For example, a]b becomes [a]]b].
        /// </summary>
        static string escapeName(string pName)
        {
            return pName == null ? pName : pName.Replace("]", "]]");
        }

        /// <summary>
        /// Doubling ' keeps text inside an N'...' literal. For example, O'Neil becomes O''Neil.
        /// </summary>
        static string escapeText(string pText)
        {
            return pText == null ? pText : pText.Replace("'", "''");
        }

        /// <summary>
        /// The result is the folder of master's data file, including the trailing backslash. It is
        /// empty when master is not found.
        /// </summary>
        public string getDefaultDBPath()
        {
            // Reads master's row from sysdatabases, where filename holds the full path of its
            // primary data file.
            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder(mConnString);
            connBuilder.InitialCatalog = "master";
            using (SqlAgent lAgent = new SqlAgent(connBuilder.ConnectionString))
            {
                lAgent.addCondition2("name", CompareType.Equal, "master");
                lAgent.addSelect("filename");
                if (lAgent.selectOne("sysdatabases"))
                {
                    string path = lAgent["filename"].ToString();
                    // For C:\Data\master.mdf the last backslash is at index 7, so the result is
                    // C:\Data\. With no backslash, LastIndexOf gives -1 and Substring(0, 0)
                    // returns an empty string, which createEmptyDB treats as a failure.
                    int nIndex = path.LastIndexOf("\\");
                    return path.Substring(0, nIndex + 1);
                }
            }
            return "";
        }

        /// <summary>
        /// create empty db file
        /// </summary>
        public HandleResult<string> createEmptyDB(string pDbName, string pDBPath = null)
        {
            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder(mConnString);
            connBuilder.InitialCatalog = "master";
            reportProgress(10);
            // The agent is created outside a using block but is disposed in the finally block, so
            // the early returns below still release it.
            var lAgent = new SqlAgent(connBuilder.ConnectionString);
            try
            {
                lAgent.addCondition2("name", CompareType.Equal, pDbName);
                lAgent.objectName = "sysdatabases";
                // A non-zero count means the name is taken, and the method fails before any DDL
                // runs.
                if (lAgent.getCount() > 0)
                {
                    return new HandleResult<String>(EMHandleResult.handleFail, "The current database already exists");
                }
                reportProgress(20);

                //将条件清空
                lAgent.clearCondition();

                //如果填入了路径，则选择绝对路径创建文件，否则使用系统自带路径创建
                if (string.IsNullOrEmpty(pDBPath))
                {
                    pDBPath = getDefaultDBPath();
                    if (string.IsNullOrEmpty(pDBPath))
                    {
                        return new HandleResult<string>(EMHandleResult.handleFail, "Unable to read from the database installation path");
                    }
                }
                reportProgress(20);
                // The name filter and its bound value from the count query are cleared so they are
                // not carried into the CREATE DATABASE call on the same agent.
                lAgent.clearCondition();
                lAgent.clearParameter();
                // For the name Sales and the path D:\Db\ this builds CREATE DATABASE [Sales] ON
                // PRIMARY (NAME = N'Sales', FILENAME = N'D:\Db\\Sales.MDF') LOG ON (NAME =
                // N'Sales_Log', FILENAME = N'D:\Db\\Sales_Log.LDF').
                string lstrSql = "CREATE DATABASE [" + escapeName(pDbName) + "] ON PRIMARY (NAME = N'" + escapeText(pDbName) + "',";
                // pDBPath already ends in a backslash when it came from getDefaultDBPath, so the
                // path here gets a doubled separator, which Windows accepts.
                lstrSql = lstrSql + " FILENAME = N'" + escapeText(pDBPath + "\\" + pDbName) + ".MDF') ";
                lstrSql = lstrSql + " LOG ON (NAME = N'" + escapeText(pDbName) + "_Log', ";
                lstrSql = lstrSql + " FILENAME = N'" + escapeText(pDBPath + "\\" + pDbName) + "_Log.LDF')";

                // Exceptions from this call are not caught here and pass to the caller. Because
                // createDB has only a finally around this call, they also pass out of createDB.
                lAgent.executeNonQuery(lstrSql);
                reportProgress(1);
                return new HandleResult<string>(EMHandleResult.handleOK);
            }
            finally
            {
                lAgent.Dispose();
            }

        }


        /// <summary>
        /// 恢复数据库
        /// </summary>
        public HandleResult<string> attachDatabase(string dbName, string dbFile, string logFile, bool pRebuildLog = false)
        {
            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder(mConnString);
            connBuilder.InitialCatalog = "master";
            reportProgress(1);
            using (SqlAgent lAgent = new SqlAgent(connBuilder.ConnectionString))
            {
                try
                {
                    StringBuilder buidStr = new StringBuilder();
                    // Only the database name is trimmed; both file paths go into the statement as
                    // given.
                    buidStr.Append(@"CREATE DATABASE [").Append(escapeName(dbName.Trim())).AppendLine("] ON PRIMARY ");
                    buidStr.Append(@"(FILENAME = '").Append(escapeText(dbFile)).AppendLine("') ");
                    // Rebuilding the log means the log file name is ignored and SQL Server creates
                    // a new log.
                    if (pRebuildLog)
                    {
                        buidStr.AppendLine(" FOR ATTACH_REBUILD_LOG; ");
                    }
                    else
                    {
                        buidStr.Append(@" LOG ON (FILENAME = '").Append(escapeText(logFile)).AppendLine("') ");
                        buidStr.AppendLine(" FOR ATTACH; ");
                    }
                    reportProgress(1);
                    // Unlike createEmptyDB, any error here, such as a missing file, is returned as
                    // handleFail with the exception message instead of being thrown.
                    lAgent.executeNonQuery(buidStr.ToString());
                    reportProgress(1);
                    return new HandleResult<string>(EMHandleResult.handleOK);
                }
                catch (Exception ex)
                {
                    return new HandleResult<string>(EMHandleResult.handleFail, ex.Message);
                }
            }
        }

        /// <summary>
        /// detap the database
        /// </summary>
        public HandleResult<string> detachDatabase(string pDatabaseName)
        {
            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder(mConnString);
            connBuilder.InitialCatalog = "master";
            reportProgress(10);
            using (var lAgent = new SqlAgent(connBuilder.ConnectionString))
            {
                try
                {
                    // The second argument 'true' skips updating statistics before the detach.
                    lAgent.executeNonQuery(String.Format(@"EXEC sp_detach_db '{0}','true'", escapeText(pDatabaseName)));
                    // Reports the full total at the end, on top of the earlier step of 10.
                    reportProgress(100);
                    return new HandleResult<string>(EMHandleResult.handleOK);
                }
                catch (Exception ex)
                {
                    return new HandleResult<string>(EMHandleResult.handleFail, ex.Message);
                }
            }
        }


        /// <summary>
        /// The step is a percentage of mProgressAll. For example, with a total of 200, a step of 10
        /// reports 20.
        /// </summary>
        void reportProgress(int pChanged = 1)
        {
            if (eProgressAdd != null)
            {
                // Convert.ToInt32 rounds halves to the even neighbour. With a total of 250, a step
                // of 1 gives 2.5, which reports 2; with a total of 150 it gives 1.5, which reports
                // 2. With a total of 10, a step of 1 gives 0.1, which reports 0.
                eProgressAdd.Invoke(this, new ProgressChangedEventArgs(Convert.ToInt32( pChanged *  mProgressAll/ 100.0)));
            }
        }

        /// <summary>
        /// 返回连接进程ID
        /// </summary>
        public Int32 getMySPID()
        {
            // The returned SPID belongs to this method's own short-lived connection, which closes
            // before the value reaches the caller.
            using (SqlConnection conn = new SqlConnection(masterConnectionString))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    SqlCommand lDbCmd = new SqlCommand()
                    {
                        CommandText = "SELECT @@SPID",
                        Connection = conn
                    };
                    return Convert.ToInt32(lDbCmd.ExecuteScalar());
                }
                finally
                {
                    if (conn.State == ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }
        }


        /// <summary>
        /// Counts sessions whose current database is dbName by joining sysprocesses to sysdatabases
        /// on dbid. The name is bound as a parameter, and a null name becomes DBNull, which matches
        /// no row and gives 0.
        /// </summary>
        public Int32 getDBProcess(string dbName)
        {
            using (SqlConnection conn = new SqlConnection(masterConnectionString ))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    SqlCommand lDbCmd = new SqlCommand();
                    lDbCmd.Connection = conn;
                    lDbCmd.CommandText = "SELECT Count(spid) FROM sysprocesses ,sysdatabases WHERE sysprocesses.dbid=sysdatabases.dbid AND sysdatabases.Name=@dbName";
                    lDbCmd.Parameters.AddWithValue("@dbName", (object)dbName ?? DBNull.Value);
                    return Convert.ToInt32(lDbCmd.ExecuteScalar());
                }
                finally
                {
                    if (conn.State == ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// The session's own SPID is read first so that the kill loop never ends the connection
        /// running these commands.
        /// </summary>
        public void killDBProcess(string dbName)
        {
            // The SPID read, the session list and the KILL commands all run on this one
            // connection, one after another.
            using (SqlConnection conn = new SqlConnection(masterConnectionString))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    SqlCommand lDbCmd = new SqlCommand();
                    lDbCmd.CommandText = "SELECT @@SPID";
                    lDbCmd.Connection = conn;
                    // spid is a smallint in sysprocesses, which is why both sides of the
                    // comparison are read as Int16.
                    Int16 ownerSpid = Convert.ToInt16(lDbCmd.ExecuteScalar());

                    lDbCmd.CommandText = "SELECT spid FROM sysprocesses ,sysdatabases WHERE sysprocesses.dbid=sysdatabases.dbid AND sysdatabases.Name=@dbName";
                    lDbCmd.Parameters.AddWithValue("@dbName", (object)dbName ?? DBNull.Value);
                    // The reader has to be closed before any KILL runs, because the same
                    // connection executes those commands.
                    SqlDataReader dataReader = lDbCmd.ExecuteReader();
                    List<Int16> spidLst = new List<Int16>();
                    while (dataReader.Read())
                    {
                        spidLst.Add(dataReader.GetInt16(0));
                    }
                    dataReader.Close();
                    // The KILL text has no parameters, so the @dbName binding is removed before
                    // the command object is reused.
                    lDbCmd.Parameters.Clear();
                    // With no session, nothing is killed. A single session is another one's,
                    // because this connection sits in master.
                    if (spidLst.Count == 0)
                    {
                        return;
                    }
                    else
                    {
                        for (int i = 0; i < spidLst.Count; i++)
                        {
                            if (spidLst[i] != ownerSpid)
                            {
                                // KILL does not accept a parameter, so the number is formatted
                                // into the text. It comes from an Int16, so only digits are added;
                                // spid 57 becomes KILL 57.
                                lDbCmd.CommandText = String.Format(@"KILL {0}", spidLst[i]);
                                lDbCmd.ExecuteNonQuery();
                            }
                        }
                    }
                }
                finally
                {
                    if (conn.State == ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }

            }
        }

        /// <summary>
        /// 创建数据库各表
        /// </summary>
        public HandleResult<string> createDB(string dbName, string strSql)
        {
            //创建数据库
            reportProgress(1);
            // Progress is reported once before the work and once in the finally block, whatever
            // the outcome.
            try
            {
                // Uses the default data folder, because no path is passed.
                HandleResult<string> lResult = createEmptyDB(dbName);
                if (lResult.mResult == EMHandleResult.handleOK)
                {
                    if (String.IsNullOrEmpty(strSql))
                    {
                        // An empty script returns createEmptyDB's own result and leaves the new
                        // database empty.
                        return lResult;
                    }
                    try
                    {
                        // Runs the script with the new database as the connection's catalog, so
                        // unqualified names in the script are created there.
                        executeSql(dbName, strSql);
                        return new HandleResult<string>(EMHandleResult.handleOK);
                    }
                    catch (Exception ex)
                    {
                        // If the script fails, the just-created database is dropped so that a
                        // retry does not hit "already exists". The drop result is not checked.
                        removeDB(dbName);
                        return new HandleResult<string>(EMHandleResult.handleFail, ex.Message);
                    }
                }
                else
                {
                    return lResult;
                }
            }
            finally
            {
                reportProgress(1);
            }
        }

        /// <summary>
        /// 删除一个空数据库
        /// </summary>
        HandleResult<string> removeDB(string DbName)
        {
            // An absent database returns handleFail instead of throwing, and a failed DROP is
            // likewise returned as handleFail with the exception message.
            using (var lAgent = new SqlAgent(masterConnectionString))
            {
                try
                {
                    reportProgress(1);
                    lAgent.addCondition2("name", CompareType.Equal, DbName);
                    lAgent.objectName = "sysdatabases";
                    if (lAgent.getCount() <= 0)
                    {
                        return new HandleResult<string>(EMHandleResult.handleFail, "The current database is not exist");
                    }
                    lAgent.clearCondition();
                    lAgent.clearParameter();

                    var strSql = @"DROP DATABASE [" + escapeName(DbName) + "]";
                    reportProgress(1);
                    lAgent.addSqlString(strSql);
                    // Passing true clears the agent's statement list after it runs.
                    lAgent.executeSqlString(true);

                    return new HandleResult<string>(EMHandleResult.handleOK);
                }
                catch (Exception ex)
                {
                    return new HandleResult<string>(EMHandleResult.handleFail, ex.Message);
                }
                finally
                {
                    reportProgress(1);
                }
            }
        }
        /// <summary>
        /// 执行EXEC SQL
        /// </summary>
        void executeSql(string DbName, string strSql)
        {
            reportProgress(1);
            // The catalog is set to DbName, so the script runs inside that database. Errors are
            // not caught here: createDB catches them, but updateDatabase passes them to its
            // caller.
            using (var lAgent = new SqlAgent(new SqlConnectionStringBuilder(mConnString) { InitialCatalog = DbName }.ConnectionString))
            {
                try
                {
                    reportProgress(1);
                    lAgent.addSqlString(strSql);
                    lAgent.executeSqlString(true);
                }
                finally
                {

                    reportProgress(1);
                }
            }
        }

        /// <summary>
        /// 取数据库列表中的所有数据库
        /// </summary>
        public ArrayList getDatabaseList()
        {
            // Returns an ArrayList of database names as strings. The list is empty when there are
            // no user databases.
            reportProgress(1);
            using (SqlAgent lAgent = new SqlAgent(masterConnectionString))
            {
                ArrayList lDatabaseList = new ArrayList();
                try
                {
                    reportProgress(1);
                    lAgent.addSelect("name");
                    // Only databases with dbid above 4 are listed, which leaves out the system
                    // databases master, tempdb, model and msdb.
                    lAgent.addConditionB2("dbid", CompareType.Big, 4, LogicType.none, "数据库ID");
                    var lDataReader = lAgent.read("sysdatabases");
                    if (lDataReader.HasRows)
                    {
                        while (lDataReader.Read())
                        {
                            // Column 0 is name, the only column selected above.
                            lDatabaseList.Add(lDataReader.GetString(0));
                        }
                    }
                    return lDatabaseList;
                }
                finally
                {
                    reportProgress(1);
                }
            }
        }

        /// <summary>
        /// update database,by sql replace database file
        /// </summary>
        public void updateDatabase(string dbName, string strSql)
        {
            // Unlike createDB, a failing script throws to the caller and nothing is rolled back at
            // this level.
            executeSql(dbName, strSql);
        }

        /// <summary>
        /// 备份数据库
        /// </summary>
        /// <returns>The back up database.</returns>
        /// <param name="pDbName">数据库名称 </param>
        /// <param name="pBackupFile">备份文件,必须带绝对路径</param>
        public HandleResult<string> backUpDatabase(string pDbName, String pBackupFile)
        {

            SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder(mConnString);
            connBuilder.InitialCatalog = "master";
            reportProgress(10);
            using (var lAgent = new SqlAgent(connBuilder.ConnectionString))
            {
                try
                {
                    // A null or empty file name fails before any SQL is built, and the finally
                    // block still reports the full total.
                    if (pBackupFile == null || pBackupFile.Length == 0)
                    {
                        return new HandleResult<string>(EMHandleResult.handleFail, "Please set the backup directory");
                    }
                    reportProgress(20);
                    // For the database Sales and the file D:\Bak\s.bak this builds BACKUP DATABASE
                    // [Sales] TO DISK= 'D:\Bak\s.bak' WITH FORMAT;
                    var lsql = "BACKUP DATABASE [" + escapeName(pDbName) + "]";
                    lsql = lsql + " TO DISK= '" + escapeText(pBackupFile) + "'";
                    // FORMAT overwrites any existing media set in the file instead of appending a
                    // new backup set.
                    lsql = lsql + " WITH FORMAT;";
                    lAgent.mCommandTimeout = 900; //加长执行超时时间到15分钟。
                    lAgent.executeNonQuery(lsql);
                    return new HandleResult<string>(EMHandleResult.handleOK);
                }
                catch (Exception ex)
                {
                    return new HandleResult<string>(EMHandleResult.handleFail, ex.Message);
                }
                finally
                {
                    // Reports the full total whether the backup succeeded, failed or was rejected.
                    reportProgress(100);
                }
            }
        }

    }
    /// <summary>
    /// Carries a single progress step, already scaled by reportProgress against the manager's
    /// total.
    /// </summary>
    public class ProgressChangedEventArgs : EventArgs
    {
        /// <summary>
        /// The scaled step size; for example, 20 for a step of 10 when the total is 200.
        /// </summary>
        public Int32 mProgressChanged;
        public ProgressChangedEventArgs(Int32 pProgress)
        {
            mProgressChanged = pProgress;
        }
    }
}
