using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// Entity reads for SQL Server, through the armor's agent: the select list comes from the
    /// entity's DBField (or read subset) properties, the conditions from the key, the unique
    /// fields, a named condition or those already on the agent.
    /// </summary>
    public class SqlDBArmorFunction<T> : DBArmorFunction<T> where T : EntityBase, new()
    {
        public SqlDBArmorFunction(DbArmorBase<T> pMgr)
        {
            mMgr = pMgr;
        }

        internal override T getOneByKey(T pCondition, string pSubsetName = "")
        {
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(pCondition);
            return readOne(pSubsetName);
        }

        internal override T getOneByUnique(T pCondition, string pSubsetName = "")
        {
            mMgr.mDBAgent.clearCondition();
            mMgr.addUniqueCondition(pCondition);
            return readOne(pSubsetName);
        }

        public override T getOneByCondition(string pConditionName = "", string pSubsetName = "")
        {
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return readOne(pSubsetName);
        }

        public override List<T> getListByCondition(string pConditionName, string pSubsetName)
        {
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            mMgr.addSelectFromData(pSubsetName);
            return load(mMgr.mDBAgent.read(mMgr.mTableName), 0, int.MaxValue, pSubsetName);
        }

        /// <summary>
        /// Page pageNow (zero-based) of pageSize rows: the agent's select with OFFSET/FETCH, ordered
        /// by the first key column when the entity declares no order. pageSize 0: all rows.
        /// </summary>
        public override List<T> getPageListByOuterCondition(string pSubsetName = "")
        {
            if (mMgr.mDBAgent.pageSize <= 0) return getListByCondition("", pSubsetName);
            mMgr.addSelectFromData(pSubsetName);
            int tSkip = mMgr.mDBAgent.pageNow * mMgr.mDBAgent.pageSize;
            string tSql = mMgr.mDBAgent.createSelect();
            if (tSql.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase) < 0)
            {
                tSql += " ORDER BY " + getOrderField();
            }
            tSql += string.Format(" OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY", tSkip, mMgr.mDBAgent.pageSize);
            List<T> tList = load(mMgr.mDBAgent.executeReader(tSql), 0, int.MaxValue, pSubsetName);
            for (int i = 0; i < tList.Count; i++)
            {
                tList[i].mRowIndex = tSkip + i;
            }
            return tList;
        }

        /// <summary>first row of the select (TOP 1), or null</summary>
        protected T readOne(string pSubsetName)
        {
            mMgr.addSelectFromData(pSubsetName);
            int tTop = mMgr.mDBAgent.mTopAmount;
            mMgr.mDBAgent.mTopAmount = 1;
            try
            {
                List<T> tList = load(mMgr.mDBAgent.read(mMgr.mTableName), 0, 1, pSubsetName);
                return tList.Count > 0 ? tList[0] : null;
            }
            finally
            {
                mMgr.mDBAgent.mTopAmount = tTop;
            }
        }

        /// <summary>skips pSkip rows, loads up to pTake entities, closes the reader</summary>
        protected List<T> load(IDataReader pReader, int pSkip, int pTake, string pSubsetName)
        {
            List<T> tList = new List<T>();
            try
            {
                int tRow = 0;
                while (tList.Count < pTake && pReader.Read())
                {
                    if (tRow >= pSkip)
                    {
                        tList.Add(mMgr.loadFromReader(pReader, tRow, pSubsetName));
                    }
                    tRow++;
                }
            }
            finally
            {
                pReader.Close();
            }
            return tList;
        }

        /// <summary>
        /// column name of the first DBKey property, in join mode qualified with the table (both
        /// tables hold it); "1" (the first selected column) when there is none
        /// </summary>
        protected string getOrderField()
        {
            foreach (PropertyInfo pinfo in typeof(T).GetProperties())
            {
                DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                if (fa != null && pinfo.IsDefined(typeof(DBKeyAttribute), true))
                {
                    string tField = "[" + (string.IsNullOrEmpty(fa.mDBFiledName) ? pinfo.Name : fa.mDBFiledName) + "]";
                    return mMgr.mDBAgent.mJoinParent ? mMgr.mTableName + "." + tField : tField;
                }
            }
            return "1";
        }
    }
}
