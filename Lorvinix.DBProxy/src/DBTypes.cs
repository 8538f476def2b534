using System;
using System.Data.Odbc;
using System.Data.SqlClient;

namespace Lorvinix.DBProxy
{
    /// <summary>database dialects an agent can speak to</summary>
    public enum SupportDb
    {
        sqlServer,
        oleDb,
        access
    }

    /// <summary>comparison of a condition; names of one comparison share one value</summary>
    public enum CompareType
    {
        Equal,
        NotEqual,
        Big,
        CT_大于 = Big,
        mLowerThan,
        Between,
        NotBetween
    }

    /// <summary>how a condition joins the ones before it</summary>
    public enum LogicType
    {
        none,
        And,
        LT_等于 = And
    }

    /// <summary>one WHERE condition; mKind: 0 value, 1 SQL expression, 2 between, 3 modulo</summary>
    public class DBCondition
    {
        public string mField;
        public CompareType mCompare;
        public object mValue;
        public object mValue2;
        public int mKind;
    }

    /// <summary>one value to write to a field by insert or update</summary>
    public class DBParameter
    {
        public string mField;
        public object mValue;
        public Common.ParameterType mType;
    }

    public class DBProxyException : Exception
    {
        /// <summary>the SQL text that was running when the error occurred</summary>
        public string mSql;
        public DBProxyException(string pMessage) : base(pMessage) { }
        public DBProxyException(string pMessage, Exception pInner, string pSql) : base(pMessage, pInner) { mSql = pSql; }
    }

    public class NeedConnectionException : DBProxyException
    {
        public NeedConnectionException(string pMessage) : base(pMessage) { }
    }

    public class DBCreateException : DBProxyException
    {
        public DBCreateException(string pMessage) : base(pMessage) { }
    }

    public class SqlAgent : TAgent<SqlCommand, SqlConnection, SqlDataAdapter, SqlTransaction, SqlDataReader>
    {
        public SqlAgent() : base(SupportDb.sqlServer) { }
        public SqlAgent(string pConnectionString) : base(pConnectionString, SupportDb.sqlServer) { }
    }

    public class ODBCAgent : TAgent<OdbcCommand, OdbcConnection, OdbcDataAdapter, OdbcTransaction, OdbcDataReader>
    {
        public ODBCAgent() : base(SupportDb.sqlServer) { }
        public ODBCAgent(SupportDb pDBType) : base(pDBType) { }
    }

    public static class DBAgentFactory
    {
        /// <summary>SQL Server gets the SqlClient agent; Access and OleDb databases go through ODBC.</summary>
        public static DBAgent getDBAgent(SupportDb pDBType)
        {
            if (pDBType == SupportDb.sqlServer) return new SqlAgent();
            return new ODBCAgent(pDBType);
        }
    }
}
