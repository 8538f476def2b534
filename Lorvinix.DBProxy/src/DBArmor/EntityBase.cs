using System;
using System.Data;

namespace Lorvinix.DBProxy.DBArmor
{
    /// <summary>
    /// Base of every entity class. mRowState tells DbArmorBase which statement a submit runs
    /// (Added = insert, Modified = update, Deleted = delete); setting it remembers the state
    /// before, which rollbackChanged restores. A new entity is Unchanged and not loaded
    /// (mRowIndex -1).
    /// </summary>
    public abstract class EntityBase : IDisposable
    {
        private DataRowState _RowState = DataRowState.Unchanged;
        private DataRowState _PreviousState = DataRowState.Unchanged;
        /// <summary>snapshot taken at load (armor mUseOriginalValue), compared on update</summary>
        public EntityBase _OriginalData;
        /// <summary>row index in the result it was loaded from; -1 when not loaded</summary>
        public int mRowIndex = -1;

        public DataRowState mRowState
        {
            get { return _RowState; }
            set
            {
                _PreviousState = _RowState;
                _RowState = value;
            }
        }

        /// <summary>raised by setInsert and setUpdate (not by the NotEvent forms)</summary>
        public event EventHandler<DADataManualChangedEventArgs> eRowStateChanged;

        /// <summary>
        /// Picks the state itself: a loaded row becomes Modified, any other entity Added.
        /// </summary>
        public void autoSetChanged()
        {
            mRowState = mRowIndex >= 0 ? DataRowState.Modified : DataRowState.Added;
        }

        /// <summary>
        /// marks for insert; without pForce only an Unchanged or Detached entity changes, and one
        /// that keeps its state keeps it through rollbackChanged too
        /// </summary>
        public void setInsertNotEvent(bool pForce)
        {
            bool tChange = pForce || _RowState == DataRowState.Unchanged || _RowState == DataRowState.Detached;
            mRowState = tChange ? DataRowState.Added : _RowState;
        }

        /// <summary>marks for update; without pForce an entity already Added or Deleted keeps its state, through rollbackChanged too</summary>
        public void setUpdateNotEvent(bool pForce)
        {
            bool tChange = pForce || _RowState == DataRowState.Unchanged || _RowState == DataRowState.Detached;
            mRowState = tChange ? DataRowState.Modified : _RowState;
        }

        public void setDeleteNotEvent()
        {
            mRowState = DataRowState.Deleted;
        }

        public void setInsert(bool pForce)
        {
            setInsertNotEvent(pForce);
            raiseRowStateChanged();
        }

        public void setUpdate(bool pForce)
        {
            setUpdateNotEvent(pForce);
            raiseRowStateChanged();
        }

        private void raiseRowStateChanged()
        {
            if (eRowStateChanged != null)
            {
                eRowStateChanged(this, new DADataManualChangedEventArgs(_RowState));
            }
        }

        /// <summary>
        /// The database now holds the entity: a deleted one becomes Detached, any other
        /// Unchanged. With pRefreshOriginal the snapshot takes the current values.
        /// </summary>
        public void commitChanged(bool pRefreshOriginal)
        {
            _RowState = _RowState == DataRowState.Deleted ? DataRowState.Detached : DataRowState.Unchanged;
            _PreviousState = _RowState;
            if (pRefreshOriginal && _RowState == DataRowState.Unchanged)
            {
                EntityBase tCopy = (EntityBase)MemberwiseClone();
                tCopy._OriginalData = null;
                tCopy.eRowStateChanged = null;
                _OriginalData = tCopy;
            }
        }

        /// <summary>restores the state held before the last change of mRowState</summary>
        public void rollbackChanged()
        {
            _RowState = _PreviousState;
        }

        public virtual void Dispose()
        {
            _OriginalData = null;
            eRowStateChanged = null;
        }
    }
}
