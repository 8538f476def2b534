using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Lorvinix.ShareModule;
using Lorvinix.DBProxy.Common;

namespace Lorvinix.DBProxy
{
    /// <summary>
    /// Builds SQL from the object name, select list, conditions, parameters, grouping and order
    /// set on it, and runs it through the provider members that TAgent gives. The values
    /// of a statement it builds are named @p0, @p1 ... in the text and go in as command
    /// parameters; addSqlString writes them into the text instead, so a kept batch carries them.
    /// </summary>
    public abstract class DBAgent : IDisposable
    {
        #region state
        public string connectionString = string.Empty;
        public SupportDb currrentDBType = SupportDb.sqlServer;
        public string info = string.Empty;
        /// <summary>rows touched by the last statement; executeSqlString adds its batch's rows to it</summary>
        public int affectedRecord;
        public int mCommandTimeout;
        /// <summary>identity value of the last insert run with pReturnIdentity</summary>
        public object myIdentityResult;
        public DataSet dataSet = new DataSet();
        protected List<string> mySqlList = new List<string>();
        protected ReaderWriterLockSlim mSqlListRWLock = new ReaderWriterLockSlim();
        protected IDbTransaction _dbTran;
        /// <summary>set while a reader opened with CloseConnection owns the connection</summary>
        protected bool mCloseConnectionByReader;
        private IDbConnection _connection;
        private bool mOwnConnection;
        private bool mOpenedHere;

        public IDbConnection connection
        {
            get { return _connection; }
            set { _connection = value; mOwnConnection = false; mOpenedHere = false; }
        }
        public IDbTransaction dbTran { get { return _dbTran; } set { _dbTran = value; } }

        public string objectName = string.Empty;
        /// <summary>second (parent) table in join-parent mode</summary>
        public string mySecondObjectName = string.Empty;
        public bool mJoinParent;
        private string mJoinTarget;
        public int mTopAmount;
        public List<DBCondition> conditions = new List<DBCondition>();
        public List<string> groupList = new List<string>();
        /// <summary>values to write by insert/update, keyed by name</summary>
        public Dictionary<string, DBParameter> parameters = new Dictionary<string, DBParameter>();
        private List<string> mSelectList = new List<string>();
        private List<string> mKeyFieldList = new List<string>();
        private List<Tuple<int, string>> mOrderList = new List<Tuple<int, string>>();
        /// <summary>values of the statement built last, by their @name in its text</summary>
        private Dictionary<string, object> mCmdParams = new Dictionary<string, object>();
        private DataRow mCurrentRow;
        #endregion

        #region provider members (TAgent)
        protected abstract void createConnection();
        public abstract string executeSqlString(bool pClearSqlString = false, bool disableTran = false);
        public abstract int getCount();
        protected abstract string getDateTimeFormatForDB(DateTime pDateTime);
        public abstract IDataReader executeReader(string strReader);
        public abstract void executeNonQuery(string strSql);
        public abstract object readValue(string pFieldName);
        protected abstract object executeSclar(string pSql);
        protected abstract DataTable executeSelect(string sql);
        protected abstract DataSet executeSelectDS(string pSql);
        protected abstract void executeSelectToDS(DataSet pDS, string pSql);
        protected abstract string executeSelectToTable(DataTable pTable, string pSql);
        public abstract void Dispose(IDataReader reader);
        #endregion

        #region connection
        protected void connectionBegin()
        {
            var lBehavior = CommandBehavior.Default;
            connectionBegin(ref lBehavior);
        }

        /// <summary>
        /// Opens the connection when closed. A connection opened here outside a transaction is
        /// handed to a reader with CloseConnection. A connection still owned by a reader is left
        /// to it and a new one is made.
        /// </summary>
        protected void connectionBegin(ref CommandBehavior pBehavior)
        {
            if (mCloseConnectionByReader)
            {
                connection = null;
                mCloseConnectionByReader = false;
            }
            if (connection == null)
            {
                createConnection();
                mOwnConnection = true;
            }
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
                mOpenedHere = true;
            }
            if (mOpenedHere && _dbTran == null)
                pBehavior = CommandBehavior.CloseConnection;
        }

        /// <summary>Closes a connection opened here, unless a transaction or a reader holds it.</summary>
        protected void connectionEnd(bool pForceClose)
        {
            if (connection == null || mCloseConnectionByReader) return;
            if (pForceClose || (mOpenedHere && _dbTran == null))
            {
                connection.Close();
                mOpenedHere = false;
            }
        }

