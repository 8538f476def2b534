/*
 * Inspects and ends SQL Server sessions through the sysprocesses and sysdatabases system views. A
 * single shared instance is handed out by getOne. Each method takes its own connection string,
 * opens a fresh connection, switches it to master and closes it when done. The counting and
 * killing methods find sessions whose current database has the given name, and the killing method
 * first records its own session id so it can skip itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;

namespace Lorvinix.DBProxy.DBManager
{
    [Obsolete("功能逐步转移到SQLDBManager")]
    public class SqlManager
    {
        private static SqlManager _one;
        /// <summary>
        /// Creates the instance on first read and returns the same one afterwards; the class keeps
        /// no other state.
        /// </summary>
        public static SqlManager getOne { get { if (_one == null) { _one = new SqlManager(); }; return _one; } }

        /// <summary>
        /// 得到现在的Sql线程ID
        /// </summary>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public int getMySPID(string pConnectionString)
        {
            using (SqlConnection conn = new SqlConnection(pConnectionString))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    // @@SPID is the session id of this connection, which ends when the method
                    // closes it.
                    SqlCommand command = new SqlCommand() { CommandText = "SELECT @@SPID", Connection = conn };
                    return Convert.ToInt32(command.ExecuteScalar());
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
        /// 数据库进程
        /// </summary>
        /// <param name="pConnectionString"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        public int getDBProcess(string pConnectionString, string dbName)
        {
            using (SqlConnection conn = new SqlConnection(pConnectionString))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    // Counts sessions whose dbid matches that of the database with the given name;
                    // the join uses the comma style, with its condition in WHERE.
                    SqlCommand command = new SqlCommand()
                    {
                        Connection = conn,
                        CommandText =
                        "SELECT Count(spid) "
                      + "FROM sysprocesses "
                      + ",sysdatabases "
                      + "WHERE sysprocesses.dbid=sysdatabases.dbid "
                      + "AND sysdatabases.Name=@dbName"
                    };
                    // A null name is sent as an empty string rather than as null.
                    command.Parameters.AddWithValue("@dbName", (object)dbName ?? string.Empty);
                    return Convert.ToInt32(command.ExecuteScalar());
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
        /// 杀死数据库进程
        /// </summary>
        /// <param name="pConnectionString"></param>
        /// <param name="dbName"></param>
        public void killDBProcess(string pConnectionString, string dbName)
        {
            using (SqlConnection conn = new SqlConnection(pConnectionString))
            {
                try
                {
                    conn.Open();
                    conn.ChangeDatabase("master");
                    SqlCommand command = new SqlCommand();
                    command.CommandText = "SELECT @@SPID";
                    command.Connection = conn;
                    // Own session id, read first so that the loop below leaves this session alone.
                    Int16 thisProcess = Convert.ToInt16(command.ExecuteScalar());
                    command.CommandText =
                    "SELECT spid "
                    + "FROM sysprocesses "
                    + ",sysdatabases "
                    + "WHERE sysprocesses.dbid=sysdatabases.dbid "
                    + "AND sysdatabases.Name=@dbName";
                    command.Parameters.AddWithValue("@dbName", (object)dbName ?? string.Empty);
                    // Every matching spid is read into a list before any is killed, because KILL
                    // runs on this same connection and the reader must be closed first.
                    var execRead = command.ExecuteReader();
                    List<Int16> closeList = new List<short>();
                    while (execRead.Read())
                    {
                        closeList.Add(execRead.GetInt16(0));
                    }
                    execRead.Close();
                    // Clears @dbName so that the KILL commands, which reuse this command object,
                    // carry no leftover parameter.
                    command.Parameters.Clear();
                    // With no matching session nothing is killed and the method returns at once.
                    // A single one is another session's, as this one sits in master.
                    if (closeList.Count == 0)
                    {
                        return;
                    }
                    // Example: sessions 53 and 57 in the database and this session 60 give KILL
                    // 53, then KILL 57.
                    for (int i = 0; i < closeList.Count; i++)
                    {
                        if (closeList[i] != thisProcess)
                        {
                            command.CommandText = string.Format("KILL {0}", closeList[i]);
                            command.ExecuteNonQuery();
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
    }
}
