/*
 * Maps an entity type T to a database table or view by reading its attributes through reflection,
 * and turns each entity's row state into SQL statements run by a database agent. Construction runs
 * a strong-name check, then builds a function helper, statistics object, output object and agent
 * for the chosen database type, and reads T's class attribute to set the table name and which
 * writes are allowed. Single-entity submits hand the entity to the function helper according to
 * its row state. List submits build parameters field by field, queue one statement per qualifying
 * row on the agent, run the batch once, and then commit or roll back entity state. Link methods
 * scan assemblies for classes tagged as links to this type and call them inside the same
 * transaction as the main write, and a static event per closed generic type reports changes to
 * listeners.
 */
using System;
using System.Data;
using System.Reflection;
using System.Collections.Generic;
using Lorvinix.ShareModule;
using Lorvinix.DBProxy.Common;
using System.Linq;
using System.Security;

namespace Lorvinix.DBProxy.DBArmor
{
    #region Data Access Armor
    /// <summary>
    /// Data Access Armor
    /// </summary>
    /// <typeparam name="T">entity object class</typeparam>
    public class DbArmorBase<T> : IDisposable, IDBLink where T : EntityBase, new()
    {

        /// <summary>
        /// Lazily created filter entity. addDefindCondition reads its property values as comparison
        /// values and as the lower bound of Between conditions, so callers fill its properties
        /// before asking for a named condition. Dispose disposes it.
        /// </summary>
        private T _Condition;
        /// <summary>
        /// Second filter entity, read only as the upper bound when a named condition uses Between
        /// or NotBetween. It is created on first access, like the primary condition entity.
        /// </summary>
        private T _ConditionFellow;
        /// <summary>
        /// Working entity built by createDefaultData and sent by the parameterless submit, which
        /// then drops it. createMultiUpdateParameter reads its field values, so it must exist
        /// before a multi-update parameter set is built.
        /// </summary>
        private T _DefaultData;
        /// <summary>
        /// Pending batch built by addDefaultToList. The parameterless submit sends it ahead of the
        /// single default entity and then sets it back to null.
        /// </summary>
        protected DBList<T> mDefaultList;
        /// <summary>
        /// once mode data read most interval
        /// </summary>
        private int _IntervalReadMost = 1000;
        /// <summary>
        /// Kept apart from the agent's own copy. The constructor sets both, but the
        /// mConnectionString setter writes only this field, so a later change reaches tableExist,
        /// which builds a fresh agent from it, and not the agent already created.
        /// </summary>
        private string _connectionString;
        /// <summary>
        /// The mTableName setter keeps this value and the agent's objectName in step whenever an
        /// agent exists.
        /// </summary>
        private string _TableName;

        #region Public Property
        /// <summary>
        /// database functions illustrate present way
        /// </summary>
        public DBArmorFunction<T> mFunctions = null;
        /// <summary>
        ///  database access layer object
        /// </summary>
        public DBAgent mDBAgent = null;

        /// <summary>
        /// Statistics access object
        /// </summary>
        public DBArmorStatistics<T> mStatistics = null;


        /// <summary>
        ///  output objects
        /// </summary>
        public DBOutput<T> mOutput = null;
        /// <summary>
        /// debug data changed state to database adversely
        /// </summary>
        public bool mDebugMode = false;
        /// <summary>
        /// disable update function
        /// </summary>
        public bool mDisableUpdate = false;
        /// <summary>
        /// disable insert function
        /// </summary>
        public bool mDisableInsert = false;
        /// <summary>
        /// disable delete function
        /// </summary>
        public bool mDisableDelete = false;
        /// <summary>
        /// store origin data
        /// </summary>
        public bool mUseOriginalValue = false;
        /// <summary>
        /// entity is mapped to a database view
        /// </summary>
        public bool mIsDBView = false;
       
        /// <summary>
        /// use for write in
        /// </summary>
        public int mPageSize
        {
            // Reads the page size from the agent and gives 0 when there is no agent, for example
            // after Dispose has set it to null.
            get
            {
                if (mDBAgent != null) return mDBAgent.pageSize; else return 0;
            }
            // When no agent exists the assigned value is dropped without any error, so setting it
            // before an agent exists has no effect.
            set
            {
                if (mDBAgent != null) mDBAgent.pageSize = value;
            }
        }

        /// <summary>
        /// use for once mode data read most interval
        /// </summary>
        public int mIntervalReadMost { get { return _IntervalReadMost; } set { _IntervalReadMost = value; } }
        /// <summary>
        /// Condition entity object
        /// </summary>
        public T mCondition
        {
            // The first read builds an empty entity through getEmptyData, so a derived override of
            // getEmptyData decides the concrete object. Later reads return that same instance
            // until Dispose.
            get
            {
                if (_Condition == null)
                {
                    _Condition = getEmptyData();
                }
                return _Condition;
            }
        }
        /// <summary>
        /// Condition entity object
        /// </summary>
        public T mConditionFellow
        {
            // Created on first read in the same way as mCondition, and kept as a separate instance
            // so that the two bounds of a range can differ.
            get
            {
                if (_ConditionFellow == null)
                {
                    _ConditionFellow = getEmptyData();
                }
                return _ConditionFellow;
            }
        }
        /// <summary>
        /// default data  object
        /// </summary>
        public T mDefaultData
        {
            // When no default exists, reading creates an empty one and keeps it. Assigning null
            // makes the next read build a new one.
            get
            {
                if (_DefaultData == null)
                {
                    _DefaultData = getEmptyData();
                }
                return _DefaultData;
            }
            set { _DefaultData = value; }
        }

        /// <summary>
        /// created default data.when created use pState assigned state to default data
        /// </summary>
        /// <param name="pState">date state</param>
        /// <param name="pCreaterType">user defined type, passed to getEmptyData</param>
        public void createDefaultData(DataRowState pState, object pCreaterType = null)
        {
            // Replaces any earlier default entity. The state passed in decides what submit does
            // with it: Added inserts, Deleted deletes and Modified updates, while Unchanged or
            // Detached come back as handleFail with zero rows.
            _DefaultData = getEmptyData(pCreaterType);
            _DefaultData.mRowState = pState;
        }
        /// <summary>
        /// created default data.when created use soft will auto assigne state to default data
        /// </summary>
        /// <param name="pCreaterType">user defined type, passed to getEmptyData</param>
        public void createDefaultData(object pCreaterType = null)
        {
            _DefaultData = getEmptyData(pCreaterType);
            // The entity chooses its own row state here instead of getting one from the caller.
            // That state later decides which statement submit sends for it.
            _DefaultData.autoSetChanged();
        }
        /// <summary>
        /// add default data to list.use this method append default data to list
        /// </summary>
        public void addDefaultToList()
        {
            // Nothing happens when no default entity exists. The same instance is appended on each
            // call, so two calls without a new createDefaultData in between put one object in the
            // list twice.
            if (_DefaultData != null)
            {
                if (mDefaultList == null)
                {
                    mDefaultList = new DBList<T>();
                }
                mDefaultList.Add(_DefaultData);
            }
        }
        /// <summary>
        /// submit data to database.the method need call createDefaultData method former.
        /// </summary>
        /// <returns>return HandleInfoResult entity object. mResult is (EMHandleResult)connection yes or no.mValue is affect data row</returns>
        public HandleInfoResult<int> submit()
        {
            // A non-empty pending list takes priority. For example, after addDefaultToList
            // followed by submit, the list is sent and _DefaultData stays set for a later call.
            if (mDefaultList != null)
            {
                if (mDefaultList.Count > 0)
                {
                    var tResult = submit(mDefaultList);
                    // The list is cleared and dropped whether or not the batch succeeded, so a
                    // failed batch has to be rebuilt before it can be sent again.
                    mDefaultList.Clear();
                    mDefaultList = null;
                    return tResult;
                }
            }
            // Reached when there is no pending list, or only an empty one. Without a default
            // entity there is nothing to send, so the call throws instead of reporting a failure.
            if (_DefaultData == null)
            {
                throw new DBArmorException("未创建默认数据，请使用createDefaultData来创建默认数据，正确赋值后，再提交数据");
            }
            var tResult1 = submit(_DefaultData);
            // The default entity is dropped even when the submit failed, so a retry needs
            // createDefaultData and fresh values first.
            _DefaultData = null;
            return tResult1;
        }

        /// <summary>
        /// cleear data SQL Expression
        /// </summary>
        public void clearCondition()
        {
            // Delegates to the agent. After Dispose the agent reference is null, so this call
            // throws a NullReferenceException.
            mDBAgent.clearCondition();
        }
        /// <summary>
        /// database connection string
        /// </summary>
        public string mConnectionString
        {
            get { return _connectionString; }
            set
            {
                _connectionString = value;
            }
        }
        /// <summary>
        /// database table name
        /// </summary>
        public string mTableName
        {
            get { return _TableName; }
            set
            {
                _TableName = value;
                // While the constructor is still building its helpers the agent can be null.
                // parseClassAttribute runs only after the agent exists, so the table name found
                // there always reaches it.
                if (mDBAgent != null)
                {
                    mDBAgent.objectName = _TableName;
                }
            }
        }

        #region Logic Table
        /// <summary>
        /// database type
        /// </summary>
        public SupportDb currentDBType
        {
            // The setter changes only the stored value. The function, statistics and agent objects
            // chosen in the constructor are not rebuilt, though tableExist uses the new value for
            // the agent it creates.
            get { return m_currentDBType; }
            set { m_currentDBType = value; }
        }
        #endregion
        #endregion

        #region variable
        /// <summary>
        /// Failure results of the single-entity submit carry this text as their message. Inside
        /// this class it is only read, so its content is whatever other code assigned before the
        /// failure.
        /// </summary>
        public string info = "";
        #endregion

