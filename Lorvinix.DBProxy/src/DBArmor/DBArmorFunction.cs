/*
 * Gives entity types ready-made table operations built on a manager object and its database agent:
 * existence checks, counts, SELECT text, lists, paging, DataTables, insert, update and delete.
 * Each method drives mMgr.mDBAgent in a fixed order. It clears the select list, conditions or
 * parameters it owns, adds key, unique or named conditions through mMgr, runs a count, select or
 * write, and reads the outcome back from the agent. Conditions left on the agent stay in force for
 * methods that do not clear them, so a caller sets outer conditions first. When the agent joins a
 * parent table, writes run one statement per table and success is judged from affectedRecord after
 * the last one.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using Lorvinix.ShareModule;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// T must derive from EntityBase and have a parameterless constructor. Subclasses supply the
    /// abstract fetch methods below and assign mMgr.
    /// </summary>
    public abstract class DBArmorFunction<T> where T : EntityBase, new()
    {
        /// <summary>
        /// Every method reaches the database through mMgr, so it must be assigned before any call.
        /// Its mDBAgent keeps conditions, selected columns, parameters, paging position and the
        /// last affectedRecord between calls, which is how one call's setup feeds the next.
        /// </summary>
        protected DbArmorBase<T> mMgr;

        #region 需要具体对像实现
        #region 可在必要时重写的取数据方法,用泛型编译出的方法性能不同,用反射时这些方法需要用到
        /// <summary>
        /// Fetches one record whose primary key matches pCondition; the parameterless getOneByKey
        /// overload passes mMgr.mCondition here.
        /// </summary>
        internal abstract T getOneByKey(T pCondition, string pSubsetName = "");
        /// <summary>
        /// Fetches one record whose unique columns match pCondition; the parameterless
        /// getOneByUnique overload passes mMgr.mCondition here.
        /// </summary>
        internal abstract T getOneByUnique(T pCondition, string pSubsetName = "");
        #endregion
        #region 实体方法

        /// <summary>
        /// 除主键外,使用自定义的查询条件条件获取记录
        /// </summary>
        public abstract T getOneByCondition(string pConditionName = "", string pSubsetName = "");

        /// <summary>
        /// 获取当前类定义好的查询条件实体对锉
        /// </summary>
        public abstract List<T> getListByCondition(string pConditionName, string pSubsetName);

        /// <summary>
        /// Returns the rows of the agent's current page under the conditions already on the agent;
        /// the page-moving methods below call it after setting the page position.
        /// </summary>
        public abstract List<T> getPageListByOuterCondition(string pSubsetName = "");
        #endregion

        #endregion

        #region 快捷且高度封装方法
        #region 表,视图一般的普通方法
        /// <summary>
        /// 把当前数据表里的所有记录都删除,不能赋予特定的条件
        /// </summary>
        public void TruncateTable()
        {
            // Goes through the overload so that the same view and delete-disabled checks apply to
            // the manager's own table.
            this.TruncateTable(mMgr.mTableName);
        }
        /// <summary>
        /// 把某个特定的数据表里的所有记录都删除,不能赋予特定的条件
        /// </summary>
        /// <param name="pTableName">特定数据表的表名</param>
        public void TruncateTable(string pTableName)
        {
            // The checks read this object's flags even when pTableName names another table, so a
            // view or delete-disabled object cannot truncate any table.
            if (mMgr.mIsDBView || mMgr.mDisableDelete) { throw new DBProxyException("此对像不支持此操作或者删除功能被禁用."); }
            mMgr.mDBAgent.TruncateTable(pTableName);
        }

        internal bool existByKey(T pKey)
        {
            // Conditions are cleared before the key condition is added, so earlier outer
            // conditions do not narrow the count; any count above zero gives true.
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(pKey);
            return mMgr.mDBAgent.getCount() > 0;
        }
        /// <summary>
        /// 利用主键見测当前记录是否存在
        /// </summary>
        /// <returns>true是存在,false是不存在</returns>
        public bool existByKey()
        {
            // The key values come from the entity held in mMgr.mCondition, so its key fields must
            // be filled first.
            return existByKey(mMgr.mCondition);
        }
        /// <summary>
        /// 获取当前数数表中指定的筛选条件返回的记录个数，请先赋值
        /// </summary>
        /// <returns></returns>
        public int getRecordCount()
        {
            // Counts with whatever conditions are on the agent now, neither clearing nor adding
            // any.
            return mMgr.mDBAgent.getCount();
        }

        /// <summary>
        /// 利户唯一键见测当前记录是否存在
        /// </summary>
        /// <param name="pData">实体类,其它情况下,被赋予默认值</param>
        /// <returns></returns>
        public bool existByUnique(T pData)
        {
            // Same pattern as existByKey but matched on the unique columns of pData, replacing any
            // earlier conditions.
            mMgr.mDBAgent.clearCondition();
            mMgr.addUniqueCondition(pData);
            return mMgr.mDBAgent.getCount() > 0;
        }
        /// <summary>
        /// 利户唯一键见测当前记录是数否存在
        /// </summary>
        /// <returns></returns>
        public bool existByUnique()
        {
            return existByUnique(mMgr.mCondition);
        }
        /// <summary>
        /// 除主键外,使用字定义的查询条件检锯指定记录是否存在
        /// </summary>
        /// <returns></returns>
        public bool existByCondition(string pConditionName = "")
        {
            // Unlike the key and unique checks, nothing is cleared here. A named condition is
            // added on top of what the agent already holds, and a null or empty name counts under
            // the existing conditions alone.
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return mMgr.mDBAgent.getCount() > 0;
        }
        /// <summary>
        /// 在修改里,因为唯一列不能重改,所以需要检证需要修改的记录本身以外,还有没有跟修改记录重复的记录
        /// </summary>
        /// <returns></returns>
        public bool existByUniqueExcludeSelf(T pData)
        {
            mMgr.mDBAgent.clearCondition();
            // Matches pData's unique columns while excluding pData's own key. Before an update,
            // true means another record already holds those values.
            mMgr.addUniqueExculdeKeyCondition(pData);
            return mMgr.mDBAgent.getCount() > 0;
        }

        /// <summary>
        /// 在修改里,因为唯一列不能重改,所以需要检证需要修改的记录本身以外,还有没有跟修改记录重复的记录
        /// </summary>
        /// <returns></returns>
        public bool existByUniqueExcludeSelf()
        {
            return this.existByUniqueExcludeSelf(mMgr.mCondition);
        }
        /// <summary>
        /// 获取当前类定义好的唯一列查询条件实体对像
        /// </summary>
        /// <param name="pConditionName"></param>
        /// <returns></returns>
        public string getUniqueSelectSqlByCondition(string pConditionName = "")
        {
            // Only the select list is reset; conditions already on the agent remain and the named
            // one is added to them. The agent builds and returns the SELECT text without running
            // it.
            mMgr.mDBAgent.clearSelect();
            mMgr.addUniqueSelect();
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return mMgr.mDBAgent.createSelect();
        }
        /// <summary>
        /// 获取当前类定义好的合集列查询条件，而不是实体集
        /// </summary>
        /// <param name="pConditionName"></param>
        /// <param name="pSubsetName"></param>
        /// <returns></returns>
        public string getSubsetSelectSqlByCondition(string pConditionName = "", string pSubsetName = "")
        {
            mMgr.mDBAgent.clearSelect();
            // Same as the unique version, but the columns come from addSelectFromData for
            // pSubsetName.
            mMgr.addSelectFromData(pSubsetName);
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return mMgr.mDBAgent.createSelect();
        }
        /// <summary>
        /// 获取当前类定义好的主键查询条件实体对象
        /// </summary>
        /// <param name="pConditionName">查询条件名</param>
        /// <returns></returns>
        public string getKeySelectSqlByCondition(string pConditionName = "")
        {
            mMgr.mDBAgent.clearSelect();
            // Same as the unique version, but only the key columns are selected.
            mMgr.addKeySelect();
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return mMgr.mDBAgent.createSelect();
        }

        /// <summary>
        /// 使用类的默认查询条件做为实体获取对像
        /// </summary>
        public T getOneByUnique(string pSubsetName = "")
        {
            return getOneByUnique(mMgr.mCondition, pSubsetName);
        }

        /// <summary>
        /// 使用类的默认查询条件做为实体获取对像
        /// </summary>
        public T getOneByKey(string pSubsetName = "")
        {
            return getOneByKey(mMgr.mCondition, pSubsetName);
        }

        /// <summary>
        /// These overloads all end in the abstract two-argument getListByCondition, here with an
        /// empty condition name and an empty subset name.
        /// </summary>
        public List<T> getListByOuterCondition()
        {
            return getListByCondition("");
        }
        public List<T> getListByCondition(string pConditionName)
        {
            return getListByCondition(pConditionName, "");
        }

        public virtual DBList<T> getDBListByOuterCondition()
        {
            return getDBListByCondition("");
        }

        public virtual DBList<T> getDBListByCondition(string pConditionName)
        {
            return getDBListByCondition(pConditionName, "");
        }

        /// <summary>
        /// Wraps the list from the abstract getListByCondition in a DBList. The other DBList
        /// methods route here or through getAllList, and subclasses may override them.
        /// </summary>
        public virtual DBList<T> getDBListByCondition(string pConditionName, string pSubsetName)
        {
            return new DBList<T>(getListByCondition(pConditionName, pSubsetName));
        }
        public List<T> getAllList(string pSubsetName = "")
        {
            // The manager's conditions are cleared first, so the empty-name query is not narrowed
            // by earlier filters.
            mMgr.clearCondition();
            return getListByCondition("", pSubsetName);
        }

        public virtual DBList<T> getAllDBList(string pSubsetName = "")
        {
            return new DBList<T>(getAllList(pSubsetName));
        }

        public List<T> getFirstPage(string pSubsetName = "")
        {
            // Each paging method first moves the agent's page position and then fetches that page
            // through getPageListByOuterCondition, so the agent's conditions and page size decide
            // the rows.
            mMgr.mDBAgent.flipFirstPage();
            return getPageListByOuterCondition(pSubsetName);
        }

        public List<T> getNumberPage(int pPageIndex, string pSubsetName = "")
        {
            // pPageIndex is zero-based and valid from 0 to pageCount - 1; out of range it is
            // clamped. With pageCount 5, index 7 returns the last page and -1 the first. With
            // pageCount 0, index 0 fails the range test, is not negative, and so goes to
            // getLastPage.
            if (pPageIndex >= 0 && pPageIndex < mMgr.mDBAgent.pageCount)
            {
                mMgr.mDBAgent.pageNow = pPageIndex;
            }
            else
            {
                if (pPageIndex < 0)
                {
                    return getFirstPage(pSubsetName);
                }
                if (pPageIndex >= mMgr.mDBAgent.pageCount)
                {
                    return getLastPage(pSubsetName);
                }
            }
            return getPageListByOuterCondition(pSubsetName);
        }

        public List<T> getPreviousPage(string pSubsetName = "")
        {
            mMgr.mDBAgent.flipPreviousPage();
            return getPageListByOuterCondition(pSubsetName);
        }
        public List<T> getNextPage(string pSubsetName = "")
        {
            mMgr.mDBAgent.flipNextPage();
            return getPageListByOuterCondition(pSubsetName);
        }
        public List<T> getLastPage(string pSubsetName = "")
        {
            mMgr.mDBAgent.flipLastPage();
            return getPageListByOuterCondition(pSubsetName);
        }
        /// <summary>
        /// These read-only properties report the agent's paging state as left by the flip methods
        /// and getNumberPage; pageIndex is the zero-based pageNow.
        /// </summary>
        public bool pageBof
        {
            get { return mMgr.mDBAgent.pageBof; }
        }
        public bool pageEof
        {
            get { return mMgr.mDBAgent.pageEof; }
        }
        public int currentPageSize
        {
            get { return mMgr.mDBAgent.currentPageSize; }
        }
        public int pageCount
        {
            get { return mMgr.mDBAgent.pageCount; }
        }
        public int pageIndex
        {
            get { return mMgr.mDBAgent.pageNow; }
        }

        /// <summary>
        /// 清除筛选条件,获取数据对象全部记录的DataTable
        /// </summary>
        /// <param name="pSubsetName"></param>
        /// <returns></returns>
        public System.Data.DataTable getTableAll(string pSubsetName = "")
        {
            // Resets the select list to the subset's columns and clears the manager's conditions
            // so that all of mTableName is selected. The returned table is also added to the
            // agent's dataSet.
            mMgr.mDBAgent.clearSelect();
            mMgr.addSelectFromData(pSubsetName);

            mMgr.clearCondition();
            System.Data.DataTable data = mMgr.mDBAgent.select(mMgr.mTableName);
            mMgr.mDBAgent.dataSet.Tables.Add(data);
            return data;
        }

        /// <summary>
        /// 获取基于主键筛选条件的DataTable
        /// </summary>
        /// <param name="pSubsetName"></param>
        /// <returns></returns>
        public System.Data.DataTable getTableByKey(string pSubsetName = "")
        {
            mMgr.mDBAgent.clearSelect();
            mMgr.addSelectFromData(pSubsetName);

            // Only the primary key of mMgr.mCondition filters the select. A null result is
            // returned as is and is not added to the dataSet.
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(mMgr.mCondition);
            DataTable data = mMgr.mDBAgent.select(mMgr.mTableName);
            if (data != null)
            {
                mMgr.mDBAgent.dataSet.Tables.Add(data);
            }
            return data;
        }

        /// <summary>
        /// 直接利用外部设置的筛选条件,获取基于数据对象当前的DataTable。
        /// </summary>
        /// <param name="pSubsetName"></param>
        /// <returns></returns>
        public System.Data.DataTable getTableByOuterCondition(string pSubsetName = "")
        {
            mMgr.mDBAgent.clearSelect();
            mMgr.addSelectFromData(pSubsetName);

            // Conditions are not touched, so the rows are those matching whatever the caller left
            // on the agent.
            System.Data.DataTable data = mMgr.mDBAgent.select(mMgr.mTableName);
            mMgr.mDBAgent.dataSet.Tables.Add(data);
            return data;
        }

        /// <summary>
        /// 依据当前数据对象类自定义的查询条件获取基于数据对象的DataTable
        /// </summary>
        /// <param name="pSubsetName"></param>
        /// <returns></returns>
        public System.Data.DataTable getTableByCondition(string pConditionName = null, string pSubsetName = "")
        {
            // A non-empty name adds its predefined condition to the existing ones before the
            // outer-condition select runs.
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return getTableByOuterCondition(pSubsetName);
        }

        /// <summary>
        /// 如果pConditionName为空，则按当前数据对像的条件获取个数，否则按传入的条件ConditionName查询个数
        /// </summary>
        /// <param name="pConditionName"></param>
        /// <returns></returns>
        public int getCount(string pConditionName = null)
        {
            // Same layering as getTableByCondition: conditions already on the agent stay and the
            // named one is added. A null or empty name counts under the existing ones.
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            return mMgr.mDBAgent.getCount();
        }

        /// <summary>
        /// 自增列结果，只有调用了insert并带返回标识才有效
        /// </summary>
        public object mIdentityResult { get { return mMgr.mDBAgent.myIdentityResult; } }
        #endregion 表,视图一般的普通方法
        #region 数据修改操作
        /// <summary>
        /// 根据主键新加一条记录
        /// </summary>
        /// <param name="pEntity">实体类数据</param>
        /// <param name="pRaiseEvent">是否触发数据改变事件</param>
        /// <param name="pNotCheckKeyExist">是否不检查需要加入的数据是否已存在数据</param>
        /// <returns>返回操作是否成功</returns>
        internal bool insertByKey(T pEntity, bool pRaiseEvent, bool pNotCheckKeyExist, bool pReturnIdentity = false)
        {
            // Views and insert-disabled objects throw rather than return false. The key condition
            // is set even when the existence check is skipped.
            if (mMgr.mIsDBView || mMgr.mDisableInsert) { throw new DBProxyException("Insert is disable"); }
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(pEntity);
            // With pNotCheckKeyExist false, a count above zero for the key stops the insert and
            // sets info; true skips this query.
            if (!pNotCheckKeyExist && mMgr.mDBAgent.getCount() > 0)
            {
                //如果要检查，则判断是否已经存在，如果已经存在，退出
                mMgr.info = "Currently have the data, can not repeat added";
                return false;
            }
            // With a joined parent the record is split into two inserts. Parameters for the parent
            // columns are built and run through insertSecond first, then the subclass columns
            // through insert. Parameters are cleared before each so the two sets do not mix.
            if (mMgr.mDBAgent.mJoinParent)
            {
                mMgr.mDBAgent.clearParameter();
                if (mMgr.createParameterFromDataForParentClass(pEntity, true).mResult == EMHandleResult.handleOK)
                {
                    mMgr.mDBAgent.insertSecond(pReturnIdentity);
                }
                else
                {
                    mMgr.info = "No can be inserted into the data without execution";
                    return false;
                }

                mMgr.mDBAgent.clearParameter();
                if (mMgr.createParameterFromDataForSubClass(pEntity, true).mResult == EMHandleResult.handleOK)
                {
                    mMgr.mDBAgent.insert(pReturnIdentity);
                }
                else
                {
                    mMgr.info = "No can be inserted into the data without execution";
                    return false;
                }
                // The event is raised before affectedRecord is read, so it fires whenever both
                // statements ran. The return value then depends on the count from the last insert.
                if (pRaiseEvent)
                { mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Added, pEntity); }
                if (mMgr.mDBAgent.affectedRecord > 0)
                {
                    return true;
                }
                else
                {
                    mMgr.info = "Unknown error, without adding any records.";
                    return false;
                }
            }
            else
            {
                mMgr.mDBAgent.clearParameter();
                // The second argument true is passed on every insert path here and in
                // createInsertSql, while updateByKey passes false. A result other than handleOK
                // means no statement is run.
                if (mMgr.createParameterFromData(pEntity, true).mResult == EMHandleResult.handleOK)
                {
                    mMgr.mDBAgent.insert(pReturnIdentity);
                    if (pRaiseEvent)
                    { mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Added, pEntity); }
                    if (mMgr.mDBAgent.affectedRecord > 0)
                    {
                        return true;
                    }
                    else
                    {
                        mMgr.info = "Unknown error, without adding any records.";
                        return false;
                    }
                }
                else
                {
                    mMgr.info = "No can be inserted into the data without execution";
                    return false;
                }
            }
        }

        /// <summary>
        /// 根据当前的实体,创建一条Insert语句
        /// </summary>
        public HandleResult<string> createInsertSql(T pEntity)
        {
            // Returns a failed result instead of throwing, and only builds SQL text; nothing is
            // executed.
            if (mMgr.mIsDBView || mMgr.mDisableInsert) { return new HandleResult<string>(EMHandleResult.handleFail, "对像是视图或者对像禁止写入"); }
            StringBuilder sql = new StringBuilder();
            mMgr.mDBAgent.clearCondition();
            // For a joined parent, the parent INSERT built with createInsert(true) comes first and
            // the subclass INSERT second, each on its own line. The first failed parameter result
            // is returned unchanged as the method's result.
            if (mMgr.mDBAgent.mJoinParent)
            {
                mMgr.mDBAgent.clearParameter();
                HandleResult<string> result = mMgr.createParameterFromDataForParentClass(pEntity, true);
                if (result.mResult == EMHandleResult.handleOK)
                {
                    sql.AppendLine(mMgr.mDBAgent.createInsert(true));
                }
                else
                {
                    return result;
                }

                mMgr.mDBAgent.clearParameter();
                result = mMgr.createParameterFromDataForSubClass(pEntity, true);
                if (result.mResult == EMHandleResult.handleOK)
                {
                    sql.AppendLine(mMgr.mDBAgent.createInsert(false));
                }
                else
                {
                    return result;
                }
            }
            else
            {
                mMgr.mDBAgent.clearParameter();
                HandleResult<string> result = mMgr.createParameterFromData(pEntity, true);
                if (result.mResult == EMHandleResult.handleOK)
                {
                    sql.AppendLine(mMgr.mDBAgent.createInsert(false));
                }
                else
                {
                    return result;
                }
            }
            return new HandleResult<string>(EMHandleResult.handleOK, sql.ToString());
        }

        /// <summary>
        /// 根据主键修改记录
        /// </summary>
        /// <param name="pEntity">实体类数据</param>
        /// <param name="pRaiseEvent">是否触发数据改变事件</param>
        /// <returns>true成功,false不成功,查看info</returns>
        internal bool updateByKey(T pEntity, bool pRaiseEvent)
        {
            // Views and update-disabled objects throw. The key condition from pEntity targets the
            // row for every statement that follows.
            if (mMgr.mIsDBView || mMgr.mDisableUpdate) { throw new DBProxyException("Update is disable"); }
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(pEntity);
            if (mMgr.mDBAgent.mJoinParent)
            {
                mMgr.mDBAgent.clearParameter();
                // The child table is updated first, then the parent. Only when neither has a
                // changed column does the method return false without updating.
                bool tChildChanged = mMgr.createParameterFromDataForSubClass(pEntity, false).mResult == EMHandleResult.handleOK;
                if (tChildChanged)
                {
                    mMgr.mDBAgent.update();
                }

                mMgr.mDBAgent.clearParameter();
                if (mMgr.createParameterFromDataForParentClass(pEntity, false).mResult == EMHandleResult.handleOK)
                {
                    mMgr.mDBAgent.updateSecond();
                }
                else if (!tChildChanged)
                {
                    mMgr.info = "无更改内容,不需要执行修改";
                    return false;
                }
                // When only one table changed, affectedRecord reflects the last statement that
                // ran: updateSecond if the parent changed, otherwise update on the child.
                if (pRaiseEvent)
                { mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Modified, pEntity); }
                if (mMgr.mDBAgent.affectedRecord > 0)
                { return true; }
                else
                {
                    mMgr.info = "当前不存在匹配记录,不能修改";
                    return false;
                }
            }
            else
            {
                mMgr.mDBAgent.clearParameter();
                // A result other than handleOK is treated as nothing to change, and false is
                // returned with no update and no event.
                if (mMgr.createParameterFromData(pEntity, false).mResult == EMHandleResult.handleOK)
                {
                    mMgr.mDBAgent.update();
                    if (pRaiseEvent)
                    { mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Modified, pEntity); }
                    if (mMgr.mDBAgent.affectedRecord > 0)
                    { return true; }
                    else
                    {
                        mMgr.info = "当前不存在匹配记录,不能修改";
                        return false;
                    }
                }
                else
                {
                    mMgr.info = "无更改内容,不需要执行修改";
                    return false;
                }
            }
        }

        /// <summary>
        /// 按指定的批量修改设置修改符合筛选条件的记录,返回受影响的记录数
        /// </summary>
        /// <param name="pMultiUpdateName"></param>
        /// <param name="pConditionName"></param>
        /// <returns></returns>
        public virtual int updateMultiValueByCondition(string pMultiUpdateName, string pConditionName = null)
        {
            if (mMgr.mIsDBView || mMgr.mDisableUpdate) { throw new DBProxyException("Update is disable"); }
            // The named condition is added to any already on the agent; a null or empty name
            // leaves only those.
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            mMgr.mDBAgent.clearParameter();
            mMgr.createMultiUpdateParameter(pMultiUpdateName);
            mMgr.mDBAgent.update();
            // The event is raised with a null entity on every call, and the affected count is
            // returned even when it is 0.
            mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Modified, null);
            return mMgr.mDBAgent.affectedRecord;
        }

        /// <summary>
        /// 根据主键删除记录
        /// </summary>
        /// <param name="pEntity">实体类数据</param>
        /// <param name="pRaiseEvent">是否触发数据改变事件</param>
        /// <returns>是否删除成功</returns>
        internal bool deleteByKey(T pEntity, bool pRaiseEvent)
        {
            if (mMgr.mIsDBView || mMgr.mDisableDelete) { throw new DBProxyException("Delete is disable"); }
            mMgr.mDBAgent.clearCondition();
            mMgr.addKeyCondition(pEntity);
            // delete runs before deleteSecond, the reverse of the insertSecond-then-insert order
            // in insertByKey. The result and info then come from the affectedRecord of the last
            // statement.
            mMgr.mDBAgent.delete();
            if (mMgr.mDBAgent.mJoinParent)
            {
                mMgr.mDBAgent.deleteSecond();
            }
            if (pRaiseEvent)
            { mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Deleted, pEntity); }
            if (mMgr.mDBAgent.affectedRecord > 0)
            { return true; }
            else
            {
                mMgr.info = "当前不存在匹配记录,没有删除成功";
                return false;
            }
        }

        /// <summary>
        /// 根据主键删除记录
        /// </summary>
        /// <returns>是否删除成功</returns>
        public bool deleteByKey()
        {
            // Takes the key from mMgr.mCondition and always raises the change event.
            return deleteByKey(mMgr.mCondition, true);
        }

        /// <summary>
        /// 根据唯一列删除记录
        /// </summary>
        /// <returns>是否删除成功</returns>
        public bool deleteByUnique()
        {
            // Unlike deleteByKey, this deletes from mTableName only, with no second statement for
            // a joined parent. It raises the event with a null entity before checking the count.
            if (mMgr.mIsDBView || mMgr.mDisableDelete) { throw new DBProxyException("Delete is disable"); }
            if (mMgr.mDBAgent == null) { throw new NullReferenceException("此处不能传递为空的DBAgent对像"); }
            mMgr.mDBAgent.clearCondition();
            mMgr.addUniqueCondition(mMgr.mCondition);
            mMgr.mDBAgent.delete(mMgr.mTableName);
            mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Deleted, null);
            if (mMgr.mDBAgent.affectedRecord > 0) { return true; }
            else
            {
                mMgr.info = "当前不存在匹配记录,没有删除成功";
                return false;
            }
        }

        /// <summary>
        /// 根据自定条件删除记录
        /// </summary>
        /// <param name="pConditionName">条件名</param>
        /// <returns>是否删除成功</returns>
        public bool deleteByCondition(string pConditionName = null)
        {
            if (mMgr.mIsDBView || mMgr.mDisableDelete) { throw new DBProxyException("Delete is disable"); }
            if (mMgr.mDBAgent == null) { throw new NullReferenceException("此处不能传递为空的DBAgent对像"); }
            // Nothing is cleared: the named condition joins those already on the agent. With a
            // null or empty name the delete uses the existing ones alone.
            if (!string.IsNullOrEmpty(pConditionName))
            {
                mMgr.addDefindCondition(pConditionName);
            }
            mMgr.mDBAgent.delete(mMgr.mTableName);
            mMgr.raiseAutoDataChangedEvent(System.Data.DataRowState.Deleted, null);
            if (mMgr.mDBAgent.affectedRecord > 0) { return true; }
            else
            {
                mMgr.info = "当前不存在匹配记录,没有删除成功";
                return false;
            }
        }

        /// <summary>
        /// 只使用当前数据对象所显示的条件删除记录
        /// </summary>
        /// <returns></returns>
        public bool deleteByOuterCondition()
        {
            // Delegates with a null name, so only conditions already on the agent decide which
            // rows are deleted.
            return deleteByCondition(null);
        }

        /// <summary>
        /// 删除数据表中的所有记录
        /// </summary>
        /// <param name="pTruncate">是否采用Truncate方式删除,该方式快,不可回滚</param>
        /// <returns>返回删除结果消息</returns>
        public HandleResult<string> deleteAll(bool pTruncate = false)
        {
            try
            {
                if (mMgr.mIsDBView || mMgr.mDisableDelete) { throw new DBProxyException("Delete is disable"); }
                if (pTruncate)
                {
                    // The truncate path returns OK without any count of removed rows.
                    mMgr.mDBAgent.TruncateTable(mMgr.mTableName);
                }
                else
                {
                    // Conditions left on the agent by an earlier query are cleared first, so every
                    // row is deleted; a table with no rows gives Fail with info.
                    mMgr.mDBAgent.clearCondition();
                    if (!deleteByCondition(null)) { return new HandleResult<string>(EMHandleResult.handleFail, mMgr.info); }
                }
                return new HandleResult<string>(EMHandleResult.handleOK);
            }
            catch (Exception e)
            {
                // Any exception, including a refused delete, is returned as a handleFail result
                // carrying its message.
                return new HandleResult<string>(EMHandleResult.handleFail, e.Message);
            }
        }
        #endregion //数据修改操作
        #endregion 快捷且高度封装方法
    }
}