        protected void closeReader(IDataReader pReader)
        {
            if (pReader != null && !pReader.IsClosed) pReader.Close();
            mCloseConnectionByReader = false;
        }

        public void Dispose()
        {
            if (mOwnConnection && _connection != null)
            {
                _connection.Dispose();
                connection = null;
            }
            mCloseConnectionByReader = false;
        }

        public void beginTransaction()
        {
            connectionBegin();
            _dbTran = connection.BeginTransaction();
        }

        public void commitTransaction(bool pCloseConnection)
        {
            if (_dbTran == null) return;
            _dbTran.Commit();
            _dbTran = null;
            connectionEnd(pCloseConnection);
        }

        public void rollbackTransaction(bool pCloseConnection)
        {
            if (_dbTran == null) return;
            _dbTran.Rollback();
            _dbTran = null;
            connectionEnd(pCloseConnection);
        }
        #endregion

        #region setting up a statement
        /// <summary>pJoinTarget: parent-table column the key fields join to; empty = same names</summary>
        public void setJoin(bool pJoinParent, string pSecondObjectName, string pJoinTarget)
        {
            mJoinParent = pJoinParent;
            mySecondObjectName = pSecondObjectName;
            mJoinTarget = pJoinTarget;
        }

        public void addSelect(string pField)
        {
            mSelectList.Add(pField);
        }

        /// <summary>a key column; in join mode it is qualified, both tables holding it</summary>
        public void addKeySelect(string pField)
        {
            addSelect(mJoinParent ? objectName + "." + pField : pField);
        }

        /// <summary>a key field that links the two tables in join-parent mode</summary>
        public void addKeyField(string pField)
        {
            if (!mKeyFieldList.Contains(pField)) mKeyFieldList.Add(pField);
        }

        public void addOrder(string pField, bool pASC = true, int pIndex = 0)
        {
            mOrderList.Add(Tuple.Create(pIndex, pField + (pASC ? " ASC" : " DESC")));
        }

        public void addCondition2(string pField, CompareType pCompare, object pValue, string pInfo = "")
        {
            addConditionB2(pField, pCompare, pValue, LogicType.And, pInfo);
        }

        public void addConditionB2(string pField, CompareType pCompare, object pValue, LogicType pLogic, string pInfo = "")
        {
            conditions.Add(new DBCondition { mField = pField, mCompare = pCompare, mValue = pValue });
        }

        /// <summary>pDBExpression is SQL (a function or column), written into the text as is</summary>
        public void addDBCondition2(string pField, CompareType pCompare, string pDBExpression, string pInfo = "")
        {
            conditions.Add(new DBCondition { mField = pField, mCompare = pCompare, mValue = pDBExpression, mKind = 1 });
        }

        public void addBetweenCondition3(string pField, object pLow, object pHigh, LogicType pLogic, bool pNotBetween)
        {
            conditions.Add(new DBCondition { mField = pField, mCompare = pNotBetween ? CompareType.NotBetween : CompareType.Between, mValue = pLow, mValue2 = pHigh, mKind = 2 });
        }

        /// <summary>pField modulo pDivisor equals pRemainder</summary>
        public void addModCondition(string pField, object pDivisor, object pRemainder, LogicType pLogic, string pInfo = "")
        {
            conditions.Add(new DBCondition { mField = pField, mValue = pDivisor, mValue2 = pRemainder, mKind = 3 });
        }

        public void addParameterNumber(string pName, object pValue, string pInfo = "")
        {
            setParameter(pName, pValue, ParameterType.normal);
        }

        /// <summary>pNotNull: the field takes no null, so a null value is refused</summary>
        public void addParameterObject(string pName, object pValue, bool pNotNull, string pInfo = "")
        {
            if (pNotNull && (pValue == null || pValue is DBNull))
                throw new DBProxyException(pName + "不能为空");
            setParameter(pName, pValue, ParameterType.normal);
        }

        /// <summary>ParameterType.DBFunction: pValue is an SQL expression written as is</summary>
        public void addValueParamterWithInternal(string pFieldName, object pValue, Type pValueType, DBArmor.DBFieldAttribute pFieldAttribute, ParameterType pParameterType)
        {
            setParameter(pFieldName, pValue, pParameterType);
        }

        private void setParameter(string pName, object pValue, ParameterType pType)
        {
            parameters[pName] = new DBParameter { mField = pName, mValue = pValue, mType = pType };
        }