        #region Constructor Method
        /// <summary>
        /// Constructor Method
        /// </summary>
        /// <param name="currentDBType">database type</param>
        /// <param name="pConnectionString">database connection string</param>
        public DbArmorBase(SupportDb currentDBType, string pConnectionString)
            : this()
        {
            // 指定库类型 限访问该类型下的数据库,切记
            this.m_currentDBType = currentDBType;

            // The chained parameterless constructor has already passed the strong-name check. The
            // helpers get this instance before the agent exists, and the agent is created right
            // after and only then receives the connection string.
            mFunctions = getArmorFunctionObject(m_currentDBType);
            
            // 初始化 内部对象
            mOutput = new DBOutput<T>(this);
            // getDBArmorStatistics returns the SQL statistics object for every database type, so
            // the type passed here does not change the result.
            mStatistics = getDBArmorStatistics(this.m_currentDBType);
            // The factory picks the agent by database type. Every later statement, transaction and
            // parameter list in this class goes through this one object.
            mDBAgent = DBAgentFactory.getDBAgent(this.m_currentDBType);

            // 基本属性设置
            _connectionString = pConnectionString;
            // The connection string is stored on both this object and the agent. Later changes
            // through mConnectionString update only this object's copy.
            mDBAgent.connectionString = pConnectionString;

            // Must run after the agent exists, because it writes the agent's objectName and may
            // set up a parent-table join and key fields on it.
            parseClassAttribute();

        }
        /// <summary>
        /// Public constructors overwrite this default. A derived class that calls only the
        /// protected parameterless constructor keeps SQL Server and gets no agent or helpers.
        /// </summary>
        protected SupportDb m_currentDBType = SupportDb.sqlServer;
        private string _publicKey = "0024000004800000940000000602000000240000525341310004000001000100ddf92244c726a498374b033ab3eecd236708a4a7c8840a266f4b7442c703aa9802431feb24911f883fb374cdfefee9d831130558b07a9b7e12ffdb6cd2856b87e73330838979cb1eb2b0f83fb10f25d711f331dbedf92a9a5c614480fe918cfd39a7926a62555def8cb3bda39f2639d99a86bef8f4836a877449bff2626192af";
        /// <summary>
        /// Every public constructor chains here first. When the strong-name check returns false a
        /// SecurityException is thrown before any helper, agent or attribute parsing happens.
        /// </summary>
        protected DbArmorBase()
        {
            if (!MyStrongNamePermission.strongNamePermission())
            {
                throw new System.Security.SecurityException("强名称验证无效");
            }
        }

        /// <summary>
        ///  Constructor Method
        /// </summary>
        /// <param name="currentDBType">database type</param>
        /// <param name="pConnectionString">database connection string</param>
        /// <param name="pSearchLink">use public link attribute declare class auto created and processing.use for business logic layer</param>
        public DbArmorBase(SupportDb currentDBType, string pConnectionString, bool pSearchLink, List<object> pSearchObject = null)
            : this(currentDBType, pConnectionString)
        {
            // Assembly scanning is optional, because it loads every type in the searched
            // assemblies. When requested, the extra objects widen the set of assemblies searched
            // for link classes.
            if (pSearchLink)
            {
                this._SearchObject = pSearchObject;
                this.searchLink();
            }

        }
        #endregion

        #region public method
        /// <summary>
        /// paraser attribute DBTable
        /// </summary>
        protected void parseClassAttribute(bool pCheckHerit=false)
        {
            // The first pass, with pCheckHerit false, looks only at attributes declared on T
            // itself, and the view attribute is checked before the table attribute. For example,
            // when T has no attribute but its base class has DBTable, the first pass finds nothing
            // and the recursive pass with inheritance finds the base's attribute.
            Type tType = typeof(T);
            // 如果为视图类，则不允许修改变动
            if (tType.IsDefined(typeof(DBViewAttribute), pCheckHerit))
            {
                object[] attrs = tType.GetCustomAttributes(typeof(DBViewAttribute), true);
                if (attrs.Length > 0)
                {
                    DBViewAttribute ta = attrs[0] as DBViewAttribute;
                    if (ta != null)
                    {
                        // Assigning mTableName already writes the agent's objectName through the
                        // property setter, and the next statement writes it once more.
                        mTableName = ta.mTableName;
                        mDBAgent.objectName = mTableName;

                        // A view turns off all writes and original-value tracking. The mIsDBView
                        // flag makes every submit path throw instead of only skipping rows.
                        mDisableInsert = true;
                        mDisableUpdate = true;
                        mDisableDelete = true;
                        mUseOriginalValue = false;
                        mIsDBView = true;
                        return;
                    }
                }
                
            }
            else if (tType.IsDefined(typeof(DBTableAttribute), pCheckHerit))
            {
                object[] attrs = tType.GetCustomAttributes(typeof(DBTableAttribute), true);
                if (attrs.Length > 0)
                {
                    DBTableAttribute ta = attrs[0] as DBTableAttribute;
                    if (ta != null)
                    {
                        mTableName = ta.mTableName;
                        mDBAgent.objectName = mTableName;

                        // A table turns the write flags back on and takes original-value tracking
                        // from the attribute, so update statements can leave out unchanged fields.
                        mDisableInsert = false;
                        mDisableUpdate = false;
                        mDisableDelete = false;
                        mUseOriginalValue = ta.mUseOriginalValue;
                        mIsDBView = false;
                        // With a parent join the parent table name comes from the base class's
                        // DBTable attribute. When the base class has none, paraseParentClass fails
                        // and no join or key fields are set on the agent.
                        if (ta.mJoinParent)
                        {
                            HandleResult<string> trel1 = paraseParentClass(tType.BaseType);
                            if (trel1.mResult == EMHandleResult.handleOK)
                            {
                                mDBAgent.setJoin(ta.mJoinParent, trel1.mValue, ta.mJoinTarget);
                                // The join needs to know which columns link the two tables, so
                                // every key field of T is registered with the agent.
                                addKeyField();
                            }
                        }


                    }
                }

            }
            else
            {
                // The recursion happens at most once, because the second call passes true. When
                // neither pass finds an attribute, the table name stays null and all write flags
                // keep their defaults.
                if (!pCheckHerit)
                {
                    parseClassAttribute(true);
                }
            }
        }
        /// <summary>
        /// paraser attribute m_parentclass
        /// </summary>
        protected HandleResult<string> paraseParentClass(System.Type pType)
        {
            // Inherited attributes are accepted here, so a parent type whose own base carries
            // DBTable still gives a table name. No attribute means handleFail with no value.
            if (pType.IsDefined(typeof(DBTableAttribute), true))
            {
                object[] attrs = pType.GetCustomAttributes(typeof(DBTableAttribute), true);
                if (attrs.Length > 0)
                {
                    DBTableAttribute ta = attrs[0] as DBTableAttribute;
                    return new HandleResult<string>(EMHandleResult.handleOK, ta.mTableName);
                }
            }
            return new HandleResult<string>(EMHandleResult.handleFail);

        }
        #region Tran method
        /// <summary>
        /// begin transaction
        /// </summary>
        public void beginTran()
        {
            mDBAgent.beginTransaction();
        }
        /// <summary>
        /// get current transaction.this method is obsolete ,please use property mTran
        /// </summary>
        [Obsolete("此方法已过时,请使用mTran属性")]
        public System.Data.IDbTransaction getTran()
        {
            // Returns whatever transaction the agent holds right now, which is null when none has
            // begun.
            return mDBAgent.dbTran;

        }
        public IDbTransaction mTran
        {
            get 
            {
                return mDBAgent.dbTran;
            }
            set
            {
                // A non-null transaction also hands its connection to the agent, so later commands
                // run on the connection the transaction belongs to. Assigning null clears the
                // transaction but leaves the connection in place.
                mDBAgent.dbTran = value;
                if (value != null)
                {
                    if (value.Connection != null)
                    {
                        mDBAgent.connection = value.Connection;
                    }
                }
            }
        }
        /// <summary>
        /// set transaction.this method is obsolete ,please use property mTran
        /// </summary>
        [Obsolete("此方法已过时,请使用mTran属性")]
        public void setTran(System.Data.IDbTransaction pTran)
        {
            // Unlike the mTran setter, this reads the connection without a null check, so passing
            // null throws a NullReferenceException after the transaction has been cleared.
            mDBAgent.dbTran = pTran;
            mDBAgent.connection = pTran.Connection;
        }
        /// <summary>
        /// commit transaction
        /// </summary>
        public void commitTran()
        {
            // After the commit, listeners always get an Added notice, whatever the transaction
            // actually contained.
            mDBAgent.commitTransaction(true);

            if (eAutoDataChanged != null)
            {
                eAutoDataChanged(this, new DADataAutoChangedEventArgs(DataRowState.Added));
            }

        }
        /// <summary>
        /// rollback transaction
        /// </summary>
        public void rollbackTran()
        {
            // Skips the rollback when the agent is gone, for example after Dispose, so it can be
            // called from error paths without a second exception.
            if (mDBAgent != null)
            {
                mDBAgent.rollbackTransaction(true);

            }
        }

