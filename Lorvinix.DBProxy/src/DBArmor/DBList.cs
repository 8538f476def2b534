using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// Entity list submitted as a whole: entities marked Added, Modified or Deleted are written,
    /// and recycle then drops the deleted ones.
    /// </summary>
    public class DBList<T> : List<T>, IDisposable where T : EntityBase, new()
    {
        public DBList()
        {
        }

        public DBList(IEnumerable<T> pList)
            : base(pList)
        {
        }

        /// <summary>the entities a submit has to write</summary>
        public List<T> getSubmitList()
        {
            return this.Where(p => p.mRowState == DataRowState.Added || p.mRowState == DataRowState.Modified || p.mRowState == DataRowState.Deleted).ToList();
        }

        /// <summary>the states of all entities to write, combined (Unchanged when none)</summary>
        public DataRowState getComprehensiveDataRowState()
        {
            DataRowState tState = DataRowState.Unchanged;
            foreach (T p in getSubmitList())
            {
                tState |= p.mRowState;
            }
            return tState;
        }

        /// <summary>
        /// removes the entities submitted for delete: the list submit leaves them Deleted, a
        /// single committed delete Detached
        /// </summary>
        public void recycle()
        {
            RemoveAll(p => p.mRowState == DataRowState.Deleted || p.mRowState == DataRowState.Detached);
        }

        public void Dispose()
        {
            ForEach(p => p.Dispose());
            Clear();
        }
    }
}
