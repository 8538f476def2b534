/*
 * Manages SQL Server logins and database users through a stored administrative connection string,
 * whose builder also supplies the target database name. Each method creates one SqlConnection,
 * runs its statements in a fixed order and closes it. No state is kept between calls beyond the
 * two string properties. Names go into statements as bracketed identifiers, and passwords and
 * string arguments as quoted literals, through the two quoting helpers.
 */
using System;
using System.Data.SqlClient;

namespace Lorvinix.DBProxy.DBManager
{
    public class SQLUserManager
    {
        /// <summary>
        /// Connection used for every administrative statement, so it needs the rights to create,
        /// alter and drop logins and users.
        /// </summary>
        public string mConnectionString
        {
            get;
            set;
        }

        /// <summary>
        /// Database taken from the builder's InitialCatalog; new logins get it as their default
        /// database.
        /// </summary>
        public string mDBName
        {
            get;
            set;
        }

        public SQLUserManager(SqlConnectionStringBuilder pConnectionStringBuilder)
        {
            mConnectionString = pConnectionStringBuilder.ConnectionString;
            mDBName = pConnectionStringBuilder.InitialCatalog;
        }

        /// <summary>
        /// Parses the string with SqlConnectionStringBuilder, so both properties are filled the
        /// same way as in the other constructor.
        /// </summary>
        public SQLUserManager(string pConnectionString) : this(new SqlConnectionStringBuilder(pConnectionString))
        {
        }

        /// <summary>
        /// Wraps a name in brackets and doubles any closing bracket inside it, e.g. a]b becomes
        /// [a]]b]; null is treated as empty.
        /// </summary>
        private static string quoteName(string pName)
        {
            return "[" + (pName ?? string.Empty).Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Doubles single quotes for use inside a quoted literal, e.g. it's becomes it''s; the
        /// caller supplies the enclosing quotes.
        /// </summary>
        private static string quoteString(string pValue)
        {
            return (pValue ?? string.Empty).Replace("'", "''");
        }

        /// <summary>
        /// 添加SQL用户
        /// </summary>
        /// <param name="pUserName"></param>
        /// <param name="pPasssword"></param>
        public void addSQLUser(string pUserName, string pPasssword)
        {
            using (SqlConnection conn = new SqlConnection(mConnectionString))
            {
                try
                {
                    conn.Open();
                    // The login is created first, because the database user in the next statement
                    // is mapped to it and the role step needs that user.
                    SqlCommand command = new SqlCommand() { Connection = conn, CommandText = string.Format("create login {0} with password = '{1}' , default_database={2}", quoteName(pUserName), quoteString(pPasssword), quoteName(mDBName)) };
                    command.ExecuteNonQuery();
                    command.CommandText = string.Format("create user {0} for login {0} with default_schema=dbo", quoteName(pUserName));
                    command.ExecuteNonQuery();
                    // sp_addrolemember takes the member as a string argument, so the name is
                    // quoted as a literal here, not bracketed. The three statements run without a
                    // transaction, so if this one fails the login and user already exist.
                    command.CommandText = string.Format("exec sp_addrolemember 'db_owner', '{0}'", quoteString(pUserName));
                    command.ExecuteNonQuery();
                }
                finally
                {
                    if (conn.State == System.Data.ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// 移除SQL用户
        /// </summary>
        /// <param name="pUserName"></param>
        public void removeSQLUser(string pUserName)
        {
            using (SqlConnection conn = new SqlConnection(mConnectionString))
            {
                try
                {
                    conn.Open();
                    // The database user, in the database of the stored connection, is dropped
                    // before the login it was created for.
                    SqlCommand command = new SqlCommand() { Connection = conn, CommandText = string.Format("drop user {0}", quoteName(pUserName)) };
                    command.ExecuteNonQuery();
                    command.CommandText = string.Format("drop login {0}", quoteName(pUserName));
                    command.ExecuteNonQuery();
                }
                finally
                {
                    if (conn.State == System.Data.ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// 修改密码
        /// </summary>
        /// <param name="pUserName"></param>
        /// <param name="pOldPassword"></param>
        /// <param name="pNewPassword"></param>
        public void modifySQLUserPassword(string pUserName, string pOldPassword, string pNewPassword)
        {

            // A copy of the stored connection string, switched to SQL authentication with the
            // given user name and old password.
            var connString = new SqlConnectionStringBuilder(mConnectionString);
            connString.UserID = pUserName;
            connString.Password = pOldPassword;
            connString.IntegratedSecurity = false;
            using (SqlConnection conn = new SqlConnection(connString.ConnectionString))
            {
                // If the old password is wrong, the first Open throws, and the alter statement
                // never runs.
                try
                {
                    //使用正确的用户名和密码连接一次，确认用户名和密码无误
                    conn.Open();
                    // The connection is closed before its ConnectionString is replaced, because
                    // SqlConnection only allows that change while closed.
                    conn.Close();
                    //使用系统级连接，此连接是可以操作SQL用户的
                    conn.ConnectionString = mConnectionString;
                    conn.Open();
                    // Example: user app1 with new password p'w gives alter login [app1] with
                    // password='p''w'.
                    SqlCommand command = new SqlCommand() { Connection = conn, CommandText = string.Format("alter login {0} with password='{1}'", quoteName(pUserName), quoteString(pNewPassword)) };
                    command.ExecuteNonQuery();
                }
                finally
                {
                    if (conn.State == System.Data.ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Returns the login name that select system_user reports for the stored connection.
        /// </summary>
        public string getSystemUser()
        {
            using (SqlConnection conn = new SqlConnection(mConnectionString))
            {
                try
                {
                    conn.Open();
                    SqlCommand command = new SqlCommand() { Connection = conn, CommandText = string.Format("select system_user") };
                    return command.ExecuteScalar().ToString();
                }
                finally
                {
                    if (conn.State == System.Data.ConnectionState.Open)
                    {
                        conn.Close();
                    }
                }
            }

        }

    }
}