        public void clearSelect()
        {
            mSelectList.Clear();
            mOrderList.Clear();
        }

        /// <summary>a new list, since another agent may share the old one (getCount)</summary>
        public void clearCondition()
        {
            conditions = new List<DBCondition>();
        }

        public void clearParameter()
        {
            parameters.Clear();
        }

        /// <summary>parameters and conditions</summary>
        public void clearElement()
        {
            clearParameter();
            clearCondition();
        }

        /// <summary>everything of the statement but the object name and the join</summary>
        public void clearAll()
        {
            clearSelect();
            clearElement();
            groupList = new List<string>();
            mTopAmount = 0;
        }
        #endregion

        #region building SQL
        private string addValue(object pValue)
        {
            var lName = "@p" + mCmdParams.Count.ToString(CultureInfo.InvariantCulture);
            mCmdParams[lName] = pValue ?? DBNull.Value;
            return lName;
        }

        private string writeValue(DBParameter pParameter)
        {
            return pParameter.mType == ParameterType.DBFunction ? Convert.ToString(pParameter.mValue) : addValue(pParameter.mValue);
        }

        private static string compareText(CompareType pCompare)
        {
            switch (pCompare)
            {
                case CompareType.NotEqual: return " <> ";
                case CompareType.Big: return " > ";
                case CompareType.mLowerThan: return " < ";
                default: return " = ";
            }
        }

        /// <summary>
        /// The WHERE clause. For the second table a key field is named by the join target; over the
        /// joined tables it is qualified with objectName, both tables holding it.
        /// </summary>
        private string createWhere(bool pSecond, bool pJoined = false)
        {
            if (conditions == null || conditions.Count == 0) return string.Empty;
            var lWhere = new StringBuilder();
            foreach (var c in conditions)
            {
                if (lWhere.Length > 0) lWhere.Append(" AND ");
                var lField = c.mField;
                if (pSecond && !string.IsNullOrEmpty(mJoinTarget) && mKeyFieldList.Contains(lField)) lField = mJoinTarget;
                if (pJoined && mKeyFieldList.Contains(lField)) lField = objectName + "." + lField;
                lWhere.Append(lField);
                switch (c.mKind)
                {
                    case 1:
                        lWhere.Append(compareText(c.mCompare)).Append(c.mValue);
                        break;
                    case 2:
                        lWhere.Append(c.mCompare == CompareType.NotBetween ? " NOT BETWEEN " : " BETWEEN ").Append(addValue(c.mValue)).Append(" AND ").Append(addValue(c.mValue2));
                        break;
                    case 3:
                        lWhere.Append(" % ").Append(addValue(c.mValue)).Append(" = ").Append(addValue(c.mValue2));
                        break;
                    default:
                        if (c.mValue == null || c.mValue is DBNull)
                            lWhere.Append(c.mCompare == CompareType.NotEqual ? " IS NOT NULL" : " IS NULL");
                        else
                            lWhere.Append(compareText(c.mCompare)).Append(addValue(c.mValue));
                        break;
                }
            }
            return " WHERE " + lWhere;
        }

        /// <summary>the object read from: the table, or in join mode both tables joined by the key fields</summary>
        protected string createFrom()
        {
            if (!mJoinParent || string.IsNullOrEmpty(mySecondObjectName) || mKeyFieldList.Count == 0) return objectName;
            var lOn = mKeyFieldList.Select(k => objectName + "." + k + " = " + mySecondObjectName + "." + (string.IsNullOrEmpty(mJoinTarget) ? k : mJoinTarget));
            return objectName + " INNER JOIN " + mySecondObjectName + " ON " + string.Join(" AND ", lOn);
        }

        public string createSelect()
        {
            return createSelect(mTopAmount);
        }

        private string createSelect(int pTop)
        {
            mCmdParams.Clear();
            var lSql = new StringBuilder("SELECT ");
            if (pTop > 0) lSql.Append("TOP ").Append(pTop).Append(' ');
            lSql.Append(mSelectList.Count > 0 ? string.Join(", ", mSelectList) : "*");
            var lFrom = createFrom();
            lSql.Append(" FROM ").Append(lFrom).Append(createWhere(false, lFrom != objectName));
            if (groupList != null && groupList.Count > 0) lSql.Append(" GROUP BY ").Append(string.Join(", ", groupList));
            if (mOrderList.Count > 0) lSql.Append(" ORDER BY ").Append(string.Join(", ", mOrderList.OrderBy(o => o.Item1).Select(o => o.Item2)));
            return lSql.ToString();
        }