        #endregion
        #region  simple crud method
        /// <summary>
        /// submit data to database(no check state).
        /// </summary>
        /// <param name="pEntity">target object</param>
        /// <returns>return HandleInfoResult entity object. mResult is (EMHandleResult)connection yes or no.mValue is affect data row</returns>
        public HandleInfoResult<int> submit(T pEntity)
        {
            // Events are raised and key existence is checked on insert, because pNotCheckKeyExist
            // keeps its default of false.
            return this.submitInternal(pEntity, true);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntity">target entity</param>
        /// <param name="pNotCheckKeyExist">insert action when database exist with key value will throw exception.if not check database exist for key performance will improve</param>
        /// <returns>method result and error message</returns>
        internal HandleInfoResult<int> submitInternal(T pEntity, bool pRaiseEvent, bool pNotCheckKeyExist = false)
        {
            // Checks run in this order: null entity, then view, then debug mode. A view therefore
            // throws even in debug mode, while debug mode returns before the row state is looked
            // at.
            if (pEntity == null)
            {
                throw new DBProxyException("本方法只支持从EntityBase继承的实体类");
            }
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDebugMode) // 调试期间，数据不入库
            {
                // Debug mode reports one affected row and leaves the entity's state as it was, so
                // nothing is committed either.
                return new HandleInfoResult<int>(EMHandleResult.handleOK, 1);
            }

            // The row state decides the statement. Unchanged or Detached entities return handleFail
            // with zero rows and never reach the database.
            switch (pEntity.mRowState)
            {   // 主要还是通过实体状态来处理
                case DataRowState.Added:
                    // The helper reports success as a bool. On false the failure carries the info
                    // text, and the entity keeps its Added state so the caller can decide whether
                    // to retry or roll back.
                    if (!mFunctions.insertByKey(pEntity, pRaiseEvent, pNotCheckKeyExist, false))
                    {
                        return new HandleInfoResult<int>(EMHandleResult.handleFail, info);
                    }
                    // Only after the helper succeeds is the entity's state committed. With
                    // original-value tracking on, the stored original is presumably brought up to
                    // date through the flag passed along.
                    commitStateChanged(pEntity);
                    break;
                case DataRowState.Deleted:
                    if (!mFunctions.deleteByKey(pEntity, pRaiseEvent))
                    {
                        return new HandleInfoResult<int>(EMHandleResult.handleFail, info);
                    }
                    commitStateChanged(pEntity);
                    break;
                case DataRowState.Modified:
                    if (!mFunctions.updateByKey(pEntity, pRaiseEvent))
                    {
                        return new HandleInfoResult<int>(EMHandleResult.handleFail, info);
                    }
                    commitStateChanged(pEntity);
                    break;
                default:
                    return new HandleInfoResult<int>(EMHandleResult.handleFail, 0);
            }
            // The affected count is read from the agent after the helper ran, so it reflects the
            // last statement the agent executed.
            return new HandleInfoResult<int>(EMHandleResult.handleOK, mDBAgent.affectedRecord);
        }
        /// <summary>
        ///  method need to do nothing.insert target entity to database  and auto commit&rollback  
        /// </summary>
        /// <param name="pEntity">traget entity</param>
        /// <param name="pNotCheckKeyExist">check entity key field exist value is entity key field who use unique key to check or insert dirrectly</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> insertAndSubmit(T pEntity, bool pNotCheckKeyExist = false)
        {
            return insertAndSubmitInternal(pEntity, true, pNotCheckKeyExist);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntity">target entity</param>
        /// <param name="pNotCheckKeyExist">insert action when database exist with key value will throw exception.if not check database exist for key performance will improve</param>
        /// <returns>method result and error message</returns>
        internal HandleInfoResult<int> insertAndSubmitInternal(T pEntity, bool pRaiseEvent, bool pNotCheckKeyExist)
        {
            // The guards throw instead of returning failure. Because debug mode is checked after
            // them, a disabled insert still throws during debugging.
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDisableInsert)
            {
                throw new DBProxyException("本对像插入功能被禁用");
            }
            if (pEntity == null)
            {
                throw new DBProxyException("本方法只支持从EntityBase继承的实体类");

            }
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, 1);
            }
            // The entity is forced to Added whatever its earlier state was. Because debug mode
            // returned above, a debug run leaves the state untouched, and a real failure calls
            // rollbackChanged to undo the forced state.
            pEntity.mRowState = DataRowState.Added;
            HandleInfoResult<int> tResult = submitInternal(pEntity, pRaiseEvent, pNotCheckKeyExist);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntity.rollbackChanged();
            }
            return tResult;
        }
        /// <summary>
        /// method need to do nothing.insert target entity collection to database and auto commit&rollback
        /// </summary>
        /// <param name="pEntitys">target entity collection</param>
        /// <returns>method result and error message</returns>
        public virtual HandleInfoResult<int> insertAllAndSubmit(List<T> pEntitys)
        {
            // A null list throws a NullReferenceException at the ForEach below. Every entity is
            // marked for insert before the debug check, so in debug mode the entities stay marked
            // while one row per entity is reported.
            if (mIsDBView)
            {
                throw new DBProxyException("The view class to like does not support this operation");
            }
            if (mDisableInsert)
            {
                throw new DBProxyException("To insert function is disabled");
            }
            pEntitys.ForEach(p => p.setInsertNotEvent(true));
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, pEntitys.Count);
            }
            // Goes through the list overload, which raises the change event. A failure result
            // comes back only when executing the batch threw, and every entity is then rolled
            // back.
            HandleInfoResult<int> tResult = submit(pEntitys);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntitys.ForEach(p => rollbackStateChanged(p));
            }
            return tResult;
        }
        /// <summary>
        /// method need to do nothing.update target entity to database  and auto commit&rollback
        /// </summary>
        /// <param name="pEntity">traget entity</param>
        /// <returns>method result and error message</returns>
        public virtual HandleInfoResult<int> updateAndSubmit(T pEntity)
        {
            // The public entry always raises events. The internal form lets link callers hold the
            // event back until their own transaction commits.
            return updateAndSubmitInternal(pEntity,true);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntity">target entity</param>
        /// <returns>method result and error message</returns>
        public virtual HandleInfoResult<int> updateAndSubmitInternal(T pEntity,bool pRaiseEvent)
        {
            // Guards match the insert form, throwing for views and disabled updates before debug
            // mode is looked at.
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDisableUpdate)
            {
                throw new DBProxyException("本对像更新功能被禁用");
            }
            if (pEntity == null)
            {
                throw new DBProxyException("本方法只支持从EntityBase继承的实体类");

            }
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, 1);
            }
            // The entity is forced to Modified. When the submit fails, rollbackChanged restores
            // the state it had before.
            pEntity.mRowState = DataRowState.Modified;
            HandleInfoResult<int> tResult = submitInternal(pEntity, pRaiseEvent);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntity.rollbackChanged();
            }
            return tResult;
        }
        /// <summary>
        /// method need to do nothing.update target entity collection to database  and auto commit&rollback
        /// </summary>
        /// <param name="pEntitys">traget entity collection</param>
        /// <returns>method result and error message</returns>
        public virtual HandleInfoResult<int> updateAllAndSubmit(List<T> pEntitys)
        {
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDisableUpdate)
            {
                throw new DBProxyException("本对像更新功能被禁用");
            }
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, pEntitys.Count);
            }
            // Entities are marked for update only after the debug check, so a debug run leaves
            // them untouched, unlike the insert batch, which marks first.
            pEntitys.ForEach(p => p.setUpdateNotEvent(false));
            HandleInfoResult<int> tResult = submit(pEntitys);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntitys.ForEach(p => rollbackStateChanged(p));
            }
            return tResult;
        }
        /// <summary>
        /// method need to do nothing.delete target entity from database  and auto commit&rollback
        /// </summary>
        /// <param name="pEntity">traget entity</param>
        /// <returns>method result and error message</returns>
        public virtual HandleInfoResult<int> deleteAndSubmit(T pEntity, bool pRaiseEvent = true)
        {
            return deleteAndSubmitInternal(pEntity, pRaiseEvent);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntity">target entity</param>
        /// <returns>method result and error message</returns>
        internal virtual HandleInfoResult<int> deleteAndSubmitInternal(T pEntity, bool pRaiseEvent)
        {

            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDisableDelete)
            {
                throw new DBProxyException("本对像删除功能被禁用");
            }
            if (pEntity == null)
            {
                throw new DBProxyException("本方法只支持从EntityBase继承的实体类");

            }
            // The Deleted state is set before the debug check, so in debug mode the entity stays
            // marked Deleted even though nothing reaches the database.
            pEntity.mRowState = DataRowState.Deleted;
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, 1);
            }
            HandleInfoResult<int> tResult = submitInternal(pEntity, pRaiseEvent);

            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntity.rollbackChanged();
            }

            return tResult;
        }
        /// <summary>
        /// method need to do nothing.delete target entity collection from database  and auto commit&rollback
        /// </summary>
        /// <param name="pEntitys">traget entity collection</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> deleteAllAndSubmit(List<T> pEntitys,bool pRaiseEvent=true)
        {
            return deleteAllAndSubmitInternal(pEntitys, pRaiseEvent);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntitys">target entitys</param>
        /// <returns>method result and error message</returns>
        internal HandleInfoResult<int> deleteAllAndSubmitInternal(List<T> pEntitys, bool pRaiseEvent)
        {
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            if (mDisableDelete)
            {
                throw new DBProxyException("本对像删除功能被禁用");
            }
            if (mDebugMode) // 调试期间，数据不入库
            {
                return new HandleInfoResult<int>(EMHandleResult.handleOK, pEntitys.Count);
            }
            // Every entity is marked Deleted before submitting. When the batch fails they are all
            // rolled back, so the caller's list ends up with its earlier states.
            pEntitys.ForEach(p => p.setDeleteNotEvent());
            HandleInfoResult<int> tResult = submitInternal(pEntitys, pRaiseEvent);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                pEntitys.ForEach(p => rollbackStateChanged(p));
            }
            return tResult;
        }

        /// <summary>
        /// Submit a DBList entity
        /// </summary>
        /// <param name="pEntitys">submit target list entity</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> submit(DBList<T> pEntitys)
        {
            return submitInternal(pEntitys, true);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntitys">target entitys</param>
        /// <param name="pRaiseEvent">auto raise event</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> submitInternal(DBList<T> pEntitys, bool pRaiseEvent)
        {
            // The state summary is taken before the write, because a successful write commits
            // entity states and the summary could no longer be worked out afterwards.
            List<T> tList = pEntitys.getSubmitList();
            DataRowState tState = pEntitys.getComprehensiveDataRowState();
            // A failed batch is returned as it is, with the list untouched and no event raised
            // here. With pRaiseEvent true, listeners are notified twice: once by the inner submit
            // and once here.
            HandleInfoResult<int> tResult = submit(tList);
            if (tResult.mResult != EMHandleResult.handleOK)
            {
                return tResult;
            }
            // The list is recycled only after a successful write. On failure the caller keeps the
            // entities with their pending states.
            pEntitys.recycle();
            if (pRaiseEvent)
            {
                if (eAutoDataChanged != null)
                {
                    eAutoDataChanged(this, new DADataAutoChangedEventArgs(tState));
                }
            }
            return new HandleInfoResult<int>(EMHandleResult.handleOK, mDBAgent.affectedRecord);
        }
        /// <summary>
        /// submit entity collection to database
        /// </summary>
        /// <param name="pEntitys">submit target list entity</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> submit(List<T> pEntitys)
        {
            return submitInternal(pEntitys, true);
        }
        /// <summary>
        /// use for business logic layer submit data to database,when raise event data state manual changed will raise event
        /// </summary>
        /// <param name="pEntitys">target entitys</param>
        /// <returns>method result and error message</returns>
        public HandleInfoResult<int> submitInternal(List<T> pEntitys,bool pRaiseEvent)
        {
            // Each entity adds its statements to the agent's queue and nothing runs until the loop
            // ends. When an Unchanged or Detached entity matches no case it adds nothing, but it
            // still gets its state committed after a successful run.
            if (mIsDBView)
            {
                throw new DBProxyException("视图类的对像不支持此操作");
            }
            // Becomes true once any statement is queued. Without it the database is not called and
            // the result carries whatever affected count the agent last held.
            bool tQueued = false;
            // Passed to each addSqlString call and cleared right after. It is true only for the
            // first statement queued after the counter passes 1000.
            bool tNotBeginNew = false;
            int tUnCommitRows = 0;
            // DataRowState is a flags enum, so the states are combined bit by bit starting from
            // Unchanged. For example, one insert and one delete give Unchanged|Added|Deleted,
            // which is 2|4|8 = 14.
            DataRowState tComprehensiveState = DataRowState.Unchanged;
            foreach (T tData in pEntitys)
            {
                // A null entity throws partway through the loop. Statements already queued for
                // earlier entities are left on the agent and not executed by this call.
                if (tData == null)
                {
                    throw new DBProxyException("本方法只支持从EntityBase继承的实体类");
                }
                // Clearing per entity keeps one row's parameters and conditions out of the next
                // statement. The parameter builders count the agent's parameters, so values left
                // over would make an empty row look writable.
                mDBAgent.clearElement();
                switch (tData.mRowState)
                {
                    case DataRowState.Added:  // 插入操作
                        // A disabled insert skips the entity through continue. That also skips the
                        // 1000-statement check at the end of the loop body for this entity.
                        if (mDisableInsert)
                        {
                            continue;
                        }

                        // A joined entity writes two rows: the parent-table row first, then the
                        // subclass row. Each counts as one statement, so one entity adds 2 to the
                        // counter.
                        if (mDBAgent.mJoinParent)
                        {
                            if (createParameterFromDataForParentClass(tData, true).mResult == EMHandleResult.handleOK)
                            {
                                mDBAgent.addSqlString(mDBAgent.createInsert(true), tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Added;
                            }
                            // The agent is cleared between the two inserts so parent values do not
                            // count toward the subclass's parameter check or end up in its
                            // statement.
                            mDBAgent.clearElement();
                            if (createParameterFromDataForSubClass(tData, true).mResult == EMHandleResult.handleOK)
                            {
                                mDBAgent.addSqlString(mDBAgent.createInsert(false), tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Added;
                            }

                        }
                        else
                        {
                            // Without a join, one insert covers all writable fields. It is queued
                            // only when at least one parameter was produced.
                            if (createParameterFromData(tData, true).mResult == EMHandleResult.handleOK)
                            {
                                mDBAgent.addSqlString(mDBAgent.createInsert(false), tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Added;
                            }
                        }

                       

                        break;
                    case DataRowState.Deleted: // 删除
                       

                        if (mDisableDelete)
                        {
                            continue;
                        }
                        // Deletes need only the key condition, so they are queued without any
                        // parameter check. With a join a second delete is queued for the other
                        // table, yet the counter still rises by one.
                        addKeyCondition(tData);
                        mDBAgent.addSqlString(mDBAgent.createDelete(), tNotBeginNew);
                        if (mDBAgent.mJoinParent)
                        {
                            mDBAgent.addSqlString(mDBAgent.createDeleteSecondTable(), tNotBeginNew);
                        }
                        tQueued = true;
                        tNotBeginNew = false;
                        tUnCommitRows++;
                        tComprehensiveState |= DataRowState.Deleted;
                        break;
                    case DataRowState.Modified: // 修改
                        if (mDisableUpdate)
                        {
                            continue;
                        }
                        
                        // The subclass table is updated first, then the parent. The key condition
                        // is added after the subclass parameters here, and again after the agent
                        // is cleared for the parent part.
                        if (mDBAgent.mJoinParent)
                        {
                            HandleResult<string> tRel = createParameterFromDataForSubClass(tData, false);
                            addKeyCondition(tData);
                            // handleFail means no field qualified, e.g. all unchanged under
                            // mUseOriginalValue, so no statement is queued for that table.
                            if (tRel.mResult == EMHandleResult.handleOK)
                            {
                                HandleResult<string> tRel1 = mDBAgent.createUpdate(false);
                                if (tRel1.mResult != EMHandleResult.handleOK)
                                {
                                    // A failed update build skips the rest of this entity,
                                    // including the parent-table part and the 1000-statement
                                    // check.
                                    continue;
                                }
                                mDBAgent.addSqlString(tRel1.mValue, tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Modified;
                            }
                            // Clearing here removes the subclass parameters and key condition,
                            // which is why addKeyCondition runs once more for the parent update.
                            mDBAgent.clearElement();
                            tRel = createParameterFromDataForParentClass(tData, false);
                            addKeyCondition(tData);
                            if (tRel.mResult == EMHandleResult.handleOK)
                            {
                                HandleResult<string> tRel1 = mDBAgent.createUpdate(true);
                                if (tRel1.mResult != EMHandleResult.handleOK)
                                {
                                    continue;
                                }
                                mDBAgent.addSqlString(tRel1.mValue, tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Modified;
                            }
                        }
                        else
                        {
                            // In the single-table case the key condition goes on before the
                            // parameters. When no field qualifies, no statement is queued for the
                            // entity.
                            addKeyCondition(tData);
                            if (createParameterFromData(tData, false).mResult == EMHandleResult.handleOK)
                            {
                                HandleResult<string> tRel1 = mDBAgent.createUpdate(false);
                                if (tRel1.mResult != EMHandleResult.handleOK)
                                {
                                    continue;
                                }
                                mDBAgent.addSqlString(tRel1.mValue, tNotBeginNew);
                                tQueued = true;
                                tNotBeginNew = false;
                                tUnCommitRows++;
                                tComprehensiveState |= DataRowState.Modified;
                            }

                        }
                        break;
                }

                // Counts statements, not entities. Example with one statement per entity: after
                // the 1001st entity the counter reads 1001, so it resets to 0 and the 1002nd
                // entity's statement is queued with true.
                if (tUnCommitRows > 1000)
                {
                    tNotBeginNew = true;
                    tUnCommitRows = 0;
                }
            }
            if (tQueued)
            {
                if (mDebugMode)
                {
                    // Debug mode reports the counter as the affected count. Because of the reset,
                    // 1500 single-statement rows report 499: 1001 before the reset and 499 after
                    // it.
                    mDBAgent.affectedRecord = tUnCommitRows;
                }
                else
                {
                    try
                    {
                        // After the batch runs, Deleted entities are removed from the caller's
                        // list and every remaining entity has its state committed, including
                        // entities skipped because a write was disabled.
                        mDBAgent.executeSqlString(true, false);
                        pEntitys.RemoveAll(deleteConfirm);
                        pEntitys.ForEach(commitStateChanged);
                    }
                    catch (Exception ex)
                    {
                        // An exception becomes a failure result carrying its message. Entity
                        // states stay as they were and no event is raised.
                        return new HandleInfoResult<int>(EMHandleResult.handleFail, ex.Message);
                    }
                }
            }
            // The event fires even when nothing was queued, with the combined state then
            // Unchanged, and also in debug mode.
            if (pRaiseEvent)
            {
                if (eAutoDataChanged != null)
                {
                    eAutoDataChanged(this, new DADataAutoChangedEventArgs(tComprehensiveState));
                }
            }
            return new HandleInfoResult<int>(EMHandleResult.handleOK, mDBAgent.affectedRecord);
        }
        /// <summary>
        ///  filter method for delete action
        /// </summary>
        /// <param name="pData">objet data</param>
        /// <returns>true target objet data can delete</returns>
        private bool deleteConfirm(T pData)
        {
            // Used as the RemoveAll predicate after a successful batch. A null entry throws
            // instead of being silently dropped from the list.
            if (pData == null)
            {
                throw new DBProxyException("本方法只支持从EntityBase继承的实体类");
            }
            if (pData.mRowState == DataRowState.Deleted)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// The existence check by key decides between update and insert. The submit then skips the
        /// insert-time key check, because that question was just answered. The existence check and
        /// the write are two separate database calls.
        /// </summary>
        public HandleInfoResult<int> autoUpdateOrInsert(T pData)
        {
            if (mFunctions.existByKey(pData))
            {
                pData.setUpdate(true);
            }
            else
            {
                pData.setInsert(true);
            }
             return submitInternal(pData, true, true);
        }
        /// <summary>
        /// roll back data state
        /// </summary>
        /// <param name="pData">target entity</param>
        private void rollbackStateChanged(T pData)
        {
            // Undoes the pending change on the entity. The batch methods call this for each entity
            // when a batch fails.
            pData.rollbackChanged();

        }
        /// <summary>
        /// commit data state
        /// </summary>
        /// <param name="pData">target entity</param>
        private void commitStateChanged(T pData)
        {
            // The mUseOriginalValue flag is passed along so the entity can refresh its stored
            // original copy when tracking is on.
            pData.commitChanged(mUseOriginalValue);
        }


        #endregion
        
        #region do data sql method
        /// <summary>
        /// add select filed information from entity fields
        /// </summary>
        internal void addSelecFromData()
        {
            // Builds the select list from scratch, but order entries are added without being
            // cleared. Only writable properties are selected, because loadFromReader sets values
            // back through them.
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            mDBAgent.clearSelect();
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.CanWrite)
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }

                        // The order attribute's direction and index are passed through, so several
                        // ordered fields can be ranked against each other.
                        if (pinfo.IsDefined(typeof(DBOrderAttribute), true))
                        {
                            DBOrderAttribute oa = Attribute.GetCustomAttribute(pinfo, typeof(DBOrderAttribute)) as DBOrderAttribute;
                            mDBAgent.addOrder(fieldName, oa.mASC, oa.mIndex);
                        }
                        
                        // Only properties declared directly on T's base type are read from the
                        // joined parent table. For example, with a join, a base-declared Name
                        // becomes the second object name plus ".Name", while T's own fields stay
                        // unqualified.
                        if (mDBAgent.mJoinParent && pinfo.DeclaringType == tTypeInfo.BaseType)
                        {
                            mDBAgent.addSelect(mDBAgent.mySecondObjectName + "." + fieldName);
                        }
                        else
                        {
                            mDBAgent.addSelect(fieldName);
                        }
                    }
                }
            }

        }
        /// <summary>
        /// add select filed by subset attribute
        /// </summary>
        /// <param name="pSubsetName">subset name</param>
        internal void addSelectFromData(string pSubsetName)
        {
            // An empty subset name falls back to selecting every mapped field.
            if (string.IsNullOrEmpty(pSubsetName))
            {
                addSelecFromData();
                return;
            }
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            mDBAgent.clearSelect();
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBReadSubsetAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.CanWrite)
                {
               
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        if (pinfo.IsDefined(typeof(DBOrderAttribute), true))
                        {
                            DBOrderAttribute oa = Attribute.GetCustomAttribute(pinfo, typeof(DBOrderAttribute)) as DBOrderAttribute;
                            mDBAgent.addOrder(fieldName, oa.mASC, oa.mIndex);
                        }
                        // A property can carry several subset attributes. The name comparison is
                        // exact and case-sensitive, and the break keeps a field from being
                        // selected twice.
                        foreach (Attribute attri in Attribute.GetCustomAttributes(pinfo, typeof(DBReadSubsetAttribute)))
                        {
                            if ((attri as DBReadSubsetAttribute).mSubsetName == pSubsetName)
                            {
                                if (mDBAgent.mJoinParent && pinfo.DeclaringType == tTypeInfo.BaseType)
                                {
                                    mDBAgent.addSelect(mDBAgent.mySecondObjectName + "." + fieldName);
                                }
                                else
                                {
                                    mDBAgent.addSelect(fieldName);
                                }
                                break;
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// add key condition information from data
        /// </summary>
        /// <param name="pData">target entity</param>
        internal void addKeyCondition(T pData)
        {
            // Adds one equality condition per readable key field, using the entity's current
            // value. A composite key therefore gives several conditions, which are added to
            // whatever the agent already holds.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBKeyAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        mDBAgent.addCondition2(fieldName, CompareType.Equal, pinfo.GetValue(pData, null), fa.mInfo);

                    }
                }
            }
        }
        /// <summary>
        /// add unique condition information from data
        /// </summary>
        /// <param name="pData">target entity</param>
        internal void addUniqueCondition(T pData)
        {
            // Conditions are added for every unique-tagged field. Each compares the column with
            // the entity's current value and keeps the field's extra info from its attribute.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBUniqueAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        mDBAgent.addCondition2(fieldName, CompareType.Equal, pinfo.GetValue(pData, null), fa.mInfo);
                    }
                }
            }
        }
        /// <summary>
        /// add select filed information from data with unique attribute
        /// </summary>
        internal void addUniqueSelect()
        {
            // Only the first writable unique field is selected, and the method returns right after
            // adding it. The order follows what GetProperties returns.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanWrite && pinfo.IsDefined(typeof(DBUniqueAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        mDBAgent.addSelect(fieldName);
                        return;
                    }
                }
            }
            return;
        }
        /// <summary>
        /// add select filed information from data with key attribute
        /// </summary>
        internal void addKeySelect()
        {
            // Adds just the first key field found, through the agent's dedicated key-select call,
            // and stops there.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBKeyAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        mDBAgent.addKeySelect(getFieldName(pinfo, fa));
                        return;
                    }
                }
            }
            return;
        }
        /// <summary>
        /// add key field information from data with key attribute
        /// </summary>
        internal void addKeyField()
        {
            // Unlike addKeySelect, this registers every key field. parseClassAttribute calls it
            // once a parent join is set up.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBKeyAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        mDBAgent.addKeyField(getFieldName(pinfo, fa));

                    }
                }
            }

        }
        /// <summary>
        /// add unique condition and key condition information from data
        /// </summary>
        /// <param name="pData">target entity</param>
        internal void addUniqueExculdeKeyCondition(T pData)
        {
            // Unique fields compare equal and key fields compare not-equal, so the conditions
            // match other rows that share this entity's unique values. For example, key 5 with
            // unique Code 'A' gives Code = 'A' and key <> 5. A field tagged both ways gets both
            // conditions.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBUniqueAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        mDBAgent.addCondition2(fieldName, CompareType.Equal, pinfo.GetValue(pData, null), fa.mInfo);
                    }
                }
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBKeyAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        mDBAgent.addCondition2(fieldName, CompareType.NotEqual, pinfo.GetValue(pData, null), fa.mInfo);
                    }
                }
            }
        }
        /// <summary>
        /// add condition auto
        /// </summary>
        /// <param name="pConditionName">condition name</param>
        public void addDefindCondition(string pConditionName)
        {
            // Existing conditions are cleared first, so this replaces the query filter instead of
            // adding to it. Every property whose condition attribute has this name adds its own
            // condition, joined as the agent's default logic.
            clearCondition();
            bool hasCondition = false;

            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBConditionAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBConditionAttribute[] attrs = Attribute.GetCustomAttributes(pinfo, typeof(DBConditionAttribute)) as DBConditionAttribute[];
                    if (attrs != null && attrs.Length > 0)
                    {
                        // The name comparison is case-sensitive. Only the first attribute with the
                        // name on a property is used, even when the property carries several.
                        DBConditionAttribute ca = attrs.FirstOrDefault(p1 => p1.mConditionName.Equals(pConditionName));
                        if (ca != null)
                        {
                            DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                            if (fa != null)
                            {
                                string fieldName = fa.mDBFiledName;
                                if (string.IsNullOrEmpty(fieldName))
                                {
                                    fieldName = pinfo.Name;
                                }

                                // With a join both tables are in the query, so each column is
                                // prefixed with the table its property belongs to, which keeps
                                // columns with the same name apart.
                                if (mDBAgent.mJoinParent)// 启用支持表扩展操作
                                {
                                    if (pinfo.DeclaringType == tTypeInfo.BaseType)// 指定从类中
                                    {
                                        fieldName = mDBAgent.mySecondObjectName + "." + fieldName;
                                    }
                                    else
                                    {
                                        fieldName = mDBAgent.objectName + "." + fieldName;
                                    }
                                }
                                CompareType cp = ca.mCompareType;
                                // For range conditions the low bound is read from mCondition and
                                // the high bound from mConditionFellow, through the same property.
                                if (cp == CompareType.Between || cp == CompareType.NotBetween)
                                {
                                    mDBAgent.addBetweenCondition3(fieldName, pinfo.GetValue(mCondition, null), pinfo.GetValue(mConditionFellow, null), LogicType.And, false);
                                    hasCondition = true;
                                }
                                else
                                {
                                    // A fixed value in the attribute takes priority. Only an empty
                                    // one makes the condition use the value currently set on
                                    // mCondition.
                                    if (string.IsNullOrEmpty(ca.mValue))
                                    {
                                        mDBAgent.addCondition2(fieldName, ca.mCompareType, pinfo.GetValue(mCondition, null), fa.mInfo);
                                        hasCondition = true;
                                    }
                                    else
                                    {
                                        mDBAgent.addCondition2(fieldName, ca.mCompareType, ca.mValue, fa.mInfo);
                                        hasCondition = true;
                                    }
                                }

                            }
                        }
                    }
                }
            }
            // When no property carried a matching condition attribute, the name is tried as a
            // property name instead. For example, addDefindCondition("Code") with no condition
            // named Code adds Code equal to mCondition's Code value.
            if (hasCondition == false)
            {
                // GetProperty is case-sensitive and gives null for an unknown name. The query is
                // then left with no conditions at all, because they were cleared above.
                PropertyInfo pinfo = tTypeInfo.GetProperty(pConditionName);
                if (pinfo != null && pinfo.CanRead && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {

                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        if (mDBAgent.mJoinParent)// 启用支持表扩展操作
                        {
                            if (pinfo.DeclaringType == tTypeInfo.BaseType)// 指定从类中
                            {
                                fieldName = mDBAgent.mySecondObjectName + "." + fieldName;
                            }
                            else
                            {
                                fieldName = mDBAgent.objectName + "." + fieldName;
                            }
                        }

                        mDBAgent.addCondition2(fieldName, CompareType.Equal, pinfo.GetValue(mCondition, null), fa.mInfo);

                    }
                }
            }
        }
        #endregion
        
        #region private method
        /// <summary>
        /// create sql parameter from data
        /// </summary>
        /// <param name="pData">target entity</param>
        /// <param name="pInsert">insert or update</param>
        /// <returns>method result and error message</returns>
        internal HandleResult<string> createParameterFromData(T pData, bool pInsert)
        {
            // handleFail is returned unless at least one parameter ends up on the agent. Callers use
            // this to skip statements with nothing to write.
            HandleResult<string> tRel = new HandleResult<string>(EMHandleResult.handleFail);
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return tRel;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.CanRead)
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        // Identity and read-only columns are never written. On insert every other
                        // field goes in, and fields marked as database functions send their
                        // expression instead of the entity value.
                        if (!fa.mAutoIdentity && !fa.mReadonly)
                        {
                            if (pInsert)
                            {
                                if (fa.mIsDBFunction)
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                }
                                else
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                }
                            }
                            else
                            {
                                // Updates also leave out key fields, which identify the row
                                // through the condition instead, and insert-only fields.
                                if (!pinfo.IsDefined(typeof(DBKeyAttribute), true) && !fa.mInsertonly)
                                {
                                    if (fa.mIsDBFunction)
                                    {
                                        mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                    }
                                    else
                                    {
                                        if (mUseOriginalValue && pData._OriginalData != null) // 如果需要检查原始值是否改变，是则获取值，否则就不添加数据
                                        {
                                            Object tValueA = pinfo.GetValue(pData, null);
                                            Object tValueB = pinfo.GetValue(pData._OriginalData, null);
                                            // A field is left out when both values are null, when
                                            // Equals holds, or when both references are the same.
                                            // For example, current 5 and original 5 is skipped,
                                            // while current null and original 5 is written.
                                            if ((tValueA == null && tValueB == null) || (tValueA != null && tValueB != null && (tValueA.Equals(tValueB) || tValueA == tValueB)))
                                            {
                                                continue;
                                            }
                                        }
                                        mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The agent's parameter count is checked, not a local count, so parameters left over
            // from before this call would also make the result handleOK.
            if (mDBAgent.parameters != null && mDBAgent.parameters.Count > 0)
            {
                tRel.mResult = EMHandleResult.handleOK;
            }
            return tRel;
        }

        /// <summary>
        /// create sql parameter from data
        /// </summary>
        /// <param name="pData">target entity</param>
        /// <param name="pInsert">insert or update</param>
        /// <returns>method result and error message</returns>
        internal HandleResult<string> createParameterFromDataForSubClass(T pData, bool pInsert)
        {
            // Builds the subclass-table half of a joined write, using only fields that T's direct
            // base type did not declare.
            HandleResult<string> tRel = new HandleResult<string>(EMHandleResult.handleFail);
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return tRel;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.CanRead)
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        if (!fa.mAutoIdentity && !fa.mReadonly)
                        {
                            if (pInsert)
                            {
                                // On insert the key fields go in even when the base type declares
                                // them, so the subclass row carries the key linking it to the
                                // parent row. A property declared further up than the direct base
                                // counts as a subclass field, because its declaring type differs
                                // from the base type.
                                if (pinfo.IsDefined(typeof(DBKeyAttribute), true) || !(pinfo.DeclaringType == tTypeInfo.BaseType))
                                {
                                    if (fa.mIsDBFunction)
                                    {
                                        mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                    }
                                    else
                                    {
                                        mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                    }
                                }
                            }
                            else if (!pinfo.IsDefined(typeof(DBKeyAttribute), true) && !fa.mInsertonly && !(pinfo.DeclaringType == tTypeInfo.BaseType))
                            {
                                if (fa.mIsDBFunction)
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                }
                                else
                                {
                                    if (mUseOriginalValue && pData._OriginalData != null) // 如果需要检查原始值是否改变，是则获取值，否则就不添加数据
                                    {
                                        Object tValueA = pinfo.GetValue(pData, null);
                                        Object tValueB = pinfo.GetValue(pData._OriginalData, null);
                                        if ((tValueA == null && tValueB == null) || (tValueA != null && tValueB != null && (tValueA.Equals(tValueB) || tValueA == tValueB)))
                                        {
                                            continue;
                                        }
                                    }
                                    mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                }
                            }
                        }
                    }
                }
            }
            if (mDBAgent.parameters != null && mDBAgent.parameters.Count > 0)
            {
                tRel.mResult = EMHandleResult.handleOK;
            }
            return tRel;
        }
        /// <summary>
        /// create sql parameter from data
        /// </summary>
        /// <param name="pData">target entity</param>
        /// <param name="pInsert">insert or update</param>
        /// <returns>method result and error message</returns>
        internal HandleResult<string> createParameterFromDataForParentClass(T pData, bool pInsert)
        {
            // Builds the parent-table half of a joined write, using only fields that T's direct
            // base type declares.
            HandleResult<string> tRel = new HandleResult<string>(EMHandleResult.handleFail);
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return tRel;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.CanRead)
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        // The declaring-type test limits this builder to parent-table columns. On
                        // insert parent keys are included, because the subclass builder writes its
                        // own copy of them.
                        if (!fa.mAutoIdentity && !fa.mReadonly && pinfo.DeclaringType == tTypeInfo.BaseType)
                        {
                            if (pInsert)
                            {
                                if (fa.mIsDBFunction)
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                }
                                else
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                }
                            }
                            else if (!pinfo.IsDefined(typeof(DBKeyAttribute), true) && !fa.mInsertonly)
                            {
                                if (fa.mIsDBFunction)
                                {
                                    mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);
                                }
                                else
                                {
                                    if (mUseOriginalValue && pData._OriginalData != null) // 如果需要检查原始值是否改变，是则获取值，否则就不添加数据
                                    {
                                        Object tValueA = pinfo.GetValue(pData, null);
                                        Object tValueB = pinfo.GetValue(pData._OriginalData, null);
                                        if ((tValueA == null && tValueB == null) || (tValueA != null && tValueB != null && (tValueA.Equals(tValueB) || tValueA == tValueB)))
                                        {
                                            continue;
                                        }
                                    }
                                    mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(pData, null), pinfo.PropertyType, fa, ParameterType.normal);
                                }
                            }
                        }
                    }
                }
            }
            if (mDBAgent.parameters != null && mDBAgent.parameters.Count > 0)
            {
                tRel.mResult = EMHandleResult.handleOK;
            }
            return tRel;
        }


        /// <summary>
        /// create update parameter from data by multi update name
        /// </summary>
        /// <param name="pMultiUpdateName">multi name</param>
        internal void createMultiUpdateParameter(string pMultiUpdateName)
        {
            // Values come from _DefaultData, not from an entity passed in, so createDefaultData
            // must have run. A null default makes reflection throw when a normal value is read.
            Type type = typeof(T);
            PropertyInfo[] pros = type.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                return;
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.CanRead && pinfo.IsDefined(typeof(DBFieldAttribute), true) && pinfo.IsDefined(typeof(DBUpdateMultiAttribute), true) && !pinfo.IsDefined(typeof(DBKeyAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    DBUpdateMultiAttribute uma = Attribute.GetCustomAttribute(pinfo, typeof(DBUpdateMultiAttribute)) as DBUpdateMultiAttribute;
                    if (fa != null && !fa.mAutoIdentity && !fa.mInsertonly && !fa.mReadonly && uma != null)
                    {
                        // An empty name takes every field tagged for multi-update, while a given
                        // name is compared case-insensitively with the attribute's name.
                        if (string.IsNullOrEmpty(pMultiUpdateName) || string.Equals(uma.mMultiUpdateName, pMultiUpdateName, StringComparison.OrdinalIgnoreCase))
                        {
                            string fieldName = fa.mDBFiledName;
                            if (string.IsNullOrEmpty(fieldName))
                            {
                                fieldName = pinfo.Name;
                            }
                            if (fa.mIsDBFunction)
                            {
                                mDBAgent.addValueParamterWithInternal(fieldName, fa.mDBFunctionExpression, pinfo.PropertyType, fa, ParameterType.DBFunction);

                            }
                            else
                            {
                                mDBAgent.addValueParamterWithInternal(fieldName, pinfo.GetValue(_DefaultData, null), pinfo.PropertyType, fa, ParameterType.normal);
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// load enitiy object from datareader row
        /// </summary>
        /// <param name="reader">datareader</param>
        /// <param name="row">row index</param>
        /// <returns></returns>
        internal T loadFromReader(IDataReader reader, Int32 row)
        {
            // Loading takes two passes. The first looks for a creator column whose value decides
            // which entity getEmptyData builds, and the second copies every mapped column into
            // that entity.
            T tResult = getEmptyData();
            if (mUseOriginalValue)
            {
                // With tracking on, a second empty entity holds the loaded values as the original,
                // so later updates can leave out unchanged fields.
                tResult._OriginalData = getEmptyData();
            }
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                throw new Exception("数据类型不对,无法从数据库读取值");
            }
            object tCreatorValue = null;
            foreach (PropertyInfo pinfo in pros)
            {
                // Only the first property carrying both attributes is used. The break ends the
                // search whether or not a value was found.
                if (pinfo.IsDefined(typeof(DBDataCreatorAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true)) // 为数据自动生成类型
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa == null) // 不做非法属性校验.参数类型@typeName也为此
                    {
                        // A null attribute or a database null leaves tCreatorValue null, so the
                        // entity built before is kept.
                        break;
                    }
                    string fieldName = getFieldName(pinfo, fa);
                    if (reader.IsDBNull(reader.GetOrdinal(fieldName)))
                    {
                        break;
                    }
                    tCreatorValue = reader.GetValue(reader.GetOrdinal(fieldName));
                    break;

                }

            }
            // A creator value makes getEmptyData build the entity again with that value, so a
            // derived override can return a more specific object. The entity built first is
            // dropped.
            if (tCreatorValue != null)
            {
                tResult = getEmptyData(tCreatorValue);
                if (mUseOriginalValue)
                {
                    tResult._OriginalData = getEmptyData(tCreatorValue);
                }

                tTypeInfo = typeof(T);
                pros = tTypeInfo.GetProperties();
                if (pros == null || pros.Length == 0)
                {
                    throw new Exception("数据类型不对,无法从数据库读取值");
                }
            }
            // The properties come from typeof(T), so an override that returns a subtype gets only
            // T's mapped fields filled.
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        // A mapped property whose column is missing from the reader makes
                        // GetOrdinal throw. A database null leaves the property at its default.
                        if (!reader.IsDBNull(reader.GetOrdinal(fieldName)))
                        {
                            setValueInternal(tResult, pinfo, reader, fieldName);
                        }
                    }
                }
            }
            // Row index and state are set after all values are filled, so whatever state the
            // property setters left behind is replaced by Unchanged.
            tResult.mRowIndex = row;
            tResult.mRowState = DataRowState.Unchanged;
            if (mUseOriginalValue)
            {
                tResult._OriginalData.mRowIndex = row;
                tResult._OriginalData.mRowState = DataRowState.Unchanged;
            }
            return tResult;
        }
        /// <summary>
        /// set value to entity from datareader
        /// </summary>
        /// <param name="pData">entity</param> 
        /// <param name="p">property info</param>
        /// <param name="reader">datareader</param>
        /// <param name="pFieldName">field name</param>
        private void setValueInternal(T pData, PropertyInfo p, IDataReader reader, string pFieldName)
        {
            // Provider types often differ from property types, so the listed numeric and char
            // types are converted first. For example, an Int64 value of 10 becomes Int32 10, while
            // a value outside Int32's range throws an OverflowException. Other types are assigned
            // as they come.
            Object tValue = reader.GetValue(reader.GetOrdinal(pFieldName));

            if (p.PropertyType == typeof(double) || p.PropertyType == typeof(double?))
            {
                tValue = Convert.ToDouble(tValue);
            }
            else if (p.PropertyType == typeof(Single) || p.PropertyType == typeof(Single?))
            {
                tValue = Convert.ToSingle(tValue);
            }
            else if (p.PropertyType == typeof(Char) || p.PropertyType == typeof(Char?))
            {
                tValue = Convert.ToChar(tValue);
            }
            else if (p.PropertyType == typeof(decimal) || p.PropertyType == typeof(decimal?))
            {
                tValue = Convert.ToDecimal(tValue);
            }
            else if (p.PropertyType == typeof(Int16) || p.PropertyType == typeof(Int16?))
            {
                tValue = Convert.ToInt16(tValue);
            }
            else if (p.PropertyType == typeof(Int32) || p.PropertyType == typeof(Int32?))
            {
                tValue = Convert.ToInt32(tValue);
            }
            else if (p.PropertyType == typeof(UInt16) || p.PropertyType == typeof(UInt16?))
            {
                tValue = Convert.ToUInt16(tValue);
            }
            else if (p.PropertyType == typeof(UInt32) || p.PropertyType == typeof(UInt32?))
            {
                tValue = Convert.ToUInt32(tValue);
            }
            else if (p.PropertyType == typeof(Byte) || p.PropertyType == typeof(Byte?))
            {
                tValue = Convert.ToByte(tValue);
            }
            p.SetValue(pData, tValue, null);
            if (mUseOriginalValue)
            {
                // The original copy gets the same object, so a reference-type value is shared
                // between the entity and its original.
                p.SetValue(pData._OriginalData, tValue, null);
            }
        }
        /// <summary>
        /// get field name from property
        /// </summary>
        /// <param name="pPropertyInfo">property info</param>
        /// <param name="pAttr">DBField attibute object</param>
        /// <returns>field  name</returns>
        private string getFieldName(PropertyInfo pPropertyInfo, DBFieldAttribute pAttr)
        {
            // Uses the attribute's column name when one is given, otherwise the property name.
            // Several methods above repeat this rule inline.
            string fieldName = pAttr.mDBFiledName;
            if (string.IsNullOrEmpty(fieldName))
            {
                fieldName = pPropertyInfo.Name;
            }

            return fieldName;

        }
        /// <summary>
        /// load enitiy object from datareader row.but only output the subsetName == attribute readsubset value
        /// </summary>
        /// <param name="reader">datareader</param>
        /// <param name="row">row index</param>
        /// <param name="pSubsetName"> read sub set name</param>
        /// <returns>entity</returns>
        internal T loadFromReader(IDataReader reader, Int32 row, string pSubsetName)
        {

            // An empty subset name falls back to the full loader. The subset loader does no
            // creator-column handling and leaves properties outside the subset at their defaults.
            if (string.IsNullOrEmpty(pSubsetName))
            {
                return loadFromReader(reader, row);
            }
            T tResult = getEmptyData();
            if (mUseOriginalValue)
            {
                tResult._OriginalData = getEmptyData();
            }
            Type tTypeInfo = typeof(T);
            PropertyInfo[] pros = tTypeInfo.GetProperties();
            if (pros == null || pros.Length == 0)
            {
                throw new Exception("数据类型不对,无法从数据库读取值");
            }
            foreach (PropertyInfo pinfo in pros)
            {
                if (pinfo.IsDefined(typeof(DBReadSubsetAttribute), true) && pinfo.IsDefined(typeof(DBFieldAttribute), true))
                {
                    DBFieldAttribute fa = Attribute.GetCustomAttribute(pinfo, typeof(DBFieldAttribute)) as DBFieldAttribute;
                    if (fa != null)
                    {
                        string fieldName = fa.mDBFiledName;
                        if (string.IsNullOrEmpty(fieldName))
                        {
                            fieldName = pinfo.Name;
                        }
                        foreach (Attribute attri in Attribute.GetCustomAttributes(pinfo, typeof(DBReadSubsetAttribute)))
                        {
                            if ((attri as DBReadSubsetAttribute).mSubsetName == pSubsetName)
                            {
                                if (!reader.IsDBNull(reader.GetOrdinal(fieldName)))
                                {
                                    setValueInternal(tResult, pinfo, reader, fieldName);
                                }
                                break;
                            }
                        }

                    }
                }
            }
            tResult.mRowIndex = row;
            tResult.mRowState = DataRowState.Unchanged;
            if (mUseOriginalValue)
            {
                tResult._OriginalData.mRowIndex = row;
                tResult._OriginalData.mRowState = DataRowState.Unchanged;
            }
            return tResult;
        }
        /// <summary>
        /// get new empty entity
        /// </summary>
        /// <returns>empty entity</returns>
        public virtual T getEmptyData(object pCreaterType = null)
        {
            // The base form ignores the argument and returns a new T. Every lazy property and the
            // loaders build entities through this, so overriding it changes them all.
            return new T();
        }
        /// <summary>
        /// select the function object by database type
        /// </summary>
        /// <param name="pDBType">database type</param>
        /// <returns>function object by database type</returns>
        protected DBArmorFunction<T> getArmorFunctionObject(SupportDb pDBType)
        {
            // OleDb and Access share the OleDb helper, and any other database type gets the SQL
            // helper.
            switch (pDBType)
            {
                case SupportDb.oleDb:
                    return new OleDBArmorFunction<T>(this);
                case SupportDb.sqlServer:
                    return new SqlDBArmorFunction<T>(this);
                case SupportDb.access:
                    return new OleDBArmorFunction<T>(this);
                default:
                    return new SqlDBArmorFunction<T>(this);
            }

        }
        /// <summary>
        ///  select the Statistics object by database type
        /// </summary>
        /// <param name="pDBType">database type</param>
        /// <returns>Statistics object by database type</returns>
        protected DBArmorStatistics<T> getDBArmorStatistics(SupportDb pDBType)
        {
            // The SQL statistics object is returned for every database type.
            return new SqlDBArmorStatistics<T>(this);
        }

        #endregion


        #region IDisposable 成员
        /// <summary>
        /// Destruction
        /// </summary>
        ~DbArmorBase()
        {
            // The finalizer passes false, so managed members are only set to null and not
            // disposed.
            Dispose(false);
        }
        /// <summary>
        /// Suppressing finalization after a full dispose keeps the finalizer from running the
        /// cleanup again.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool pDisposing)
        {
            // The disposed flag turns repeat calls into no-ops, whether they come from Dispose or
            // the finalizer.
            if (_disposed)
            {
                return;
            }

            try
            {
                if (pDisposing)
                {
                    // Only an explicit Dispose disposes the agent, the condition entities, the
                    // default entity and the pending list.
                    if(mDBAgent!=null)  mDBAgent.Dispose();
                    if (_LinkTypes != null)
                    {
                        _LinkTypes.Clear();
                    }
                    if (_Condition != null)
                    {
                        _Condition.Dispose();
                    }
                    if (_ConditionFellow != null)
                    {
                        _ConditionFellow.Dispose();
                    }
                    if (_DefaultData != null)
                    {
                        _DefaultData.Dispose();
                    }
                    if (mDefaultList != null)
                    {
                        mDefaultList.Dispose();
                    }

                }
                // References are set to null in both modes. After that, most public methods throw
                // a NullReferenceException because they use the agent or helpers.
                mDefaultList = null;
                _DefaultData = null;
                mFunctions = null;
                mDBAgent = null;
                _LinkTypes = null;
                mStatistics = null;
                mOutput = null;
                _Condition = null;
                _ConditionFellow = null;
            }
            finally
            {
                // The flag is set even when one of the member Dispose calls throws, so a second
                // Dispose does nothing, while the exception still reaches the caller.
                _disposed = true;
            }
        }

        #endregion


        #region Link
        /// <summary>
        /// Extra objects from the constructor. The assembly of each one joins the link search.
        /// </summary>
        private List<object> _SearchObject;
        /// <summary>
        /// Null means no scan has run yet. An empty list means a scan ran and found no link
        /// classes.
        /// </summary>
        private List<Type> _LinkTypes;
        private bool _disposed;
        protected void searchLink()
        {
            // The scan runs once per instance and its result is cached in _LinkTypes.
            if (_LinkTypes != null)
            {
                return;
            }
            _LinkTypes = new List<Type>();
            // Searched in order: the entry assembly, the runtime type's assembly, the base type's
            // assembly unless it is the one holding this code, and the assemblies of the search
            // objects. Contains keeps duplicates out, and a null entry assembly is later skipped
            // by searchAssembly.
            List<Assembly> tAssembly = new List<Assembly>();
            Assembly tAs = Assembly.GetEntryAssembly();
            if (!tAssembly.Contains(tAs))
            {
                tAssembly.Add(tAs);
            }
            tAs = Assembly.GetAssembly(this.GetType());
            if (!tAssembly.Contains(tAs))
            {
                tAssembly.Add(tAs);
            }
            if (GetType().BaseType != null)
            {
                tAs = Assembly.GetAssembly(GetType().BaseType);
                if (tAs != Assembly.GetExecutingAssembly())
                {
                    if (!tAssembly.Contains(tAs))
                    {
                        tAssembly.Add(tAs);
                    }
                }
            }
            if (_SearchObject != null)
            {
                foreach (object pObj in _SearchObject)
                {
                    tAs = Assembly.GetAssembly(pObj.GetType());
                    if (!tAssembly.Contains(tAs))
                    {
                        tAssembly.Add(tAs);
                    }
                }
            }
            if (tAssembly != null && tAssembly.Count > 0)
            {
                tAssembly.ForEach(searchAssembly);
            }
        }

        private void searchAssembly(Assembly pAssembly)
        {
            if (pAssembly == null)
            {
                return;
            }
            // GetTypes loads every type in the assembly. When some type cannot load it throws a
            // ReflectionTypeLoadException, which reaches the caller and leaves the cache only
            // partly filled.
            Type[] tps = pAssembly.GetTypes();
            foreach (Type tp in tps)
            {
                // A class counts as a link when one of its link attributes targets this object's
                // runtime type or its direct base type. Each class is added at most once.
                if (tp.IsClass && tp.IsDefined(typeof(DBLinkAttribute), true))
                {
                    object[] attrs = tp.GetCustomAttributes(typeof(DBLinkAttribute), true);
                    if (attrs.Length > 0)
                    {
                        foreach (object ar in attrs)
                        {
                            DBLinkAttribute da = ar as DBLinkAttribute;
                            if (da.mLinkType == GetType())
                            {
                                if (_LinkTypes.Contains(tp))
                                {
                                    continue;
                                }
                                _LinkTypes.Add(tp);
                                break;
                            }
                            else if (da.mLinkType == GetType().BaseType && !_LinkTypes.Contains(tp))
                            {
                                _LinkTypes.Add(tp);
                                break;
                            }

                        }
                    }
                }
            }
        }
        /// <summary>
        /// Each linked type is created fresh with its public parameterless constructor, used once,
        /// and disposed in finally. This method does not scan, so callers run searchLink first.
        /// </summary>
        protected void callLinkInsert(object pLinkData, IDbTransaction pTrans)
        {
            if (_LinkTypes == null || _LinkTypes.Count <= 0)
            {
                return;
            }
            foreach (Type type in _LinkTypes)
            {

                // A linked type must implement IDBLink, because the as-cast result is used with no
                // null check.
                IDBLink tLink = Activator.CreateInstance(type) as IDBLink;
                try
                {
                    tLink.linkInsert(this, pLinkData, pTrans);
                }
                finally
                {
                    tLink.Dispose();
                }
            }
        }
        protected void callLinkUpdate(object pLinkData, IDbTransaction pTrans)
        {
            if (_LinkTypes == null || _LinkTypes.Count <= 0)
            {
                return;
            }
            foreach (Type type in _LinkTypes)
            {
                IDBLink tLink = Activator.CreateInstance(type) as IDBLink;
                try
                {
                    tLink.linkUpdate(this, pLinkData, pTrans);
                }
                finally
                {
                    tLink.Dispose();
                }

            }
        }
        protected void callLinkDelete(object pLinkData, IDbTransaction pTrans)
        {
            if (_LinkTypes == null || _LinkTypes.Count <= 0)
            {
                return;
            }
            foreach (Type type in _LinkTypes)
            {
                IDBLink tLink = Activator.CreateInstance(type) as IDBLink;
                try
                {
                    tLink.linkDelete(this, pLinkData, pTrans);
                }
                finally
                {
                    tLink.Dispose();
                }

            }
        }
        /// <summary>
        /// Unlike the other link callers this one is public, so it scans by itself before use.
        /// Links run with no transaction unless one is passed in.
        /// </summary>
        public void callLinkSelect(object pLinkData, IDbTransaction pTrans = null)
        {
            searchLink();
            if (_LinkTypes == null || _LinkTypes.Count <= 0)
            {
                return;
            }
            foreach (Type type in _LinkTypes)
            {
                IDBLink tLink = Activator.CreateInstance(type) as IDBLink;
                try
                {
                    tLink.linkSelect(this, pLinkData, pTrans);
                }
                finally
                {
                    tLink.Dispose();
                }
            }
        }
        /// <summary>
        /// The first link that returns a non-empty message stops the check and that message is
        /// returned. Links after it are not created.
        /// </summary>
        protected string callLinkDeleteCheck(object pLinkData, IDbTransaction pTrans)
        {
            if (_LinkTypes == null || _LinkTypes.Count <= 0)
            {
                return string.Empty;
            }
            foreach (Type type in _LinkTypes)
            {
                IDBLink tLink = Activator.CreateInstance(type) as IDBLink;
                try
                {
                    string tMsg = tLink.linkDeleteCheck(this, pLinkData, pTrans);
                    if (!string.IsNullOrEmpty(tMsg))
                    {
                        return tMsg;
                    }
                }
                finally
                {
                    tLink.Dispose();
                }
            }
            return string.Empty;
        }

        #region Link simple virtual method

        /// <summary>
        /// Empty defaults let this class satisfy IDBLink. A derived armor class that is itself
        /// tagged as a link overrides only the callbacks it needs.
        /// </summary>
        public virtual void linkInsert(object pLinkSender, object pLinkData, IDbTransaction pTrans)
        {
        }
        public virtual void linkUpdate(object pLinkSender, object pLinkData, IDbTransaction pTrans)
        {
        }
        public virtual void linkDelete(object pLinkSender, object pLinkData, IDbTransaction pTrans)
        {
        }
        public virtual void linkSelect(object pLinkSender, object pLinkData, IDbTransaction pTrans)
        {
        }
        /// <summary>
        /// An empty string means the link raises no objection to the delete.
        /// </summary>
        public virtual string linkDeleteCheck(object pLinkSender, object pLinkData, IDbTransaction pTrans)
        {
            return string.Empty;
        }
        #endregion
        /// <summary>
        /// Insert data to database and auto call link code.need handle DBLinkAttribute
        /// </summary>
        /// <param name="pData">target entity object</param>
        /// <param name="pTran">transaction object</param>
        public virtual void insertAndCallLink(T pData, IDbTransaction pTran = null, bool pNotCheckKeyExist = false)
        {
            // Order of steps: scan, begin a transaction or adopt the caller's, run link inserts,
            // then insert this entity with its own event held back. A commit happens only when
            // this method began the transaction.
            try
            {
                searchLink();
                if (pTran == null)
                {
                    beginTran();
                }
                else
                {
                    // Adopting the caller's transaction also switches the agent to that
                    // transaction's connection, so links and the main insert share it.
                    mTran = pTran;
                }
                callLinkInsert(pData, mTran);
                // A failed insert throws, so the catch below rolls back the link inserts.
                HandleInfoResult<int> tResult = this.insertAndSubmitInternal(pData, false, pNotCheckKeyExist);
                if (tResult.mResult != EMHandleResult.handleOK)
                {
                    throw new DBProxyException(tResult.mInfo);
                }
                if (pTran == null)
                {
                    // The agent commits directly: commitTran would add its own Added event to the
                    // one raised below.
                    mDBAgent.commitTransaction(true);
                }
                // The Added notice is raised even when the caller's transaction is still open and
                // may later be rolled back.
                if (eAutoDataChanged != null)
                {
                    eAutoDataChanged(this, new DADataAutoChangedEventArgs(DataRowState.Added));
                }

            }
            catch (Exception ex)
            {
                // A rollback happens only for a transaction this method began, and the exception
                // is then rethrown to the caller.
                if (pTran == null)
                {
                    rollbackTran();
                }
                throw ex;
            }
        }
        /// <summary>
        /// Insert data to database and auto call link code.need handle DBLinkAttribute
        /// </summary>
        /// <param name="pEntitys">target entity object collection</param>
        /// <param name="pTran">transaction object</param>
        public virtual void insertAllAndCallLink(List<T> pEntitys, IDbTransaction pTran = null)
        {
            // Unlike the single insert, the entities are written first and the links run
            // afterwards, once per entity. insertAllAndSubmit raises its own event through the
            // list submit, and another Added notice follows below.
            try
            {
                searchLink();
                if (pTran == null)
                {
                    beginTran();
                }
                else
                {
                    mTran = pTran;
                }
                // A failure result is turned into an exception so that the catch block rolls back
                // a transaction this method owns.
                HandleInfoResult<int> tResult = insertAllAndSubmit(pEntitys);
                if (tResult.mResult != EMHandleResult.handleOK)
                {
                    throw new DBProxyException(tResult.mInfo);
                }
                foreach (T item in pEntitys)
                {
                    callLinkInsert(item, mTran);
                }
                if (pTran == null)
                {
                    mDBAgent.commitTransaction(true);
                }
                if (eAutoDataChanged != null)
                {
                    eAutoDataChanged(this, new DADataAutoChangedEventArgs(DataRowState.Added));
                }
            }
            catch (Exception ex)
            {
                if (pTran == null)
                {
                    rollbackTran();
                }
                throw ex;
            }
        }
        /// <summary>
        /// Update data to database and auto call link code.need handle DBLinkAttribute
        /// </summary>
        /// <param name="pData">target entity object</param>
        /// <param name="pTran">transaction object</param>
        public virtual void updateAndCallLink(T pData, IDbTransaction pTran = null)
        {
            // Link updates run before the entity update, inside the same transaction. A failed
            // update is raised as an exception, so both are undone together when the transaction
            // is this method's own.
            try
            {
                searchLink();
                if (pTran == null)
                {
                    beginTran();
                }
                else
                {
                    mTran = pTran;
                }
                callLinkUpdate(pData, mTran);
                HandleInfoResult<int> tResult = updateAndSubmitInternal(pData, false);
                if (tResult.mResult != EMHandleResult.handleOK)
                {
                    throw new DBProxyException(tResult.mInfo);
                }
                if (pTran == null)
                {
                    mDBAgent.commitTransaction(true);
                }
                // The Modified notice is raised even when the transaction belongs to the caller
                // and has not been committed yet.
                if (eAutoDataChanged != null)
                {
                    eAutoDataChanged(this, new DADataAutoChangedEventArgs(DataRowState.Modified));
                }
            }
            catch (Exception ex)
            {
                if (pTran == null)
                {
                    rollbackTran();
                }
                throw ex;
            }
        }
        /// <summary>
        /// delete data to database and auto call link code.need handle DBLinkAttribute
        /// </summary>
        /// <param name="pData">target entity object</param>
        /// <param name="pTran">transaction object</param>
        public virtual HandleInfoResult<int> deleteAndCallLink(T pData, IDbTransaction pTran = null)
        {
            try
            {
                searchLink();
                // The delete check runs before any transaction begins and is passed null. A
                // refusal returns handleFail without touching the database.
                string tErroMsg = callLinkDeleteCheck(pData, null);
                if (!string.IsNullOrEmpty(tErroMsg))
                {
                    return new HandleInfoResult<int>(EMHandleResult.handleFail, tErroMsg);
                }
                if (pTran == null)
                {
                    beginTran();
                }
                else
                {
                    mTran = pTran;
                }
                
                callLinkDelete(pData, mTran);
                // The public delete is called with its default of raising events, so listeners get
                // one notice from the submit and, with an owned transaction, another Deleted
                // notice after the commit.
                HandleInfoResult<int> tRel= deleteAndSubmit(pData);
                if (tRel.mResult == EMHandleResult.handleOK)
                {
                    if (pTran == null)
                    {
                        mDBAgent.commitTransaction(true);
                        if (eAutoDataChanged != null)
                        {
                            eAutoDataChanged(this, new DADataAutoChangedEventArgs(DataRowState.Deleted));
                        }
                    }
                }
                else
                {
                    // Unlike the insert and update forms, a failed delete is returned as a result
                    // instead of thrown, after rolling back a transaction this method owns.
                    if (pTran == null)
                    {
                        rollbackTran();
                    }
                    
                }
                return tRel;
            }
            catch (Exception ex)
            {
                if (pTran == null)
                {
                    rollbackTran();
                }
                throw ex;
            }
        }
        #endregion


        #region Statistics About
        /// <summary>
        /// the table is exist
        /// </summary>
        /// <returns>exist or not</returns>
        public bool tableExist()
        {
            // Checks the table this object maps to, which stays null when T had no table or view
            // attribute.
            return tableExist(mTableName);
        }
        /// <summary>
        /// the table is exist
        /// </summary>
        /// <param name="pTableName">operate target table</param>
        /// <returns>exist or not</returns>
        public bool tableExist(string pTableName)
        {
            // Uses its own agent, disposed by the using block, so the check runs outside any
            // transaction held by this object.
            using (DBAgent tAgent = DBAgentFactory.getDBAgent(m_currentDBType))
            {
                tAgent.connectionString = this.mConnectionString;
                // A null name becomes empty and single quotes are doubled before the name goes
                // into the SQL Server object_id call. For example, O'Brien becomes
                // object_id(N'O''Brien').
                tAgent.addDBCondition2("id", CompareType.Equal, string.Format("object_id(N'{0}')", (pTableName ?? string.Empty).Replace("'", "''")), "");
                // The second condition requires OBJECTPROPERTY to report the object as a table, so
                // views and other objects with the name do not count.
                tAgent.addDBCondition2("1", CompareType.Equal, "OBJECTPROPERTY(id,N'IsTable')", "");
                tAgent.objectName = "sysobjects";
                if (tAgent.getCount() > 0)
                {
                    return true;
                }
                return false;
            }
        }
        #endregion
        #region Simple database operation

        /// <summary>
        /// execute sql string
        /// </summary>
        /// <param name="pSqlString">sql string</param>
        public void execSql(string pSqlString)
        {
            // The text is passed to the agent unchanged, inside whatever transaction and
            // connection the agent currently holds.
            mDBAgent.executeDbCommand(pSqlString);
        }
        #endregion
        #region manual event raise and change listener


        /// <summary>
        /// Static in a generic class, so each closed type DbArmorBase&lt;T&gt; has its own event,
        /// shared by all instances with the same T.
        /// </summary>
        public static event EventHandler<DADataAutoChangedEventArgs> eAutoDataChanged;
        public static event EventHandler<DADataManualChangedEventArgs> eManualDataChanged;
        internal void raiseAutoDataChangedEvent(DataRowState pChangedState, EntityBase pChangedEntity)
        {
            // While the agent holds a transaction nothing is raised, so listeners are not told
            // about changes that could still be rolled back.
            if (mDBAgent.dbTran != null)
            {
                return;
            }
            if (eAutoDataChanged != null)
            {
                eAutoDataChanged(this, new DADataAutoChangedEventArgs(pChangedState,pChangedEntity));
            }
        }
        /// <summary>
        /// Static, so code without an armor instance can report a manual change, giving any object
        /// as the sender.
        /// </summary>
        public static void raiseManualDataChangedEvent(object sender, DataRowState pChangedState)
        {
            if (eManualDataChanged != null)
            {
                eManualDataChanged(sender, new DADataManualChangedEventArgs(pChangedState));
            }
        }
        #endregion
        #endregion
    }
    #endregion
}
