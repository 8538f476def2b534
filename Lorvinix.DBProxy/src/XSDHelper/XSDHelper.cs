/*
 * Wraps an in-memory DataTable and copies its rows into a database table through SqlAgent,
 * emptying the target first and then inserting one row per statement. The helper owns the table:
 * disposing the helper disposes the table, and the finalizer only drops the reference.
 */
using System;
using System.Data;

using Lorvinix.ShareModule;
namespace Lorvinix.DBProxy.XSDHelper
{
    /// <summary>
    /// XSD新式记录集的用法如下
    /// 可作为一个内存级（对象级）的DB直接进行Select操作
    /// </summary>
    public class XSDHelper : IDisposable
    {
        /// <summary>
        /// 将一个DataTable类(内存级的XSD类)转化为指定的表
        /// 替换掉adoNet的XSD库的转化方式，因为Iridium
        /// 驱动不支持批量插入，需要自定义这个方法。
        /// 优点在于，使用原生的sql解析器，不需要特殊的拼装解析
        /// </summary>
        public HandleResult<string> copyToTable(string pTableName, String pObjectConnectionString)
        {
            // The same OK result is returned on every path; errors are not reported through it and
            // propagate as exceptions.
            var lOKResult = new HandleResult<string>(EMHandleResult.handleOK);
            // A null or empty table returns early, so the target table is not truncated.
            if (mTable == null || mTable.Rows.Count <= 0)
            {
                return lOKResult;
            }
            using (var lAgent = new Lorvinix.DBProxy.SqlAgent(pObjectConnectionString))
            {
                lAgent.objectName = pTableName;
                // Existing rows in the target are removed before any insert.
                lAgent.TruncateTable(pTableName);

                foreach (DataRow aRow in mTable.Rows)
                {
                    // Parameters are reset for each row, so values from the previous row do not
                    // carry over.
                    lAgent.clearAll();
                    //遍历DataTable中的每一个字段
                    foreach (DataColumn aColumn in mTable.Columns)
                    {
                        // Null cells are skipped, so the insert leaves those columns to the
                        // database.
                        if (!aRow.IsNull(aColumn))
                        {
                            if (aColumn.AllowDBNull)
                                lAgent.addParameterObject(aColumn.ColumnName, aRow[aColumn.ColumnName], false, aColumn.ColumnName);
                            else
                                lAgent.addParameterObject(aColumn.ColumnName, aRow[aColumn.ColumnName], true, aColumn.ColumnName);
                        }
                    }
                    //执行插入指令。
                    lAgent.insert(false);
                }
            }
            return lOKResult;
        }
        #region Private Member Variable
        private DataTable mTable;
        /// <summary>
        ///  释放标志
        /// </summary>
        private bool _disposed = false;
        #endregion
        #region Construction,Finalization and Dispose

        /// <summary>
        /// constractor
        /// </summary>
        public XSDHelper(DataTable pTable)
        {
            // The table passed in is disposed along with the helper, so it should not be used
            // after Dispose.
            mTable = pTable;
        }
        /// <summary>
        /// protected finalizer
        /// </summary>
        ~XSDHelper()
        {
            // false keeps the finalizer from touching mTable, which is a managed object.
            Dispose(false);
        }

        #region IDisposable Members

        /// <summary>
        /// 为class提供显式的 dispose 方法
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

        protected virtual void Dispose(bool pDisposing)
        {
            // The _disposed flag makes repeated Dispose calls do nothing.
            if (_disposed == false)
            {
                try
                {
                    if (pDisposing)
                    {
                        if (mTable != null)
                        {
                            mTable.Dispose();
                        }
                    }
                    mTable = null;
                }
                finally
                {
                    // The flag is set in finally, so a failing table Dispose is not retried.
                    _disposed = true;
                }
            }
        }
        #endregion
    }
}