        public string createInsert(string pObjectName)
        {
            objectName = pObjectName;
            return createInsert(false);
        }

        /// <summary>pSecond: into the second (parent) table</summary>
        public string createInsert(bool pSecond)
        {
            mCmdParams.Clear();
            var lTable = pSecond ? mySecondObjectName : objectName;
            if (parameters.Count == 0) return "INSERT INTO " + lTable + " DEFAULT VALUES";
            var lFields = string.Join(", ", parameters.Values.Select(p => p.mField));
            var lValues = string.Join(", ", parameters.Values.Select(writeValue).ToList());
            return "INSERT INTO " + lTable + " (" + lFields + ") VALUES (" + lValues + ")";
        }

        /// <summary>Fail when there is no field to set</summary>
        public HandleResult<string> createUpdate(bool pSecond)
        {
            if (parameters.Count == 0) return new HandleResult<string>(EMHandleResult.handleFail, "没有需要更新的字段");
            mCmdParams.Clear();
            var lSets = string.Join(", ", parameters.Values.Select(p => p.mField + " = " + writeValue(p)).ToList());
            var lSql = "UPDATE " + (pSecond ? mySecondObjectName : objectName) + " SET " + lSets + createWhere(pSecond);
            return new HandleResult<string>(EMHandleResult.handleOK, lSql);
        }

        public string createDelete()
        {
            mCmdParams.Clear();
            return "DELETE FROM " + objectName + createWhere(false);
        }

        public string createDelete(string pObjectName)
        {
            objectName = pObjectName;
            return createDelete();
        }

        public string createDeleteSecondTable()
        {
            mCmdParams.Clear();
            return "DELETE FROM " + mySecondObjectName + createWhere(true);
        }

        /// <summary>
        /// Gives the command the values of the statement built last, for each @name its text
        /// holds. ODBC takes them by position, so there each name becomes a ?.
        /// </summary>
        internal void bindParameters(IDbCommand pCommand)
        {
            pCommand.Parameters.Clear();
            if (mCmdParams.Count == 0) return;
            bool lPositional = pCommand is System.Data.Odbc.OdbcCommand;
            pCommand.CommandText = Regex.Replace(pCommand.CommandText, @"@\w+", m =>
            {
                object lValue;
                if (!mCmdParams.TryGetValue(m.Value, out lValue)) return m.Value;
                if (lPositional || !pCommand.Parameters.Contains(m.Value))
                {
                    var lParameter = pCommand.CreateParameter();
                    lParameter.ParameterName = lPositional ? "?" : m.Value;
                    lParameter.Value = lValue;
                    pCommand.Parameters.Add(lParameter);
                }
                return lPositional ? "?" : m.Value;
            });
        }

        /// <summary>a value as SQL text: numbers in the invariant culture, dates by getDateTimeFormatForDB</summary>
        private string literal(object pValue)
        {
            if (pValue == null || pValue is DBNull) return "NULL";
            if (pValue is DateTime) return getDateTimeFormatForDB((DateTime)pValue);
            if (pValue is bool) return (bool)pValue ? "1" : "0";
            if (pValue is Enum) return Convert.ToInt64(pValue).ToString(CultureInfo.InvariantCulture);
            if (pValue is byte[]) return "0x" + BitConverter.ToString((byte[])pValue).Replace("-", "");
            if (!(pValue is string) && pValue is IConvertible && pValue is IFormattable) return ((IFormattable)pValue).ToString(null, CultureInfo.InvariantCulture);
            return "N'" + pValue.ToString().Replace("'", "''") + "'";
        }
        #endregion

        #region running
        protected HandleResult<int> executeSqlStringInternel(string pSql, IDbCommand pCommand)
        {
            pCommand.CommandText = pSql;
            bindParameters(pCommand);
            return new HandleResult<int>(EMHandleResult.handleOK, pCommand.ExecuteNonQuery());
        }

        /// <summary>
        /// Queues a statement for executeSqlString, with the values of the statement built last
        /// written into its text, so it can be kept and run later. pNotBeginNew appends it to the
        /// last queued entry, so both run as one command.
        /// </summary>
        public void addSqlString(string pSql, bool pNotBeginNew = false)
        {
            var lSql = Regex.Replace(pSql, @"@\w+", m => mCmdParams.ContainsKey(m.Value) ? literal(mCmdParams[m.Value]) : m.Value);
            mSqlListRWLock.EnterWriteLock();
            try
            {
                if (pNotBeginNew && mySqlList.Count > 0)
                    mySqlList[mySqlList.Count - 1] += ";\r\n" + lSql;
                else
                    mySqlList.Add(lSql);
            }
            finally
            {
                mSqlListRWLock.ExitWriteLock();
            }
        }

        /// <summary>the queued statements as one text</summary>
        public string getSqlString()
        {
            mSqlListRWLock.EnterReadLock();
            try
            {
                return string.Join(";\r\n", mySqlList);
            }
            finally
            {
                mSqlListRWLock.ExitReadLock();
            }
        }

        public void executeDbCommand(string pSql)
        {
            executeNonQuery(pSql);
        }

        public void TruncateTable(string pTableName)
        {
            executeNonQuery((currrentDBType == SupportDb.sqlServer ? "TRUNCATE TABLE " : "DELETE FROM ") + pTableName);
        }

        /// <summary>pReturnIdentity keeps the new identity value in myIdentityResult</summary>
        public void insert(bool pReturnIdentity = false)
        {
            runInsert(createInsert(false), pReturnIdentity);
        }

        public void insertSecond(bool pReturnIdentity = false)
        {
            runInsert(createInsert(true), pReturnIdentity);
        }

        private void runInsert(string pSql, bool pReturnIdentity)
        {
            if (!pReturnIdentity)
            {
                executeNonQuery(pSql);
                return;
            }
            myIdentityResult = executeSclar(pSql + "; SELECT SCOPE_IDENTITY()");
            affectedRecord = 1;
        }

        public void update()
        {
            runUpdate(createUpdate(false));
        }

        public void updateSecond()
        {
            runUpdate(createUpdate(true));
        }

        private void runUpdate(HandleResult<string> pSql)
        {
            if (pSql.mResult != EMHandleResult.handleOK)
            {
                info = pSql.mValue;
                affectedRecord = 0;
                return;
            }
            executeNonQuery(pSql.mValue);
        }

        public void delete()
        {
            executeNonQuery(createDelete());
        }

        public void delete(string pObjectName)
        {
            executeNonQuery(createDelete(pObjectName));
        }

        public void deleteSecond()
        {
            executeNonQuery(createDeleteSecondTable());
        }

        public DataTable select(string pObjectName = null)
        {
            if (!string.IsNullOrEmpty(pObjectName)) objectName = pObjectName;
            return executeSelect(createSelect());
        }

        /// <summary>Reads the first row; this[field] then gives its values.</summary>
        public bool selectOne(string pObjectName = null)
        {
            if (!string.IsNullOrEmpty(pObjectName)) objectName = pObjectName;
            var lTable = executeSelect(createSelect(1));
            mCurrentRow = lTable.Rows.Count > 0 ? lTable.Rows[0] : null;
            return mCurrentRow != null;
        }

        public object this[string pFieldName]
        {
            get { return mCurrentRow[pFieldName]; }
        }

        public System.Data.Common.DbDataReader read(string pObjectName = null)
        {
            if (!string.IsNullOrEmpty(pObjectName)) objectName = pObjectName;
            return executeReader(createSelect()) as System.Data.Common.DbDataReader;
        }
        #endregion

        #region paging
        /// <summary>rows per page; 0 means one page of all rows</summary>
        public int pageSize;
        /// <summary>zero-based page to read</summary>
        public int pageNow;
        /// <summary>pages of the rows the current conditions give</summary>
        public int pageCount
        {
            get { return pageSize <= 0 ? 1 : (getCount() + pageSize - 1) / pageSize; }
        }
        /// <summary>rows on page pageNow</summary>
        public int currentPageSize
        {
            get
            {
                var lCount = getCount();
                return pageSize <= 0 ? lCount : Math.Max(0, Math.Min(pageSize, lCount - pageNow * pageSize));
            }
        }
        public bool pageBof { get { return pageNow <= 0; } }
        public bool pageEof { get { return pageNow >= pageCount - 1; } }
        public void flipFirstPage() { pageNow = 0; }
        public void flipPreviousPage() { pageNow = Math.Max(pageNow - 1, 0); }
        public void flipNextPage() { pageNow = Math.Max(Math.Min(pageNow + 1, pageCount - 1), 0); }
        public void flipLastPage() { pageNow = Math.Max(pageCount - 1, 0); }
        #endregion
    }
}
